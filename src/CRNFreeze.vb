' Runs a CRN freeze cycle: it rebuilds central freeze tables from every branch, freezes matching
' customers in each branch's own tables, and mails a freeze report to each division. Frz_Fill_CO
' and AutoFrz work on the costr database. MailServerFill, the division lookups and SendMail work
' on the constr database. Every method shares one DataSet, ds, and reads and writes named tables
' in it. Class fields pass state from one step to the next: sdt holds the run's start date, mxi
' holds the current division row, and MSBUHdMail, MSBUCdHead and CCareID hold values for the mail.
' Each routine catches its own failures and writes a row to ERRLOGREP, so later steps still run
' after an earlier one fails.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports System.Net
Imports System.Net.Mail

Public Class CRNFreeze
    ''' <summary>
    ''' constr points at the location database, used for mail settings, divisions, recipients and
    ''' the report rows; costr points at the database that holds BRNLOC and the central FREEZE and
    ''' FREEZETRANS tables.
    ''' </summary>
    Dim constr As String = New String(ConfigurationSettings.AppSettings("constring"))
    Dim costr As String = New String(ConfigurationSettings.AppSettings("costring"))
    Dim curloc As String = New String(ConfigurationSettings.AppSettings("CurLoc"))
    Dim curnm As String = New String(ConfigurationSettings.AppSettings("CurName"))
    Dim cmpnm As String = New String(ConfigurationSettings.AppSettings("CompName"))
    Dim shrtnm As String = New String(ConfigurationSettings.AppSettings("ShrtNm"))
    ''' <summary>
    ''' This connection is replaced with a fresh one at the start of Frz_Fill_CO and AutoFrz, so the
    ''' instance created here is not the one those routines use.
    ''' </summary>
    Dim cofcon As New SqlConnection(costr)
    ''' <summary>
    ''' Every query fills a named table in this one DataSet. Most callers clear the table first,
    ''' because Fill appends rows to a table that already exists.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' mxi is the division loop index in BtnDone_Click, and SendMail reads it to pick that
    ''' division's code list, so SendMail depends on being called inside that loop; i and l are the
    ''' loop indexes of Frz_Fill_CO and AutoFrz.
    ''' </summary>
    Dim i, bi, mxi, l, r As Integer
    Dim amtval As Double
    Dim tconstr, dayval As String

    Dim FEMAIL, fPWD, temail, CCMAIL, bccmail, desgval, ttval As String


    Dim MSBUHdMail As String
    Dim MSBUCdHead As String
    Dim TOexecmail As String
    Dim CCexecmail As String
    Dim CCareID As String

    ''' <summary>
    ''' sdt is set only by Frz_Fill_CO, as a date without time; every log row passes If(sdt, "") so
    ''' that a Nothing value becomes an empty string.
    ''' </summary>
    Dim sdt, edt As String
   
    Dim cmd, cmd1, dcmd, getcmd, bcmd, refcmd, inscmd, edcmd, instrncmd, delfrz, instrncmd1, descmd, sbucmd, sbucmd1 As SqlCommand
    Dim getuid As SqlCommand
    Dim scmd, fcmd As SqlCommand

    Dim da, da1, dda, getda, bda, refda, desda, sbuda, sbuda1 As SqlDataAdapter
    Dim uidda As SqlDataAdapter

    Dim sda, fda As SqlDataAdapter


    Dim con, tcon, scon As SqlConnection

    Dim mylog = New Object
    Dim createlog As Stream

    Dim user_smtp, password_smtp, OutGoingServer, OutGoingPort As String
    ''' <summary>
    ''' Year numbers that MailServerFill derives from the location's yearst column.
    ''' </summary>
    Dim LstST, LStend, Prvst, Prvend As Integer
    Dim MCrDt As DateTime
    Dim CurrYrDBNM, LstYrDBNM, PrvYrDBNM As String

    ''' <summary>
    ''' Reads the first row of the curloc table to get the SMTP host and port, and derives the names
    ''' of the current, last-year and previous-year databases from the financial year start.
    ''' </summary>
    Sub MailServerFill()
        Try
            con = New SqlConnection(constr)
            con.Open()
            Dim mcmd = New SqlCommand("select * from curloc", con)
            Dim mda As SqlDataAdapter

            mda = New SqlDataAdapter(mcmd)
            ' Rows(0) on the next line is read before any row count check, so an empty curloc
            ' table throws and goes to the catch, which leaves the port, host and year fields
            ' unset.
            If Not ds.Tables("curlocS") Is Nothing Then ds.Tables("curlocS").Clear()
            mda.Fill(ds, "curlocS")

            ' The host and port are copied only when outgngser is non-empty; otherwise
            ' OutGoingServer keeps its earlier value, which is Nothing on the first call.
            If Not (IsDBNull(ds.Tables("curlocS").Rows(0)("outgngser").ToString()) Or ds.Tables("curlocS").Rows(0)("outgngser").ToString() = "") Then
                OutGoingServer = ds.Tables("curlocS").Rows(0)("outgngser").ToString()
                OutGoingPort = ds.Tables("curlocS").Rows(0)("outgngprt").ToString()
            End If

            If Not ds.Tables("curlocS") Is Nothing Then
                If ds.Tables("curlocS").Rows.Count > 0 Then
                    LstST = DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString).Year - 1
                    ' DateTime.Parse reads "1/4/" with the current culture's date order, so the
                    ' month this gives depends on the culture.
                    MCrDt = DateTime.Parse("1/4/" & LstST.ToString())
                    LStend = DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString).Year
                    Prvst = DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString).Year - 2
                    Prvend = DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString).Year - 1
                    CurrYrDBNM = con.Database
                    ' Substring(2, 2) keeps the last two digits of each four-digit year. For
                    ' example, if yearst falls in 2023, LstST is 2022 and LStend is 2023, so the
                    ' name is the current database name followed by "2223"; PrvYrDBNM gets "2122"
                    ' the same way.
                    LstYrDBNM = con.Database & LstST.ToString().Substring(2, 2) & LStend.ToString().Substring(2, 2)
                    PrvYrDBNM = con.Database & Prvst.ToString().Substring(2, 2) & Prvend.ToString().Substring(2, 2)
                Else
                    CurrYrDBNM = con.Database
                    LstYrDBNM = con.Database
                    PrvYrDBNM = con.Database
                End If
            End If
            con.Close()
        Catch ex As Exception
            ' Logs the failure as FAILED in the constr database's ERRLOGREP on a new connection,
            ' with the exception text in the name column.
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(constr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@startdt,@enddt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "MailServer -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the in-memory Division table that BtnDone_Click fills: code holds the quoted SBU
    ''' code list, Name holds the DivCat and FullName holds the mail heading.
    ''' </summary>
    Sub Data_Table()
        Try
            ' Tables.Add throws if Division already exists, and the catch logs that as DTFAILED,
            ' which is why the caller checks first.
            ds.Tables.Add("Division")
            ds.Tables("Division").Columns.Add("code").DefaultValue = ""
            ds.Tables("Division").Columns.Add("Name").DefaultValue = ""
            ds.Tables("Division").Columns.Add("FullName").DefaultValue = ""
        Catch ex As Exception
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(constr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@startdt,@enddt,'DTFAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "MailServer -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()

        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole cycle as soon as the form loads, so opening the form performs the freeze and
    ''' sends the mails; clicking BtnDone runs the cycle again.
    ''' </summary>
    Private Sub CRNFreeze_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            BtnDone_Click(sender, e)
        Catch ex As Exception
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(constr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'LOAD ERR -',@startdt,@enddt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    
    ''' <summary>
    ''' Frz_Fill_CO must run first because AutoFrz takes its CRN list from the central freeze table
    ''' that Frz_Fill_CO refills. Each routine logs its own errors, so AutoFrz still runs after a
    ''' failed copy and then uses whatever the central table holds. The report mail then goes to
    ''' each division, once the mail server, the divisions and CCareID are known.
    ''' </summary>
    Sub BtnDone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDone.Click
        Try
            Frz_Fill_CO()
            AutoFrz()
            MailServerFill()
            If ds.Tables("division") Is Nothing Then Data_Table()
            ' Nothing in this class fills frztrn1, so it adds zero rows to the counts in SendMail;
            ' creating it here stops those counts from failing on a missing table.
            If ds.Tables("frztrn1") Is Nothing Then ds.Tables.Add("frztrn1")
            ' scon is never opened explicitly; SqlDataAdapter.Fill opens a closed connection and
            ' closes it again after each query.
            scon = New SqlConnection(constr)
            getuid = New SqlCommand("select * from offcode where code=@code", scon)
            getuid.Parameters.AddWithValue("@code", curloc.Trim())
            uidda = New SqlDataAdapter(getuid)
            If Not ds.Tables("offcode") Is Nothing Then ds.Tables("offcode").Clear()
            uidda.Fill(ds, "offcode")
            ' CCareID is reset on every run so that a value from an earlier run is not added to
            ' the CC list.
            CCareID = ""
            If ds.Tables("offcode").Rows.Count > 0 Then
                If Not IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Then CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString().Trim()
            End If
            ' Lists each DivCat that is not null or blank; each one becomes a single mail.
            sbucmd = New SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then ds.Tables("divcat").Clear()
            sbuda.Fill(ds, "divcat")
            For dv As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                sbucmd1 = New SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(dv)("divcat").ToString().Trim())
                sbuda1 = New SqlDataAdapter(sbucmd1)
                ' sbucode is cleared for each DivCat so that it holds only that division's SBU
                ' codes.
                If Not ds.Tables("sbucode") Is Nothing Then ds.Tables("sbucode").Clear()
                sbuda1.Fill(ds, "sbucode")
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(dv)("divcat").ToString().Trim()
                    ' A division of several codes is headed by its DivCat, a single code by its name.
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(dv)("divcat").ToString().Trim().ToUpper()
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString().Trim().ToUpper()
                    End If
                    Dim codes As String = ""
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        ' Builds a quoted, comma-separated list; for example, codes A and B give
                        ' 'A','B'.
                        codes = codes & If(j = 0, "", ",") & "'" & ds.Tables("sbucode").Rows(j)("code").ToString().Trim() & "'"
                    Next
                    ' This text is spliced directly into the IN clause of SendMail's recipient
                    ' query; it is not passed as a parameter.
                    dr("code") = codes
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' The loop variable is the class field mxi, because SendMail reads the current
            ' division through it.
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                ' Finds the division heads: users whose flowcode matches an EXTAPPCODE of this
                ' location's approval flows for any SBU code in the division. The mail domain is
                ' appended in SQL.
                sbucmd1 = New SqlCommand("select uidcode+'@company.example' uidcode from MKTUSER where flowcode in ( select distinct EXTAPPCODE from APPRFLOW where mloc=@loc and REGRP in (select code from SBUCODE where divcat=@divcat))", scon)
                sbucmd1.Parameters.AddWithValue("@loc", curloc.Trim())
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("division").Rows(mxi)("name").ToString().Trim().ToUpper())
                sbuda1 = New SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbuhdml") Is Nothing Then ds.Tables("sbuhdml").Clear()
                sbuda1.Fill(ds, "sbuhdml")
                ' The head list is rebuilt for every division. SendMail adds it to CC only when
                ' there are freeze rows to report.
                MSBUHdMail = ""
                For hd As Integer = 0 To ds.Tables("sbuhdml").Rows.Count - 1
                    MSBUHdMail = MSBUHdMail & If(hd = 0, "", ",") & ds.Tables("sbuhdml").Rows(hd)("uidcode").ToString().Trim()
                Next
                ' MSBUCdHead becomes the bracketed part of the mail subject.
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString().Trim().ToUpper()
                SendMail()
            Next
        Catch ex As Exception
            ' Only failures escaping the routines' own handlers, or of the division lookups, reach here.
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            ' Unlike MailServerFill, this catch writes its log row through costr.
            con = New SqlConnection(costr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@startdt,@enddt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "FZUFZ BtnDone -" & ex.ToString)
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the central FREEZE and FREEZETRANS tables by deleting their contents and copying in
    ''' each branch's own tables.
    ''' </summary>
    Sub Frz_Fill_CO()
        Try
            sdt = Format(DateAndTime.Now, "MM/dd/yyyy")
            Dim tbno, cno, tstr, zbrno As String
            Dim prqty As Double
            cofcon = Nothing
            cofcon = New SqlConnection(costr)
            cofcon.Open()
            zbrno = ""
            tbno = ""

            ' Takes numeric branch locations other than '99' and '97', in loc order.
            scmd = New SqlCommand("select LOC,SHRTNM from BRNLOC where ISNUMERIC(loc)=1 and not LOC in ('99','97') order by loc", cofcon)
            sda = New SqlDataAdapter(scmd)
            If Not ds.Tables("mainser") Is Nothing Then ds.Tables("mainser").Rows.Clear()
            sda.Fill(ds, "mainser")

            ' The central tables are wiped only when at least one branch is listed, so an empty
            ' branch list leaves the previous contents in place.
            If ds.Tables("mainser").Rows.Count > 0 Then
                scmd = New SqlCommand("DELETE FROM FREEZE", cofcon)
                scmd.ExecuteNonQuery()

                scmd = New SqlCommand("DELETE FROM FREEZETRANS", cofcon)
                scmd.ExecuteNonQuery()

                ' No transaction wraps the deletes and inserts, so a failure partway through
                ' leaves the central tables holding only the branches copied before it.
                For i = 0 To ds.Tables("mainser").Rows.Count - 1

                    ' This builds a four-part name prefix, with shrtnm as the server part,
                    ' Brnmasters as the database and dbo as the schema.
                    tbno = ds.Tables("mainser").Rows(i)("shrtnm").ToString() + ".Brnmasters.dbo."

                    inscmd = Nothing
                    ' select * needs the branch freeze table to have the same columns, in the same
                    ' order, as the central one; the freezetrans copy below names its columns
                    ' instead.
                    inscmd = New SqlCommand("insert into freeze select * from " & tbno & "freeze", cofcon)
                    inscmd.ExecuteNonQuery()

                    instrncmd = Nothing
                    instrncmd = New SqlCommand("insert into freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt,crn) select opcode,loc,repcode,remarks,frdate,editremarks,status,editdt,crn from " & tbno & "freezetrans", cofcon)
                    instrncmd.ExecuteNonQuery()

                Next
            Else
                tbno = ""
            End If
            cofcon.Close()
        Catch ex As Exception
            If Not cofcon Is Nothing Then cofcon.Close()
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(costr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@startdt,@enddt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "BFZUFZ -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' For each branch, freezes that branch's customers whose CRN appears in the central freeze
    ''' list, writes both rows to the branch's own tables, and logs one outcome row per branch.
    ''' </summary>
    Sub AutoFrz()
        Dim tbno, tloc, zbrno, tstr, cno As String
        Dim prqty As Double
        tloc = ""
        Try
            cofcon = Nothing
            cofcon = New SqlConnection(costr)
            cofcon.Open()
            scmd = New SqlCommand("select LOC,SHRTNM from BRNLOC where ISNUMERIC(loc)=1 and not LOC in ('99','97') order by loc", cofcon)
            sda = New SqlDataAdapter(scmd)
            ' Clears the branch list so that rows from an earlier run are not kept.
            If Not ds.Tables("crnfrzbrn") Is Nothing Then ds.Tables("crnfrzbrn").Rows.Clear()
            sda.Fill(ds, "crnfrzbrn")
            If ds.Tables("crnfrzbrn").Rows.Count > 0 Then
                For l = 0 To ds.Tables("crnfrzbrn").Rows.Count - 1
                    tbno = ds.Tables("crnfrzbrn").Rows(l)("shrtnm").ToString() + ".Brnmasters.dbo."
                    tloc = ds.Tables("crnfrzbrn").Rows(l)("loc").ToString()
                    ' The CRN list comes from the central table, and this loop does not change
                    ' that table, so every branch sees the same list; it is still queried again
                    ' for each branch.
                    refcmd = New SqlCommand("select distinct crn from freeze where not (CRN is NULL or LTRIM(CRN)='')", cofcon)
                    refda = New SqlDataAdapter(refcmd)
                    If Not ds.Tables("aged") Is Nothing Then ds.Tables("aged").rows.clear()
                    refda.Fill(ds, "aged")
                    If ds.Tables("aged").Rows.Count > 0 Then
                        ' frozen is reset for each branch, so the log status describes only that
                        ' branch.
                        Dim frozen As Boolean = False
                        For i = 0 To ds.Tables("aged").Rows.Count - 1
                            ' A customer qualifies only when its crn matches, its offcode equals
                            ' this branch's loc and it is not frozen there yet.
                            getcmd = New SqlCommand("select * from " & tbno & "custmast where crn=@crn and offcode=@offcode and not custcode in (select repcode from " & tbno & "freeze where loc=@offcode)", cofcon)
                            getcmd.Parameters.AddWithValue("@crn", ds.Tables("aged").Rows(i)("crn").ToString())
                            getcmd.Parameters.AddWithValue("@offcode", tloc)
                            getda = New SqlDataAdapter(getcmd)
                            If Not ds.Tables("cst") Is Nothing Then ds.Tables("cst").Rows.Clear()
                            getda.Fill(ds, "cst")

                            inscmd = Nothing
                            ' Only Rows(0) is frozen, so if several customers at a branch share a
                            ' CRN, one is frozen per run; the next run then picks another, because
                            ' the frozen one is now excluded by the freeze subquery.
                            If ds.Tables("cst").Rows.Count > 0 Then
                                ' Each freeze row gets fixed remarks 'CRN FREEZE', letternum 'AC:'
                                ' and FRZREM 'CRNFRZ', with frdate and origdate both set to
                                ' GETDATE().
                                inscmd = New SqlCommand("insert into " & tbno & "freeze (loc,repcode,name,remarks,frdate,letternum,origdate,CRN,FRZREM) values (@loc,@repcode,@name,'CRN FREEZE',GETDATE(),'AC:',GETDATE(),@crn,'CRNFRZ')", cofcon)
                                inscmd.Parameters.AddWithValue("@loc", tloc)
                                inscmd.Parameters.AddWithValue("@repcode", ds.Tables("cst").Rows(0)("custcode").ToString())
                                ' Apostrophes are removed from the customer name before it is
                                ' stored.
                                inscmd.Parameters.AddWithValue("@name", ds.Tables("cst").Rows(0)("name").ToString().Trim().Replace("'", ""))
                                inscmd.Parameters.AddWithValue("@crn", ds.Tables("aged").Rows(i)("crn").ToString())
                                inscmd.ExecuteNonQuery()

                                instrncmd = Nothing
                                ' The status 'FREEZE' written here is what SendMail's report query
                                ' selects.
                                instrncmd = New SqlCommand("insert into " & tbno & "freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt,crn) values('AUTOFREEZE',@loc,@repcode,'CRN FREEZE',getdate(),'','FREEZE',NULL,@crn)", cofcon)
                                instrncmd.Parameters.AddWithValue("@loc", tloc)
                                instrncmd.Parameters.AddWithValue("@repcode", ds.Tables("cst").Rows(0)("custcode").ToString())
                                instrncmd.Parameters.AddWithValue("@crn", ds.Tables("aged").Rows(i)("crn").ToString())
                                instrncmd.ExecuteNonQuery()
                                frozen = True
                            End If
                        Next
                        ' SUCCEDED when any CRN froze a customer at this branch, else NO ROWS.
                        If frozen Then
                            edt = Format(DateAndTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                            edcmd = Nothing
                            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CRNFREEZE - ALLBRN - BrnMasters - FREEZE',@startdt,@enddt,'SUCCEDED')", cofcon)
                            edcmd.Parameters.AddWithValue("@loc", tloc.Trim())
                            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
                            edcmd.Parameters.AddWithValue("@enddt", edt)
                            edcmd.ExecuteNonQuery()
                        Else
                            edt = Format(DateAndTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                            edcmd = Nothing
                            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CRNFREEZE - ALLBRN - BrnMasters - FREEZE',@startdt,@enddt,'NO ROWS')", cofcon)
                            edcmd.Parameters.AddWithValue("@loc", tloc.Trim())
                            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
                            edcmd.Parameters.AddWithValue("@enddt", edt)
                            edcmd.ExecuteNonQuery()
                        End If
                    Else
                        ' A branch is skipped when the central CRN list is empty, and no log row
                        ' is written for it.
                        tbno = ""
                    End If
                Next
            End If
            cofcon.Close()
        Catch ex As Exception
            If Not cofcon Is Nothing Then cofcon.Close()
            ' MsgBox shows the error in a dialog and waits for it to be dismissed before the
            ' failure is logged.
            MsgBox(ex.ToString())
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(costr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@startdt,@enddt,'FAILED')", con)
            ' tloc is the branch being processed when the error happened, or an empty string if
            ' the failure came before the first branch.
            edcmd.Parameters.AddWithValue("@loc", tloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "CRNFREEZE -" & ex.ToString)
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Builds and sends one division's report mail: To is the division's users, CC is the
    ''' location's freeze contacts plus optional heads and customer care, and the body is an HTML
    ''' table of FREEZE rows.
    ''' </summary>
    Sub SendMail()
        Dim passCredit As NetworkCredential
        Dim sccmd As SqlCommand
        Dim scda As SqlDataAdapter
        Dim tdt As String
        Try
            Dim message As New MailMessage()
            Dim mailClient = New SmtpClient()


            FEMAIL = "it.alerts@company.example"
            fPWD = "SMTP_PASSWORD_PLACEHOLDER"
          
            ' The credential is built from the fixed sender address and password held in the
            ' fields above.
            passCredit = New NetworkCredential(FEMAIL.Trim(), fPWD.Trim())

            Try
                If message Is Nothing Then
                    message = New MailMessage()
                End If
                Dim tstr As String = ""
                Dim frzstr As String = ""
                Dim srvstr As String = ""
                Dim sbustr As String = ""

                tdt = Today.Date.ToShortDateString

                con = Nothing
                con = New SqlConnection(constr)

                con.Open()


                ' The division's quoted code list is concatenated into the IN clause; this query
                ' matches lclappcode, while the head query in BtnDone_Click matches EXTAPPCODE.
                sccmd = New SqlCommand("select * from mktuser where flowcode in (select lclappcode from apprflow where mloc=@mloc and regrp in (" + ds.Tables("division").Rows(mxi)("code") + "))", con)
                sccmd.Parameters.AddWithValue("@mloc", curloc)
                scda = New SqlDataAdapter(sccmd)
                If Not ds.Tables("mktusr") Is Nothing Then ds.Tables("mktusr").Rows.Clear()
                scda.Fill(ds, "mktusr")
                ' When no user matches, temail and desgval keep their values from the previous
                ' division, or stay Nothing on the first division.
                If ds.Tables("mktusr").Rows.Count > 0 Then
                    ' Builds a salutation from the designations; for example, Manager and Head
                    ' give "The Manager/Head".
                    desgval = "The "
                    temail = ""
                    For usr As Integer = 0 To ds.Tables("mktusr").Rows.Count - 1
                        If usr = 0 Then
                            temail = ds.Tables("mktusr").Rows(usr)("uidcode").ToString().Trim() + "@company.example"
                            desgval = desgval & ds.Tables("mktusr").Rows(usr)("designation").ToString().Trim()
                        Else
                            temail = temail & "," + ds.Tables("mktusr").Rows(usr)("uidcode").ToString().Trim() + "@company.example"
                            desgval = desgval & "/" & ds.Tables("mktusr").Rows(usr)("designation").ToString().Trim()
                        End If
                    Next
                End If

                descmd = New SqlCommand("select * from offcode where code=@code", con)
                descmd.Parameters.AddWithValue("@code", curloc.Trim())
                desda = New SqlDataAdapter(descmd)
                If Not ds.Tables("offcd") Is Nothing Then ds.Tables("offcd").Rows.Clear()
                desda.Fill(ds, "offcd")
                If ds.Tables("offcd").Rows.Count > 0 Then
                    ' When an offcode row exists, fzdesg replaces the salutation built from the
                    ' users above.
                    desgval = ds.Tables("offcd").Rows(0)("fzdesg").ToString()
                    ' CC is built by joining four offcode columns with commas; rmmail is appended
                    ' on the next line.
                    CCMAIL = ds.Tables("offcd").Rows(0)("fzmail").ToString() & "," & ds.Tables("offcd").Rows(0)("acctemail").ToString() + "," & ds.Tables("offcd").Rows(0)("stocksid").ToString()
                    CCMAIL = CCMAIL & "," & ds.Tables("offcd").Rows(0)("rmmail").ToString()
                End If

                ' This selects every FREEZE row of this location in freezetrans, not only those added
                ' in this run.
                cmd = New SqlCommand("select FREEZEtrans.repcode,name,fzuzrsmse,FREEZEtrans.crn from FREEZEtrans,custmast where custmast.offcode=@loc and freezetrans.repcode+freezetrans.loc=custmast.custcode+custmast.offcode and status='FREEZE'", con)
                cmd.Parameters.AddWithValue("@loc", curloc.Trim())

                da = New SqlDataAdapter(cmd)
                If Not ds.Tables("frztrn") Is Nothing Then ds.Tables("frztrn").Rows.Clear()
                da.Fill(ds, "frztrn")

                If ds.Tables("frztrn").Rows.Count > 0 Then
                    For rw As Integer = 0 To ds.Tables("frztrn").Rows.Count - 1
                        ' Each freeze row becomes one table row, numbered from 1.
                        frzstr = frzstr & "<tr>"
                        frzstr = frzstr & "<td align ='center' width= '80'> <font color='maroon'>" & (rw + 1).ToString().Trim() & "</font></td>"
                        frzstr = frzstr & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("frztrn").Rows(rw)("repcode").ToString().Trim() & "</font></td>"
                        frzstr = frzstr & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("frztrn").Rows(rw)("name").ToString().Trim() & "</font></td>"
                        frzstr = frzstr & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("frztrn").Rows(rw)("crn").ToString().Trim() & "</font></td>"
                        frzstr = frzstr & "</tr>"
                    Next
                End If

                If DateTime.Now.Hour < 12 Then
                    ttval = "Morning"
                Else
                    ttval = "Evening"
                End If


                ' The body holds the current date and time, the salutation, the location name, the
                ' freeze table and a fixed CC line.
                tstr = "<html><body>Date: " & Format(DateAndTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & desgval.Trim() & ",<BR>" & curnm.Trim() & ".<BR><BR>Sub: " & curnm.Trim() & " - CRN Customers Auto Freeze, hence they are <U>frozen</U> automatically. <BR> <BR><table border='1'><tr bgcolor='Maroon'><th><font color='white'>SLNO</font></th><th><font color='white'>Customer Code</font></th><th><font color='white'>Name</font></th><th><font color='white'>CRN</font></th></tr>" & frzstr & "</table><BR>CC: The Credit Controller<BR><BR><BR><B>This is system generated information.</B></body></html>"

                ' MailAddressCollection.Add accepts a comma-separated list, so all users are added
                ' in one call.
                message.To.Add(temail)
                ' sbustr is still empty at this point, so this branch appends only the division
                ' heads, and only when there are rows to report.
                If ds.Tables("frztrn1").Rows.Count + ds.Tables("frztrn").Rows.Count > 0 Then
                
                    CCMAIL = CCMAIL & "," & MSBUHdMail & sbustr
                Else
                    CCMAIL = CCMAIL
                End If


                ' The customer care id is added to CC whenever it is non-blank, whether or not
                ' there are rows.
                If CCareID.Trim() <> "" Then
                    CCMAIL = CCMAIL & "," & CCareID
                End If

                message.CC.Add(CCMAIL)
                message.From = New MailAddress(FEMAIL.Trim())
                message.IsBodyHtml = True
                message.Body = tstr
                message.Subject = curnm.Trim & " - CRN Customers" & " (" & MSBUCdHead & ")"

                ' Timeout is in milliseconds, so 100000 is 100 seconds.
                mailClient.Timeout = 100000
                mailClient.Host = OutGoingServer
                ' The port string read in MailServerFill is converted to an integer implicitly
                ' here.
                mailClient.Port = OutGoingPort
                mailClient.EnableSsl = True

                mailClient.Credentials = passCredit
                Try
                    ' The message is built for every division but is sent only when there are
                    ' freeze rows.
                    If ds.Tables("frztrn1").Rows.Count + ds.Tables("frztrn").Rows.Count > 0 Then
                        mailClient.Send(message)
                    End If
                Catch ex As Exception
                    edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CRN Send Mail -',@startdt,@enddt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
                    edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@enddt", edt)
                    edcmd.ExecuteNonQuery()
                End Try

            Catch ex As Exception
                edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlConnection(constr)
                con.Open()
                edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CRN Send Mail O',@startdt,@enddt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
                edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@enddt", edt)
                edcmd.ExecuteNonQuery()
            End Try

            ' con is whichever connection was assigned last: either the one opened above or one
            ' opened by a catch block that logged a failure.
            con.Close()
            message.Dispose()
            mailClient.Dispose()
            message = Nothing


        Catch ex As Exception

            ' A failure that reaches this outer catch, including one in the cleanup above, is
            ' logged as 'SendML' on a new constr connection.
            edt = Format(DateAndTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlConnection(constr)
            con.Open()
            edcmd = New SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendML',@startdt,@enddt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", curloc.Trim())
            edcmd.Parameters.AddWithValue("@startdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@enddt", edt)
            edcmd.ExecuteNonQuery()

        End Try
    End Sub

End Class
