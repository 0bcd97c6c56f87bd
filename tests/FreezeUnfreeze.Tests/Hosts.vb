Imports System.Configuration
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

' What the tests share: their databases on the SQL Server stand-in, the mail host's mailbox and
' the program runs. Every test starts from empty databases that it fills itself.
Public Class Mail
    Public [To], Cc, Subject, Body As String
End Class

Public Module Hosts
    Public ReadOnly Databases As String()() = {
        New String() {"Brnmasters", "Brnmasters"}, New String() {"BR02.Brnmasters", "Brnmasters"}, New String() {"CoMasters", "Central"},
        New String() {"Brnmasters2526", "Archive"}, New String() {"Brnmasters2425", "Archive"}, New String() {"Brnmasters2324", "Archive"}}

    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Maildir As String = Path.Combine(If(Environment.GetEnvironmentVariable("FU_MAILDIR"), "/tmp/freezeunfreeze/maildir"), "new")

    Function Connect(database As String) As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.AppSettings("constring")) With {.InitialCatalog = database}
        Dim conn As New SqlConnection(builder.ConnectionString)
        conn.Open()
        Return conn
    End Function

    ' Runs sql with the values as @p0, @p1, ... and returns its rows.
    Function Query(database As String, sql As String, ParamArray values As Object()) As DataTable
        Using conn = Connect(database), command As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i) Is Nothing, CObj(DBNull.Value), values(i).ToString()))
            Next
            Dim table As New DataTable()
            Call New SqlDataAdapter(command).Fill(table)
            Return table
        End Using
    End Function

    ' Inserts one row for each array of values into target, "table(col1,col2,...)".
    Sub Insert(database As String, target As String, ParamArray rows As Object()())
        For Each row In rows
            Query(database, "insert into " & target & " values (" & String.Join(",", Enumerable.Range(0, row.Length).Select(Function(i) "@p" & i)) & ")", row)
        Next
    End Sub

    Function DaysAgo(days As Integer) As String
        Return Today.AddDays(-days).ToString("yyyy-MM-dd")
    End Function

    ' Empty databases made from the schema, an empty mailbox, and location 01 with its division
    ' BOOKS (codes 10 and 11), its approvers and the branches 01 (this server) and 02 (BR02).
    Sub Reset()
        For Each db In Databases
            Dim schema = File.ReadAllText(Path.Combine(Here, "schema", db(1) & ".sql"))
            Dim drops = Regex.Matches(schema, "CREATE TABLE (\w+)").Cast(Of Match)().Select(Function(m) "DROP TABLE IF EXISTS " & m.Groups(1).Value & ";")
            Query(db(0), String.Concat(drops) & schema)
        Next
        If Directory.Exists(Maildir) Then Array.ForEach(Directory.GetFiles(Maildir), AddressOf File.Delete)
        Insert("Brnmasters", "curloc", {"01", "localhost", "2525", "2026-04-01"})
        Insert("Brnmasters", "offcode(code,othbrnloc,othbrnfet,custcareid,fzdesg,fzmail,acctemail,stocksid,rmmail)", {"01", "'02'", "", "care@lanvador.example", "The Branch Manager", "fz@lanvador.example",
                                         "acct@lanvador.example", "stock@lanvador.example", "rm@lanvador.example"})
        Insert("Brnmasters", "offcode(code)", {"02"})
        Insert("Brnmasters", "sbucode", {"10", "Books", "BOOKS"}, {"11", "Journals", "BOOKS"})
        Insert("Brnmasters", "mktuser", {"exec1", "Executive", "F1"}, {"head1", "Division Head", "F2"})
        Insert("Brnmasters", "apprflow", {"01", "10", "F1", "F2", "F2"})
        Insert("CoMasters", "BRNLOC", {"01", "SQLSRV"}, {"02", "BR02"})
    End Sub

    ' A customer of location loc in division code 10 (typcust 2, so the 18 months' freeze leaves it).
    Sub Customer(database As String, code As String, loc As String, fzdays As Integer, fzamt As Integer, Optional curbln As Integer = 0, Optional crn As String = Nothing)
        Insert(database, "custmast(custcode,offcode,name,sbutyp,fzdays,fzamt,ufzdays,curbln,crperiod,fzuzrsmse,typcust,crn)",
               {code, loc, "Name of " & code, "10", fzdays, fzamt, fzdays, curbln, 30, code.ToLower() & ".rep@lanvador.example", "2", crn})
    End Sub

    Function Mails() As List(Of Mail)
        Dim found As New List(Of Mail)
        If Not Directory.Exists(Maildir) Then Return found
        For Each file In New DirectoryInfo(Maildir).GetFiles().OrderBy(Function(f) f.LastWriteTimeUtc)
            Dim parts = Regex.Split(IO.File.ReadAllText(file.FullName), "\r?\n\r?\n")
            Dim head = Regex.Replace(parts(0), "\r?\n[ \t]+", " ")
            Dim header = Function(name As String) Regex.Match(head, "^" & name & ": (.*)$", RegexOptions.Multiline).Groups(1).Value.Trim()
            Dim body = String.Join(vbLf, parts.Skip(1))
            If header("Content-Transfer-Encoding") = "base64" Then body = Encoding.UTF8.GetString(Convert.FromBase64String(body))
            found.Add(New Mail With {.To = header("To"), .Cc = header("Cc"), .Subject = header("Subject"), .Body = body})
        Next
        Return found
    End Function

    Function MailAbout(subject As String) As Mail
        Dim found = Mails().Where(Function(m) m.Subject.Contains(subject)).ToList()
        Assert.True(found.Count = 1, "one mail about """ & subject & """ expected, found " & found.Count & " in: " & String.Join(" | ", Mails().Select(Function(m) m.Subject)))
        Return found(0)
    End Function

    ' The table cell that the reports write for a value.
    Function Cell(value As String) As String
        Return "<font color='maroon'>" & value & "</font>"
    End Function

    ' Starts a program as a user does and waits for it to end, three minutes at most.
    Sub Run(program As String)
        Using process = Diagnostics.Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Here, program) & """") With {.UseShellExecute = False})
            If Not process.WaitForExit(180000) Then
                process.Kill()
                Assert.True(False, program & " did not end")
            End If
        End Using
    End Sub

    ' The first column of sql's rows.
    Function Values(database As String, sql As String, ParamArray parameters As Object()) As String()
        Return Query(database, sql, parameters).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray()
    End Function

    Function Log(database As String, name As String) As String()
        Return Values(database, "select status from ERRLOGREP where name like @p0", name)
    End Function
End Module
