' Runs an unattended pass over every location row read from the curloc table, pushing each
' location into one Ageing210Sch instance and invoking its handlers directly. Each location always
' gets Button1_Click; before noon it also gets Button2_Click and two stock-return alert bands, and
' on Monday mornings two more routines. One connection and one DataSet are shared across the pass.
Imports System.Configuration

Module ConnectModule
    ''' <summary>
    ''' The connection string comes from the "constring" app setting.
    ''' </summary>
    Dim constr As New String(ConfigurationManager.AppSettings("constring"))
    Dim curcon As New SqlClient.SqlConnection
    Dim curcmd As New SqlClient.SqlCommand
    Dim curda As New SqlClient.SqlDataAdapter
    Dim ds As New DataSet
    Dim i As Integer
    <STAThread>
    Sub main()
        Try

            Dim Ageing As New Ageing210Sch

            curcon = Nothing
            curcon = New SqlClient.SqlConnection(constr)
            curcon.Open()
            curcmd = New SqlClient.SqlCommand("select * from curloc", curcon)
            curda = New SqlClient.SqlDataAdapter(curcmd)

            ' Clearing any existing rows before Fill keeps earlier rows from being added twice; on
            ' the first run the table does not exist yet and Fill creates it.
            If Not ds.Tables("curlocfill") Is Nothing Then
                ds.Tables("curlocfill").Rows.Clear()
            End If
            curda.Fill(ds, "curlocfill")
            If ds.Tables("curlocfill").Rows.Count > 0 Then
                For i = 0 To ds.Tables("curlocfill").Rows.Count - 1
                    Ageing.MCurloc = ds.Tables("curlocfill").Rows(i).Item("loc").ToString.Trim
                    ' Handlers are called directly with a dummy sender, so MCurloc must be set
                    ' first.
                    Ageing.Button1_Click(New Object, New EventArgs)
                    ' Mornings only: before noon by this machine's clock.
                    If Date.Now.Hour < 12 Then
                        Ageing.Button2_Click(New Object, New EventArgs)
                        ' Band "1" takes requests more than 3 and up to 10 days old, e.g. 5 days;
                        ' band "2" below takes anything over 10, e.g. 11 days.
                        Ageing.StkrtnAlertRBH3Days("and DATEDIFF(day,retreqdt,getdate())>3 and DATEDIFF(day,retreqdt,getdate())<=10", "1")
                        Ageing.StkrtnAlertApp3days("and DATEDIFF(day,retreqdt,getdate())>3 and DATEDIFF(day,retreqdt,getdate())<=10", "1")

                        Ageing.StkrtnAlertRBH3Days("and DATEDIFF(day,retreqdt,getdate())>10", "2")
                        Ageing.StkrtnAlertApp3days("and DATEDIFF(day,retreqdt,getdate())>10", "2")

                        ' This check sits inside the noon check, so it matches only Monday
                        ' mornings.
                        If Date.Now.DayOfWeek = DayOfWeek.Monday Then
                            Ageing.CustNoTrnsFrzAbv18Mths_Click(New Object, New EventArgs)
                            Ageing.ExecAppLmtAbv180_Click(New Object, New EventArgs)
                        End If

                    End If

                Next
            End If
            Ageing = Nothing
            curcon.Close()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

End Module
