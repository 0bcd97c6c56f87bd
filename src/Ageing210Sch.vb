Imports System.Data.SqlClient
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Mail

Partial Public Class Ageing210Sch
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Runs the credit-control jobs for one location. These are the ageing-based automatic freeze
    ''' and unfreeze of customer accounts, copying those freezes to linked branch databases, advance
    ''' alerts for accounts about to freeze, executive approval-limit alerts, freezes for customers
    ''' with no transactions, and stock-return requisition reminders, each ending in an HTML e-mail.
    ''' Every job first builds the shared "division" table, one row per division category with a
    ''' quoted list of its codes, and then loops over it with the field mxi. The query and mail
    ''' methods read mxi to pick the current division's codes. Query methods fill named tables in
    ''' the shared DataSet ds, and the matching mail method reads the same table afterwards, so each
    ''' query must run before its mail step, and MailServerFill must have run before any send
    ''' because it supplies the SMTP host and port. Each step writes success, "NO ROWS" or the
    ''' exception text to ERRLOGREP instead of rethrowing.
    ''' </summary>
    Dim constr As String = New String(ConfigurationSettings.AppSettings("constring"))
    ''' <summary>
    ''' Second connection string. It is used for the BRNLOC lookups and for the cross-database copy
    ''' statements in AutoFrzUnFrz, which reach other branches through the server prefixes read from
    ''' BRNLOC.
    ''' </summary>
    Dim costr As String = New String(ConfigurationSettings.AppSettings("costring"))
    ''' <summary>
    ''' Printed at the top of every mail body and used as the prefix of every subject line.
    ''' </summary>
    Dim curnm As String = New String(ConfigurationSettings.AppSettings("CurName"))
    Dim cmpnm As String = New String(ConfigurationSettings.AppSettings("CompName"))
    Dim shrtnm As String = New String(ConfigurationSettings.AppSettings("ShrtNm"))
    ''' <summary>
    ''' Created from costr here, but AutoFrzUnFrz replaces it with a fresh connection each time it
    ''' needs one, so this first instance is only a starting value.
    ''' </summary>
    Dim cofcon As New SqlConnection(costr)
    ''' <summary>
    ''' Single DataSet shared by every method. Tables are addressed by name and emptied before each
    ''' refill, so a table filled by a query method (for example "aged", "AlertDiv", "ExecTrns" or
    ''' "appaged") is exactly what the next mail method reads. Lookups by name ignore case when only
    ''' one table matches, so "division" and "Division" reach the same table.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' mxi is the index of the division currently being processed. The caller loops use this field
    ''' directly as their loop variable, so AutoFrz, AutoDeFrz, SendMail and the alert methods can
    ''' read ds.Tables("division").Rows(mxi) without a parameter. i and l are also shared fields,
    ''' reused as loop counters by several methods.
    ''' </summary>
    Dim i, bi, mxi, l, r As Integer
    Dim amtval As Double
    ''' <summary>
    ''' Location code that scopes nearly every query and every log row. It must be set before the
    ''' form loads, since every error handler calls MCurloc.Trim(), which throws when it is Nothing.
    ''' </summary>
    Public MCurloc As String
    ''' <summary>
    ''' Mail state shared across calls. CCMAIL, temail, desgval and ttval are reassigned by the mail
    ''' methods, so a value left by an earlier call survives whenever a lookup returns no rows.
    ''' MSBUHdMail and MSBUCdHead are set per division by the caller loops before the mail methods
    ''' run, and CCareID is filled from offcode.
    ''' </summary>
    Dim tconstr, dayval, FEMAIL, fPWD, temail, CCMAIL, bccmail, desgval, ttval, MSBUHdMail, MSBUCdHead As String, TOexecmail, CCexecmail As String, CCareID As String
    ''' <summary>
    ''' sdt and edt are the start and end times written to ERRLOGREP. frzsdt keeps the start time of
    ''' AutoFrz so that SendMail can still find this run's freezes after AutoDeFrz has overwritten
    ''' sdt.
    ''' </summary>
    Dim sdt, edt, frzsdt As String
    Dim cmd, cmd1, dcmd, getcmd, bcmd, refcmd, inscmd, edcmd, instrncmd, delfrz, instrncmd1, descmd As SqlClient.SqlCommand
    Dim sbucmd, sbucmd1, getuid, scmd, fcmd As SqlClient.SqlCommand
    Dim da, da1, dda, getda, bda, refda, desda As SqlClient.SqlDataAdapter
    Dim sbuda, sbuda1, uidda, sda, fda As SqlClient.SqlDataAdapter
    Dim con, tcon, scon As SqlClient.SqlConnection
    Dim mylog As New Object()
    Dim createlog As Stream
    ''' <summary>
    ''' OutGoingServer and OutGoingPort are filled from the curloc table by MailServerFill. The port
    ''' is kept as a string and converted to an integer when it is assigned to SmtpClient.Port.
    ''' </summary>
    Dim user_smtp, password_smtp, OutGoingServer, OutGoingPort As String
    ''' <summary>
    ''' Calendar years derived by MailServerFill from the financial-year start date in curloc. They
    ''' are used to name the two earlier yearly databases.
    ''' </summary>
    Dim LstST, LStend, Prvst, Prvend As Integer
    ''' <summary>
    ''' Date built from the last-year start by MailServerFill. AutoCustNoTrnsFrz uses it to leave
    ''' out customers created on or after it.
    ''' </summary>
    Dim MCrDt As Date
    ''' <summary>
    ''' Database names for the current, last and previous year. AutoCustNoTrnsFrz reads artrans from
    ''' all three, so they must be set by MailServerFill first.
    ''' </summary>
    Dim CurrYrDBNM, LstYrDBNM, PrvYrDBNM As String
    ''' <summary>
    ''' Reads the curloc row to get the outgoing SMTP server and port and to derive the names of the
    ''' two earlier yearly databases. It must run before any mail is sent and before
    ''' AutoCustNoTrnsFrz. Its results live only in fields, so callers call it again whenever they
    ''' need fresh values.
    ''' </summary>
    Public Sub MailServerFill()
        Try
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' curloc is expected to hold one row; only Rows(0) is read below.
            Dim cmd = New SqlClient.SqlCommand("select * from curloc", con)
            Dim da = New SqlClient.SqlDataAdapter(cmd)
            ' Fill appends rows, so the table is cleared first to keep rows from an earlier call
            ' from stacking under the new ones.
            If Not ds.Tables("curlocS") Is Nothing Then
                ds.Tables("curlocS").Clear()
            End If
            da.Fill(ds, "curlocS")
            ' Server and port are only taken when outgngser has text; otherwise the values from an
            ' earlier call stay in place. Rows(0) needs at least one curloc row: with none this
            ' line throws, the handler logs FAILED, and the year database names keep their
            ' previous values.
            If Not (IsDBNull(ds.Tables("curlocS").Rows(0)("outgngser").ToString()) Or ds.Tables("curlocS").Rows(0)("outgngser").ToString() = "") Then
                OutGoingServer = ds.Tables("curlocS").Rows(0)("outgngser").ToString()
                OutGoingPort = ds.Tables("curlocS").Rows(0)("outgngprt").ToString()
            End If
          ' Second guard around the year derivation, so that an empty table falls through to the
          ' single-database names below.
          if Not ds.Tables("curlocS") Is nothing then
            if ds.Tables("curlocS").Rows.count >0 then
                ' Worked example: if yearst falls in calendar year Y, LstST = Y-1, LStend = Y,
                ' Prvst = Y-2 and Prvend = Y-1. The last year therefore spans Y-1 to Y, and the
                ' one before it spans Y-2 to Y-1.
                LstST = (DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString())).Year - 1
                ' The string "1/4/" plus the year is parsed with the current culture. A day-first
                ' culture reads it as day 1 of month 4, and a month-first culture reads it as
                ' month 1, day 4.
                MCrDt = DateTime.Parse("1/4/" & LstST.ToString())
                LStend = (DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString())).Year
                Prvst = (DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString())).Year - 2
                Prvend = (DateTime.Parse(ds.Tables("curlocS").Rows(0)("yearst").ToString())).Year - 1

                ' The current year's database is the one that constr connects to.
                CurrYrDBNM = con.Database
                ' Earlier databases are named by appending the last two digits of each year. For a
                ' database DB and years ending in 23 and 24 the result is DB2324, and the year
                ' before gives DB2223. Substring(2, 2) needs four-digit years.
                LstYrDBNM = con.Database & LstST.ToString().Substring(2, 2) & LStend.ToString().Substring(2, 2)
                PrvYrDBNM = con.Database & Prvst.ToString().Substring(2, 2) & Prvend.ToString().Substring(2, 2)
            else
                ' Without a curloc row all three names fall back to the current database, so the
                ' no-transaction query then reads the same artrans table three times.
                CurrYrDBNM = con.Database
                LstYrDBNM = con.Database
                PrvYrDBNM = con.Database
            end if
          End if
            ' The connection is closed only on the success path.
            con.Close()
        Catch ex As Exception
            ' On any failure a new connection is opened and the exception text is written to
            ' ERRLOGREP with status FAILED. sdt may still hold the start time of an earlier step,
            ' and an empty string is logged when it was never set.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "MailServer -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    ''' <summary>
    ''' Creates the in-memory "division" table with three string columns that default to empty. name
    ''' holds the division category, FullName holds the label used in subjects, and code holds a
    ''' comma-separated, single-quoted list of codes ready to drop into an SQL IN clause. Adding a
    ''' table whose name already exists throws, so callers check for it or remove it first.
    ''' </summary>
    Public Sub Data_Table()
        Try
            ' This throws a duplicate-name error on a second call without removal, which lands in
            ' the handler below.
            ds.Tables.Add("Division")
            ds.Tables("Division").Columns.Add("code").DefaultValue = ""
            ds.Tables("Division").Columns.Add("Name").DefaultValue = ""
            ds.Tables("Division").Columns.Add("FullName").DefaultValue = ""
        Catch ex As Exception
            ' A failure here is logged with status DTFAILED, which separates it from the other
            ' FAILED rows even though the name text reuses the MailServer prefix.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'DTFAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "MailServer -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    ''' <summary>
    ''' Opening the form runs the whole freeze and unfreeze job at once: the division table is
    ''' created, then Button1_Click does the work.
    ''' </summary>
    Private Sub Ageing210Sch_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Call Data_Table()
            ' The event's own sender and arguments are passed on, so the click handler behaves the
            ' same as a real button press.
            Call Button1_Click(sender, e)
        Catch ex As Exception
            ' This handler only sees failures outside Data_Table and Button1_Click, since each of
            ' those logs and swallows its own exceptions. The log row carries a fixed name instead
            ' of the exception text.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'LOAD ERR -',@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Auto Freeze and Auto UnFreeze Function 
    ''' </summary>
    Public Sub Button1_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles Button1.Click
        ' For each division the flow is: collect division-head addresses into MSBUHdMail, set
        ' MSBUCdHead, then freeze, unfreeze, load mail settings and send the report, in that
        ' order, because SendMail lists the freezetrans rows that the two steps before it just
        ' wrote. After all divisions, AutoFrzUnFrz copies the day's freezes to linked branches
        ' once.
        Try
            Dim brn As Boolean = False
            ' Data_Table is only called when the table is missing, because adding it twice throws.
            ' Existing rows are not cleared here, so rows from an earlier run of this handler
            ' remain in the table.
            If ds.Tables("division") Is Nothing Then
                call Data_Table()
            End If
            ' The adapters open and close scon themselves around each Fill, so the connection is
            ' never opened explicitly.
            scon = New SqlClient.SqlConnection(constr)
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", scon)
            ' If(MCurloc, "") sends an empty code when no location is set, so the lookup returns
            ' no rows instead of failing on a null parameter value.
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            ' offcode is cleared before the refill so that Rows(0) below is this location's row
            ' and not a leftover row.
            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            ' With no offcode row the customer-care address is blanked, so no stale value from an
            ' earlier run is reused.
            if ds.Tables("offcode").rows.count>0 then
            if (IsDBNull(ds.Tables("offcode").Rows(0)("othbrnloc"))) Or ds.Tables("offcode").Rows(0)("othbrnloc").ToString.Trim = "" then
                brn=false
            else
                brn=True
            end if

            ' CCareID is only kept when the column has text; SendMail adds it to the CC list when
            ' it is not empty.
            If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
            Else
                CCareID = ""
            End If
            else
                CCareID = ""
            end if
            ' Each distinct, non-blank division category becomes at most one row of the division
            ' table.
            sbucmd = New SqlClient.SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlClient.SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then
                ds.Tables("divcat").Clear()
            End If
            ' divcat is cleared first because Fill would otherwise append this run's categories to
            ' the previous run's list.
            sbuda.Fill(ds, "divcat")
            For i As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                Dim sbutypval As String = ""
                ' The codes of one category, ordered by code, so the IN-list built below is always
                ' in the same order.
                sbucmd1 = New SqlClient.SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(i)("divcat").ToString.Trim)
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbucode") Is Nothing Then
                    ds.Tables("sbucode").Clear()
                End If
                sbuda1.Fill(ds, "sbucode")
                ' Categories with no sbucode rows are skipped, so the division table can have
                ' fewer rows than divcat.
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim
                    ' The label is the category itself when the category groups several codes, and
                    ' the single code's own name when it holds only one.
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim.ToUpper
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString.Trim.ToUpper
                    End If
                    ' Builds the IN-list: codes A1 and B2 give 'A1','B2'. The string is later
                    ' concatenated into several queries, so it must stay a valid list of SQL
                    ' literals.
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        If j = 0 Then
                            sbutypval = "'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        Else
                            sbutypval = sbutypval & ",'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        End If
                    Next
                    ' The code column is what AutoFrz, AutoDeFrz, AutoAlertFrz and the mail
                    ' lookups splice into their IN clauses.
                    dr("code") = sbutypval
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' mxi is the shared field, not a local, and every method called inside this loop reads
            ' the current division through it.
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                ' Division heads are users whose flow code is an external approver code in the
                ' approval flow for this location and any code of the category; the SQL appends
                ' the mail domain to each user id.
                sbucmd1 = New SqlClient.SqlCommand("select uidcode+'@lanvador.example' uidcode from MKTUSER where flowcode in ( select distinct EXTAPPCODE from APPRFLOW where mloc=@loc and REGRP in (select code from SBUCODE where divcat=@divcat))", scon)
                sbucmd1.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("division").Rows(mxi)("name").ToString.Trim.ToUpper())
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbuhdml") Is Nothing Then
                    ds.Tables("sbuhdml").Clear()
                End If
                sbuda1.Fill(ds, "sbuhdml")
                ' Addresses are joined with commas. With no rows MSBUHdMail is cleared, so the
                ' previous division's heads are not copied into this division's mail.
                If ds.Tables("sbuhdml").Rows.Count > 0 Then
                    For l As Integer = 0 To ds.Tables("sbuhdml").Rows.Count - 1
                        If l = 0 Then
                            MSBUHdMail = ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        Else
                            MSBUHdMail = MSBUHdMail & "," & ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        End If
                    Next
                Else
                    MSBUHdMail = ""
                End If
                ' Upper-case label shown in the mail subject for this division.
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString.Trim.ToUpper
                ' AutoFrz must run before SendMail, because it stores frzsdt, which SendMail uses
                ' to list only the freezes made from this run onward.
                Call AutoFrz()
                Call AutoDeFrz()
                ' MailServerFill is repeated for every division and reloads the SMTP host and port
                ' before each send.
                Call MailServerFill()
                ' SendMail reads the freezetrans rows written by the two calls above, not the
                ' DataSet tables they filled.
                call SendMail()
            Next
            ' This runs once after the loop, outside any division, because it copies all of the
            ' day's freezes and unfreezes regardless of division.
            Call AutoFrzUnFrz()
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            ' The FZUFZ prefix marks failures in this driver, as opposed to the FREEZE and
            ' UNFREEZE prefixes logged by the steps it calls.
            edcmd.Parameters.AddWithValue("@name", "FZUFZ -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Copies today's automatic freezes and unfreezes from this location's database to the
    ''' databases of its linked branches, which are named in offcode.othbrnloc. Source and target
    ''' tables are addressed as &lt;server&gt;.Brnmasters.dbo.&lt;table&gt;, and both server names
    ''' come from BRNLOC through the costr connection.
    ''' </summary>
    Public Sub AutoFrzUnFrz()
        Try
            ' sdt holds only today's date, so FRDATE>=@sdt selects everything stamped since
            ' midnight, not just the rows from this run.
            sdt = Format(DateTime.Now, "MM/dd/yyyy")
            ' A fresh connection on costr replaces the shared one before the BRNLOC lookup.
            cofcon = Nothing
            cofcon = New SqlClient.SqlConnection(costr)
            cofcon.Open()
            Dim bstr As String = ""
            Dim bfur As String = ""
            Dim EXdbstr As String
            ' The location is passed as one parameter inside IN, so it matches a single code.
            ' Non-numeric codes and the two listed codes never match.
            scmd = New SqlClient.SqlCommand("select LOC,SHRTNM from BRNLOC where ISNUMERIC(loc)=1 and not LOC in ('99','97') and loc in (@loc) order by loc", cofcon)
            scmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
            sda = New SqlClient.SqlDataAdapter(scmd)
            If Not ds.Tables("mainser") Is Nothing Then
                ds.Tables("mainser").Rows.Clear()
            End If
            sda.Fill(ds, "mainser")
            ' With no BRNLOC row the source prefix is empty, and the statements below then refer
            ' to the tables of the connected database instead of a named server.
            If ds.Tables("mainser").Rows.Count > 0 Then
                EXdbstr = ds.Tables("mainser").Rows(0)("shrtnm").ToString() & ".Brnmasters.dbo."
            Else
                EXdbstr = ""
            End If
            ' scon is the connection left over from the division setup in Button1_Click. cofcon is
            ' closed because each linked branch below opens its own connection.
            scon.Close()
            cofcon.Close()

            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            fcmd = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
            fcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            fda = New SqlClient.SqlDataAdapter(fcmd)
            If Not ds.Tables("bifurfet") Is Nothing Then
                ds.Tables("bifurfet").Rows.Clear()
            End If
            ' bifurfet holds this location's offcode row, read here only for othbrnfet.
            fda.Fill(ds, "bifurfet")
            If ds.Tables("bifurfet").Rows.Count > 0 Then
                ' othbrnfet becomes bfur and is spliced into the unfreeze delete's WHERE clause in
                ' front of the letternum test. It must therefore be empty or a condition ending in
                ' a connector such as "and".
                bfur = ds.Tables("bifurfet").Rows(0)("othbrnfet").ToString.Trim
            Else
                bfur = ""
            End If

            ' othbrnloc may hold a quoted code, and the quotes are stripped so it can be compared
            ' with offcode.code. Each matching row is one linked branch.
            scmd = New SqlClient.SqlCommand("select * from offcode where code in (select replace(othbrnloc,'''','') from offcode where code=@loc)", con)
            scmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
            sda = New SqlClient.SqlDataAdapter(scmd)
            If Not ds.Tables("conloc") Is Nothing Then
                ds.Tables("conloc").Rows.Clear()
            End If
            ' conloc lists the linked branch rows; when it is empty nothing is copied and nothing
            ' is logged.
            sda.Fill(ds, "conloc")
            If ds.Tables("conloc").Rows.Count > 0 Then
                ' i and l here are the class fields, not locals.
                For i = 0 To ds.Tables("conloc").Rows.Count - 1
                    ' A new connection is opened for each linked branch. It is closed at the end
                    ' of each pass, or by the handler if a statement fails.
                    cofcon = Nothing
                    cofcon = New SqlClient.SqlConnection(costr)
                    cofcon.Open()
                    ' Same BRNLOC lookup as above, now for the linked branch code, to get the
                    ' target server prefix.
                    scmd = New SqlClient.SqlCommand("select LOC,SHRTNM from BRNLOC where ISNUMERIC(loc)=1 and not LOC in ('99','97') and loc in (@loc) order by loc", cofcon)
                    scmd.Parameters.AddWithValue("@loc", ds.Tables("conloc").Rows(i)("code").ToString)
                    sda = New SqlClient.SqlDataAdapter(scmd)
                    If Not ds.Tables("linkserver") Is Nothing Then
                        ds.Tables("linkserver").Rows.Clear()
                    End If
                    sda.Fill(ds, "linkserver")
                    If ds.Tables("linkserver").Rows.Count > 0 Then
                        ' For each target server the four statements run in order: copy freeze
                        ' rows, copy their AUTOFREEZE history, delete rows unfrozen today, and
                        ' copy the AUTOUNFRZ history. Every copy is limited to customers present
                        ' in the target's custmast.
                        For l = 0 To ds.Tables("linkserver").Rows.Count - 1
                            ' Example: a short name S gives the prefix S.Brnmasters.dbo., so the
                            ' target freeze table is S.Brnmasters.dbo.freeze.
                            bstr = ds.Tables("linkserver").Rows(l)("shrtnm").ToString() & ".Brnmasters.dbo."

                            inscmd = Nothing
                            ' Copies only those source freeze rows under the fixed letter tag
                            ' whose customer had an AUTOFREEZE entry today. The statement does not
                            ' test whether the target already holds the row, so a second run on
                            ' the same day inserts it again.
                            inscmd = New SqlClient.SqlCommand("insert into " & bstr & "freeze select * from " & EXdbstr & "freeze where letternum='AC:4739/15-1-14' and repcode in (select repcode from " & EXdbstr & "FREEZETRANS where OPCODE in ('AUTOFREEZE') and FRDATE>=@sdt) and repcode in (select custcode from " & bstr & "custmast) ", cofcon)
                            inscmd.Parameters.AddWithValue("@sdt", sdt)
                            inscmd.ExecuteNonQuery()
                            instrncmd = Nothing
                            ' History rows are copied column by column, so the target's own key
                            ' columns are left to the target table.
                            instrncmd = New SqlClient.SqlCommand("insert into " & bstr & "freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt) select opcode,loc,repcode,remarks,frdate,editremarks,status,editdt from " & EXdbstr & "freezetrans where OPCODE in ('AUTOFREEZE') and letternum='AC:4739/15-1-14' and FRDATE>=@sdt and repcode in (select custcode from " & bstr & "custmast)", cofcon)
                            instrncmd.Parameters.AddWithValue("@sdt", sdt)
                            instrncmd.ExecuteNonQuery()

                            inscmd = Nothing
                            ' Removes target freeze rows whose customers were auto-unfrozen today
                            ' at the source. The customer filter reads the source custmast, with
                            ' bfur placed before the letternum test.
                            inscmd = New SqlClient.SqlCommand("delete from " & bstr & "freeze where repcode in (select repcode from " & EXdbstr & "FREEZETRANS where OPCODE in ('AUTOUNFRZ') and FRDATE>=@sdt and repcode in (select custcode from " & EXdbstr & "custmast where " & bfur & " letternum='AC:4739/15-1-14')) and letternum='AC:4739/15-1-14' ", cofcon)
                            inscmd.Parameters.AddWithValue("@sdt", sdt)
                            inscmd.ExecuteNonQuery()
                            instrncmd = Nothing
                            ' The unfreeze history is copied after the delete, so the target ends
                            ' with the freeze row gone and the AUTOUNFRZ entry present.
                            instrncmd = New SqlClient.SqlCommand("insert into " & bstr & "freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt) select opcode,loc,repcode,remarks,frdate,editremarks,status,editdt from " & EXdbstr & "freezetrans where OPCODE in ('AUTOUNFRZ') and letternum='AC:4739/15-1-14' and FRDATE>=@sdt and repcode in (select custcode from " & bstr & "custmast)", cofcon)
                            instrncmd.Parameters.AddWithValue("@sdt", sdt)
                            instrncmd.ExecuteNonQuery()
                        Next
                    End If
                    ' Closes this branch's connection before the next linked branch opens its own.
                    cofcon.Close()
                Next
            End If
        Catch ex As Exception
            ' The branch connection is closed before logging, so a failed pass does not keep it
            ' open.
            If Not cofcon Is Nothing Then cofcon.Close()
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            ' The BFZUFZ prefix separates copy failures from the FZUFZ failures logged by
            ' Button1_Click.
            edcmd.Parameters.AddWithValue("@name", "BFZUFZ -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    ''' <summary>
    ''' Freezes customers of the current division whose aged debits exceed their freeze limits, and
    ''' records each freeze in both freeze and freezetrans.
    ''' </summary>
    Public Sub AutoFrz()
        Try
            ' The start time is also copied to frzsdt, because AutoDeFrz overwrites sdt before
            ' SendMail runs.
            sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
            frzsdt = sdt
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' Two sources are summed per customer: positive age_dr debits at least fzdays old and
            ' totalling more than fzamt, and cleared (chqclr='T') permdccd invoice amounts meeting
            ' the same tests. Customers already in FREEZE under any tag, and those with fzdays and
            ' fzamt both zero, are left out. Each part must pass the fzamt test on its own. With a
            ' limit of 400, parts of 600 and 500 give 1100, but parts of 300 and 300 give no row.
            refcmd = New SqlClient.SqlCommand("select custcode,sum(amt) amt,bifur from (  " &
                                         "select a.CUSTCODE,sum(a.amount) amt,isnull(c.bifur,c.offcode)bifur from age_dr a,CUSTMAST c " &
                                         "where a.custcode+a.loc=c.custcode+c.offcode and a.loc=@loc and a.loc+a.custcode in (select offcode+custcode from custmast where offcode=@loc and sbutyp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ")) and amount>0 and datediff(day,ddate,getdate()) >=(select fzdays from custmast where custcode+offcode=a.custcode+a.loc and OFFCODE=@loc) and not a.loc+a.CUSTCODE in(select loc+REPCODE from FREEZE) and not a.loc+a.CUSTCODE " &
                                         "in (select offcode+custcode from custmast where offcode=@loc and fzdays=0 and fzamt=0) " &
                                         " group by a.custcode,c.bifur,a.loc,c.OFFCODE having sum(amount)>(select fzamt from custmast where custcode+offcode=a.custcode+a.loc and offcode=@loc) " &
                                         "union all " &
                                         "select a.CUSTCODE,isnull(sum(a.invamt),0) amt,isnull(c.bifur,c.offcode)bifur from permdccd a,CUSTMAST c " &
                                         "where a.chqclr='T' and a.custcode+a.loc=c.custcode+c.offcode and a.loc=@loc and a.custcode+a.loc in (select custcode+offcode from custmast where offcode=@loc and sbutyp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ")) and invamt>0 and datediff(day,date,getdate()) >=(select fzdays from custmast where custcode+offcode=a.custcode+a.loc) and not a.loc+a.CUSTCODE in (select loc+REPCODE from FREEZE) and not a.loc+a.CUSTCODE " &
                                         "in(select offcode+custcode from custmast where offcode=@loc and fzdays=0 and fzamt=0) " &
                                         "group by a.custcode,c.bifur,c.offcode,a.loc having isnull(sum(invamt),0)>(select fzamt from custmast where custcode+offcode=a.custcode+a.loc) " &
                                         ") as t group by custcode,bifur " &
                                         "order by custcode ", con)
            ' Only @loc is a parameter here; the division codes are placed in the SQL text from
            ' the division row.
            refcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            refda = New SqlClient.SqlDataAdapter(refcmd)
            ' aged is cleared so that the loop below sees only this division's candidates.
            If Not ds.Tables("aged") Is Nothing Then
                ds.Tables("aged").Rows.Clear()
            End If
            refda.Fill(ds, "aged")
            ' Every returned customer is frozen; the query has already applied all the limits.
            If ds.Tables("aged").Rows.Count > 0 Then
                ' i is the class field, shared with other methods.
                For i = 0 To ds.Tables("aged").Rows.Count - 1
                    ' The customer's name and limits are read again, because the aged query
                    ' returns only code, amount and bifur.
                    getcmd = New SqlClient.SqlCommand("select name,fzdays,fzamt from custmast where custcode=@custcode and offcode=@loc", con)
                    getcmd.Parameters.AddWithValue("@custcode", ds.Tables("aged").Rows(i)("custcode").ToString)
                    getcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                    getda = New SqlClient.SqlDataAdapter(getcmd)
                    If Not ds.Tables("cst") Is Nothing Then
                        ds.Tables("cst").Rows.Clear()
                    End If
                    getda.Fill(ds, "cst")
                    ' Rows(0) assumes the customer exists for this location. fzamt must parse as a
                    ' number; otherwise the loop stops here with the earlier freezes already
                    ' written, and the failure is logged.
                    dayval = ds.Tables("cst").Rows(0)("fzdays").ToString
                    amtval = Double.Parse(ds.Tables("cst").Rows(0)("fzamt").ToString)
                    inscmd = Nothing
                    ' The letter tag stamped here is the one AutoDeFrz and AutoFrzUnFrz filter on,
                    ' so only rows with it can later be auto-unfrozen or copied.
                    inscmd = New SqlClient.SqlCommand("insert into freeze (loc,repcode,name,remarks,frdate,letternum,origdate) values (@loc,@repcode,@name,@remarks,GETDATE(),'AC:4739/15-1-14',GETDATE())", con)
                    inscmd.Parameters.AddWithValue("@loc", MCurloc)
                    inscmd.Parameters.AddWithValue("@repcode", ds.Tables("aged").Rows(i)("custcode").ToString())
                    ' Apostrophes are removed from the name before it is stored.
                    inscmd.Parameters.AddWithValue("@name", ds.Tables("cst").Rows(0)("name").ToString.Trim.Replace("'", ""))
                    ' Example: fzdays 180 and fzamt 1000 give "AUTO FREEZE - EXCEEDING 180 + DAYS
                    ' OVERDUE CUSTOMERS FOR AN AMOUNT OF Rs. 1000/- AND ABOVE". The same text goes
                    ' to freezetrans.
                    inscmd.Parameters.AddWithValue("@remarks", "AUTO FREEZE - EXCEEDING " & dayval.Trim & " + DAYS OVERDUE CUSTOMERS FOR AN AMOUNT OF Rs. " & amtval.ToString & "/- AND ABOVE")
                    inscmd.ExecuteNonQuery()

                    instrncmd = Nothing
                    ' The history row carries status FREEZE, which SendMail selects on, and the
                    ' AUTOFREEZE opcode, which AutoFrzUnFrz copies by.
                    instrncmd = New SqlClient.SqlCommand("insert into freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt)values('AUTOFREEZE',@loc,@repcode,@remarks,getdate(),'','FREEZE',NULL)", con)
                    instrncmd.Parameters.AddWithValue("@loc", MCurloc)
                    instrncmd.Parameters.AddWithValue("@repcode", ds.Tables("aged").Rows(i)("custcode").ToString())
                    instrncmd.Parameters.AddWithValue("@remarks", "AUTO FREEZE - EXCEEDING " & dayval.Trim & " + DAYS OVERDUE CUSTOMERS FOR AN AMOUNT OF Rs. " & amtval.ToString & "/- AND ABOVE")
                    instrncmd.ExecuteNonQuery()
                Next
                ' One SUCCEDED log row is written per run, not per customer.
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'FREEZE',@sdt,@edt,'SUCCEDED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            Else
                ' When nothing qualifies, a NO ROWS row is logged, still under the FREEZE name.
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'FREEZE',@sdt,@edt,'NO ROWS')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ' A failure part-way through leaves the freezes already inserted in place; only the
            ' FAILED row records that the run did not finish.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "FREEZE -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Auto UnFreeze Below 180 Days Outstanding before 10 days Outstanding
    ''' </summary>
    Public Sub AutoDeFrz()
        ' Unfreezes customers of the current division whose whole balance now falls inside their
        ' unfreeze window, deletes their tagged freeze row and writes an AUTOUNFRZ history row.
        Try
            sdt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            ' dayval is cleared so that a remark never shows the value left by AutoFrz.
            dayval = ""
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' A customer frozen under the fixed tag qualifies when debits no older than ufzdays,
            ' minus all credits, equal CURBLN, meaning none of the balance is older than ufzdays.
            ' Example: CURBLN 5000 with 5000 of debits inside the window and no credits qualifies;
            ' if 1000 of it is older, the difference is 4000 and the customer stays frozen.
            ' Customers with cleared permdccd items at least fzdays old, or with ufzdays 0, are
            ' left out.
            refcmd = New SqlClient.SqlCommand(" select distinct custcode,curbln,isnull(bifur,offcode)bifur,agedr=case when not (CUSTCODE IS null) " &
                                          " then (select isnull(sum(amount),0) from age_dr where loc=@loc and custmast.CUSTCODE+custmast.offcode=age_dr.CUSTCODE+age_Dr.loc  and datediff(day,age_dr.ddate,getdate()) <=(select ufzdays from custmast where offcode=@loc and custcode+offcode=age_dr.custcode+age_dr.loc))  " &
                                          "-(select isnull(sum(amount),0) from age_cr where loc=@loc and custmast.CUSTCODE+custmast.offcode=age_cr.CUSTCODE+age_cr.loc) end  from CUSTMAST where sbutyp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ") " &
                                          "and offcode+CUSTCODE in (select loc+REPCODE from FREEZE where loc=@loc and  upper(rtrim(isnull(LETTERNUM,'')))=upper('AC:4739/15-1-14')) and not offcode+custcode in  " &
                                          "(select loc+CUSTCODE from PERMDCCD where loc=@loc and CHQCLR='T' and datediff(day,date,getdate()) >=  " &
                                          "(select fzdays from custmast where offcode=@loc and custcode+offcode=PERMDCCD.custcode+permdccd.loc))  " &
                                          " and not offcode+CUSTCODE in(select offcode+custcode from custmast where offcode=@loc and ufzdays=0) and   " &
                                          "((select isnull(sum(amount),0) from age_dr where loc=@loc and custmast.CUSTCODE+custmast.offcode=age_dr.CUSTCODE+age_dr.loc  " &
                                          " and datediff(day,age_dr.ddate,getdate()) <=(select ufzdays from custmast where offcode=@loc and  custcode+offcode=age_dr.custcode+age_dr.loc))-(select isnull(sum(amount),0) from age_cr  " &
                                          " where loc=@loc and custmast.CUSTCODE+custmast.OFFCODE=age_cr.CUSTCODE+age_cr.loc)=CURBLN)", con)
            ' As in AutoFrz, only @loc is a parameter; the division codes are part of the SQL
            ' text.
            refcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            refda = New SqlClient.SqlDataAdapter(refcmd)
            If Not ds.Tables("aged1") Is Nothing Then
                ds.Tables("aged1").Rows.Clear()
            End If
            refda.Fill(ds, "aged1")
            ' Each returned customer is unfrozen; the query already applied all the conditions.
            If ds.Tables("aged1").Rows.Count > 0 Then
                For i = 0 To ds.Tables("aged1").Rows.Count - 1
                    ' ufzdays is read again, only to write it into the remark.
                    getcmd = New SqlClient.SqlCommand("select name,ufzdays from custmast where custcode=@custcode and offcode=@loc", con)
                    getcmd.Parameters.AddWithValue("@custcode", ds.Tables("aged1").Rows(i)("custcode").ToString)
                    getcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                    getda = New SqlClient.SqlDataAdapter(getcmd)
                    If Not ds.Tables("cst1") Is Nothing Then
                        ds.Tables("cst1").Rows.Clear()
                    End If
                    getda.Fill(ds, "cst1")
                    ' Rows(0) assumes the customer row exists; without it this line throws and the
                    ' remaining customers are not processed.
                    dayval = ds.Tables("cst1").Rows(0)("ufzdays").ToString
                    ' Only the row with the ageing tag is deleted, so freezes made under other
                    ' tags, such as the no-transaction freeze, remain.
                    delfrz = New SqlClient.SqlCommand("delete freeze where loc=@loc and repcode=@repcode and letternum='AC:4739/15-1-14'", con)
                    delfrz.Parameters.AddWithValue("@loc", MCurloc)
                    delfrz.Parameters.AddWithValue("@repcode", ds.Tables("aged1").Rows(i)("custcode").ToString)
                    delfrz.ExecuteNonQuery()
                    instrncmd = Nothing
                    ' Status UNFREEZE is what SendMail's second list selects on.
                    instrncmd = New SqlClient.SqlCommand("insert into freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt)values('AUTOUNFRZ',@loc,@repcode,@remarks,getdate(),'','UNFREEZE',NULL)", con)
                    instrncmd.Parameters.AddWithValue("@loc", MCurloc)
                    instrncmd.Parameters.AddWithValue("@repcode", ds.Tables("aged1").Rows(i)("custcode").ToString())
                    ' Example: ufzdays 180 gives "AUTO UNFREEZE - AS OUTSTANDING AMOUNT IS LESS
                    ' THAN 180 DAYS".
                    instrncmd.Parameters.AddWithValue("@remarks", "AUTO UNFREEZE - AS OUTSTANDING AMOUNT IS LESS THAN " & dayval.Trim & " DAYS")
                    instrncmd.ExecuteNonQuery()
                Next
                ' One SUCCEDED row is written per run, under the UNFREEZE name.
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'UNFREEZE',@sdt,@edt,'SUCCEDED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            Else
                ' No frozen customer met the rule, so only a NO ROWS row is written.
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'UNFREEZE',@sdt,@edt,'NO ROWS')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "UNFREEZE -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
            con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds and sends the per-division freeze and unfreeze report. To holds the division's local
    ''' approvers. CC holds the office addresses, then the division heads and the addresses listed
    ''' in the customers' fzuzrsmse fields, then the customer-care id. The mail is only sent when
    ''' the run produced at least one freeze or unfreeze row.
    ''' </summary>
    Public Sub SendMail()
        Try
            Dim MailMsg As MailMessage = New MailMessage()
            Dim smtp As SmtpClient = New SmtpClient()
            ' Sender address and credentials used for SMTP authentication.
            FEMAIL = "co.it@lanvador.example"
            fPWD = "<SMTP_PASSWORD>"
            Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
            Try
                ' MailMsg was just created, so this branch never runs.
                If MailMsg Is Nothing Then
                    MailMsg = New MailMessage()
                End If
                Dim body As String = ""
                Dim fzbody As String = ""
                Dim afzbody As String = ""
                Dim brnval As String = ""
                Dim desgnm As String = ""
                Dim tomail As String = ""
                Dim val As Integer = 0
                Dim CurDate As Date = Today.Date
                Dim sdate As String = CurDate.ToShortDateString

                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                ' Local approvers are users whose flow code is the local approver code for this
                ' location and any of the division's codes.
                Dim mcmd = New SqlClient.SqlCommand("select * from mktuser where flowcode in (select lclappcode from apprflow where mloc=@loc and regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString & "))", con)
                mcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                Dim mda = New SqlClient.SqlDataAdapter(mcmd)
                ' mktusr is cleared so that the approver list is only this division's.
                If Not ds.Tables("mktusr") Is Nothing Then
                    ds.Tables("mktusr").Rows.Clear()
                End If
                mda.Fill(ds, "mktusr")

                ' desgnm becomes "The " plus the designations joined by "/", for example "The
                ' X/Y". It opens the letter and also gates sending below. With no approver rows
                ' both desgnm and tomail stay empty.
                If ds.Tables("mktusr").Rows.Count > 0 Then
                    desgnm = "The "
                    tomail = ""
                    For i As Integer = 0 To ds.Tables("mktusr").Rows.Count - 1
                        If i = 0 Then
                            tomail = ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                            desgnm = desgnm & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                        Else
                            tomail = tomail & "," & ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                            desgnm = desgnm & "/" & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                        End If
                    Next
                End If

                ' The office row supplies the fixed CC addresses.
                descmd = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
                descmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
                desda = New SqlClient.SqlDataAdapter(descmd)
                If Not ds.Tables("offcd") Is Nothing Then
                    ds.Tables("offcd").Rows.Clear()
                End If
                desda.Fill(ds, "offcd")
                If ds.Tables("offcd").Rows.Count > 0 Then
                    ' CC starts from four office addresses. When offcd has no row, CCMAIL keeps
                    ' whatever an earlier call left in it.
                    CCMAIL = ds.Tables("offcd").Rows(0)("fzmail").ToString & "," & ds.Tables("offcd").Rows(0)("acctemail").ToString & "," & ds.Tables("offcd").Rows(0)("stocksid").ToString
                    CCMAIL = CCMAIL & "," & ds.Tables("offcd").Rows(0)("rmmail").ToString
                End If
                ' The freeze list holds FREEZE history rows stamped at or after frzsdt, the start
                ' of this run's AutoFrz, joined to custmast for the name and the extra mail list.
                cmd = New SqlClient.SqlCommand("select FREEZEtrans.repcode,name,fzuzrsmse from FREEZEtrans,custmast where custmast.offcode=@loc and freezetrans.repcode+freezetrans.loc=custmast.custcode+custmast.offcode and FRDATE>=@sdt and status='FREEZE'", con)
                cmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                cmd.Parameters.AddWithValue("@sdt", frzsdt.Trim)
                da = New SqlClient.SqlDataAdapter(cmd)
                If Not ds.Tables("frztrn") Is Nothing Then
                    ds.Tables("frztrn").Rows.Clear()
                End If
                da.Fill(ds, "frztrn")
                ' Each freeze becomes one table row with a serial number, customer code and name.
                If ds.Tables("frztrn").Rows.Count > 0 Then
                    For i As Integer = 0 To ds.Tables("frztrn").Rows.Count - 1
                        fzbody = fzbody & "<tr>"
                        ' The serial number starts at 1 for each list.
                        fzbody = fzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                        fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("frztrn").Rows(i)("repcode").ToString.Trim & "</font></td>"
                        fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("frztrn").Rows(i)("name").ToString.Trim & "</font></td>"
                        fzbody = fzbody & "</tr>"
                    Next
                End If
                ' Unfreezes use sdt, which AutoDeFrz set when it started, so this list only covers
                ' rows written from that point on.
                cmd1 = New SqlClient.SqlCommand("select FREEZEtrans.repcode,name,fzuzrsmse from FREEZEtrans,custmast where custmast.offcode=@loc and  freezetrans.repcode+freezetrans.loc=custmast.custcode+custmast.offcode and FRDATE>=@sdt and status='UNFREEZE'", con)
                cmd1.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                cmd1.Parameters.AddWithValue("@sdt", sdt.Trim)
                da1 = New SqlClient.SqlDataAdapter(cmd1)
                If Not ds.Tables("frztrn1") Is Nothing Then
                    ds.Tables("frztrn1").Rows.Clear()
                End If
                da1.Fill(ds, "frztrn1")
                If ds.Tables("frztrn1").Rows.Count > 0 Then
                    For i As Integer = 0 To ds.Tables("frztrn1").Rows.Count - 1
                        afzbody = afzbody & "<tr>"
                        afzbody = afzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                        afzbody = afzbody & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("frztrn1").Rows(i)("repcode").ToString.Trim & "</font></td>"
                        afzbody = afzbody & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("frztrn1").Rows(i)("name").ToString.Trim & "</font></td>"
                        afzbody = afzbody & "</tr>"
                    Next
                End If
                Dim conxt As String
                Dim cnt As Integer
                Dim spcnt As Integer
                Dim lstval As Integer
                Dim ValStr As String

                ' Splits each fzuzrsmse value on semicolons and collects the parts into brnval.
                ' Trace for "a;b": spcnt 0, the next ';' is at 1, the part is "a" and spcnt
                ' becomes 2; no further ';', so the part is the rest, "b", spcnt becomes 3 and the
                ' loop ends. A part is skipped when brnval or tomail already contains it as a
                ' substring, and each kept part is appended with a leading comma, so brnval reads
                ' ",a,b".
                For i As Integer = 0 To ds.Tables("frztrn").Rows.Count - 1
                    conxt = ds.Tables("frztrn").Rows(i)("fzuzrsmse").ToString.Trim.ToLower
                    cnt = conxt.Length
                    spcnt = 0
                    ' An empty value skips the loop. A trailing ';' ends it without adding an
                    ' empty part, because spcnt then equals the length. An empty part between two
                    ' semicolons is skipped, since every string contains the empty string.
                    While spcnt < cnt
                        lstval = conxt.IndexOf(";", spcnt)
                        If lstval > -1 Then
                            val = lstval - spcnt
                        Else
                            val = cnt - spcnt
                        End If
                        ValStr = conxt.Substring(spcnt, val)
                        ' The check is a substring test, so a part contained inside an address
                        ' already collected is not added again.
                        If Not (brnval.Contains(ValStr) Or tomail.Contains(ValStr)) Then
                            brnval = brnval & "," & ValStr
                        End If
                        ' Continues just past the semicolon, or jumps to the end when the last
                        ' part has been read.
                        If lstval <> -1 Then
                            spcnt = lstval + 1
                        Else
                            spcnt = cnt
                        End If
                    End While
                Next

                ' Same split for the unfreeze list, adding to the same brnval, so an address is
                ' kept only once across both lists.
                For i As Integer = 0 To ds.Tables("frztrn1").Rows.Count - 1
                    conxt = ds.Tables("frztrn1").Rows(i)("fzuzrsmse").ToString.Trim.ToLower
                    cnt = conxt.Length
                    spcnt = 0
                    While spcnt < cnt
                        lstval = conxt.IndexOf(";", spcnt)
                        If lstval > -1 Then
                            val = lstval - spcnt
                        Else
                            val = cnt - spcnt
                        End If
                        ValStr = conxt.Substring(spcnt, val)
                        If Not (brnval.Contains(ValStr) Or tomail.Contains(ValStr)) Then
                            brnval = brnval & "," & ValStr
                        End If
                        ' The separator is searched again from the same spcnt; it gives the same
                        ' position as at the top of the loop.
                        lstval = conxt.IndexOf(";", spcnt)
                        If lstval = -1 Then
                            spcnt = cnt
                        Else
                            spcnt = lstval + 1
                        End If
                    End While
                Next

                ' Before noon the report is the Morning one; from 12:00 onward it is the Evening
                ' one.
                If DateTime.Now.Hour < 12 Then
                    ttval = "Morning"
                Else
                    ttval = "Evening"
                End If
                ' The two HTML tables are filled from fzbody and afzbody; a list with no rows
                ' leaves its table with only the header.
                body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & desgnm.Trim & ",<BR>" & curnm.Trim & ".<BR><BR>Sub: " & curnm.Trim & " - Customers Accounts Auto Freeze / Auto Unfreeze for the day - " & ttval.Trim & " Report.<BR><BR>The following customers’ dues (Rs. 1,000/- & Above) have crossed 180 days, hence they are <U>frozen</U> automatically. <BR> <BR><table border='1'><tr bgcolor='Maroon'><th><font color='white'>SLNO</font></th><th><font color='white'>Customer Code</font></th><th><font color='white'>Name</font></th></tr>" & fzbody & "</table><BR>The following customers’ dues have been brought down under 180 days, hence they are <U>unfrozen</U> automatically. <BR> <BR><table border='1'><tr bgcolor='Maroon'><th><font color='white'>SLNO</font></th><th><font color='white'>Customer Code</font></th><th><font color='white'>Name</font></th></tr>" & afzbody & "</table><BR><BR>CC: The Credit Controller<BR><BR><BR><B>This is system generated information.</B></body></html>"
                ' To.Add accepts a comma-separated list. An empty tomail throws, which the outer
                ' handler logs as "Send Mail O", and no mail goes out.
                MailMsg.To.Add(tomail)
                If ds.Tables("frztrn1").Rows.Count + ds.Tables("frztrn").Rows.Count > 0 Then
                    ' brnval already starts with a comma, so the result reads "...,heads,a,b".
                    CCMAIL = CCMAIL & "," & MSBUHdMail & brnval
                Else
                    CCMAIL = CCMAIL
                End If
                If Not CCareID.Trim = "" Then
                    CCMAIL = CCMAIL & "," & CCareID
                End If
                ' CC.Add also parses the comma list, so an empty entry inside it can make this
                ' call throw.
                MailMsg.CC.Add(CCMAIL)
                MailMsg.From = New MailAddress(FEMAIL.Trim())
                MailMsg.IsBodyHtml = True
                MailMsg.Body = body
                ' MSBUCdHead puts the division label into the subject, so each division's report
                ' can be told apart.
                MailMsg.Subject = curnm.Trim & " - Customers (" & MSBUCdHead & ") Accounts Auto Freeze / Auto Unfreeze for the day - " & ttval.Trim & " Report."
                ' The send timeout is set in milliseconds, so this allows 100 seconds.
                smtp.Timeout = 100000
                smtp.Host = OutGoingServer
                ' OutGoingPort is a string converted to an integer here; an empty or non-numeric
                ' value throws.
                smtp.Port = OutGoingPort
                smtp.EnableSsl = True
                ' The credentials built above with the sender address are used for the SMTP login.
                smtp.Credentials = mailAuthentication
                Try
                    If ds.Tables("frztrn1").Rows.Count + ds.Tables("frztrn").Rows.Count > 0 Then
                        ' The mail also needs a non-empty designation, which desgnm only has when
                        ' approver rows were found.
                        If Not (desgnm.Trim = "" Or desgnm.Trim = ",") Then
                            smtp.Send(MailMsg)
                        End If
                    End If
                Catch ex As Exception
                    ' A send failure is logged with a fixed name, without the exception text.
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'Send Mail -',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try

            Catch ex As Exception
                ' A failure while building the message, such as an empty To list, is logged as
                ' "Send Mail O".
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'Send Mail O',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
            MailMsg = Nothing
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendML',@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Automatically Status For Dwindling Accounts 10 Days Before
    ''' </summary>
    Public Sub AutoAlertFrz()
        ' Finds customers of the current division whose aged debits will reach their freeze age
        ' within the next 10 days and already exceed fzamt, and fills AlertDiv with their ageing
        ' split. It writes nothing to freeze.
        Try
            sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' A customer is eligible when it has a positive age_dr debit whose age ten days from
            ' now is at least fzdays, those debits total more than fzamt, and it is neither in
            ' FREEZE nor has both limits zero. Example: fzdays 180 and an invoice 172 days old
            ' give 182 at today plus 10, so it qualifies now. Each amount column is debits minus
            ' credits: overdue uses debits older than crperiod, Outstand uses everything, and each
            ' D column uses one age band.
            refcmd = New SqlClient.SqlCommand("select C.OFFCODE LOC,C.custcode,c.name,c.sbutyp,crperiod,fzuzrsmse,overdue=(case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>CRPERIOD)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode))  end),Outstand=(select isnull(sum(a.amount),0) from age_Dr a where (a.custcode=c.custcode and a.loc=c.offcode))-(select isnull(sum(a.amount),0) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode)),D1to120=case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and (datediff(day,ddate,getdate())<=120))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and (datediff(day,ddate,getdate())<=120)) end,D121to180=case when (not (custcode is null or ltrim(custcode)=''))then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>120) and (datediff(day,ddate,getdate())<=180)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>120) and (datediff(day,ddate,getdate())<=180)))  end,D181to198=case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>180) and (datediff(day,ddate,getdate())<=198)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>180) and (datediff(day,ddate,getdate())<=198)))  end,D199to200=case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>198) and (datediff(day,ddate,getdate())<=200)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>198) and (datediff(day,ddate,getdate())<=200)))  end,D201to210=case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>200) and (datediff(day,ddate,getdate())<=210)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>200) and (datediff(day,ddate,getdate())<=210)))  end, Dabv210=case when (not (custcode is null or ltrim(custcode)='')) then (select convert(decimal(18,2),isnull(sum(amount),0)) from age_dr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>210)))-(select convert(decimal(18,2),isnull(sum(amount),0)) from age_cr a where (a.custcode=c.custcode and a.loc=c.offcode) and ((datediff(day,ddate,getdate())>210)))  end from custmast c where custcode in (select CUSTCODE from age_dr where custcode in (select custcode from custmast where sbutyp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ")) and amount>0 and datediff(day,ddate,dateadd(day,10,getdate()))>=(select fzdays from custmast where (custcode=age_dr.custcode and offcode=age_dr.loc)) and not CUSTCODE in(select REPCODE from FREEZE) and not CUSTCODE " &
                                                "in (select custcode from custmast where fzdays=0 and fzamt=0) " &
                                         "group by custcode,loc having sum(amount)>(select fzamt from custmast where (custcode=age_dr.custcode and offcode=age_dr.loc)))", con)
            ' This query has no parameters; the division codes are part of its text.
            refda = New SqlClient.SqlDataAdapter(refcmd)
            If Not ds.Tables("AlertDiv") Is Nothing Then
                ds.Tables("AlertDiv").Rows.Clear()
            End If
            refda.Fill(ds, "AlertDiv")
            ' Success or an empty result is logged with the division codes in the status.
            If ds.Tables("AlertDiv").Rows.Count > 0 Then
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ADV FREEZE',@sdt,@edt,@status)", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                ' The status carries the division codes with the quotes removed: 'A1','B2' gives
                ' A1,B2-SUCCEDED.
                edcmd.Parameters.AddWithValue("@status", ds.Tables("division").Rows(mxi)("code").ToString.Trim.Replace("'", "") & "-SUCCEDED")
                edcmd.ExecuteNonQuery()
            Else
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ADV FREEZE',@sdt,@edt,@status)", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.Parameters.AddWithValue("@status", ds.Tables("division").Rows(mxi)("code").ToString.Trim.Replace("'", "") & "-NO ROWS")
                edcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            ' A failure leaves AlertDiv as it was, empty or filled, and the caller then decides
            ' from its row count whether to mail.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "ADV FREEZE -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the 10-day advance alert for each division. It rebuilds the division table, runs
    ''' AutoAlertFrz for each division, and mails only when AlertDiv has rows. MailServerFill is not
    ''' called here, so the SMTP host and port are the values left by an earlier call.
    ''' </summary>
    Public Sub Button2_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        Try
            If ds.Tables("division") Is Nothing Then
                call Data_Table()
            End If

            ' The table is emptied rather than rebuilt, so repeated runs do not stack division
            ' rows.
            If Not ds.Tables("division") Is Nothing Then
                ds.Tables("division").Clear()
            End If
            ' AlertDiv is emptied so that a stale list from an earlier run is not mailed when the
            ' first query fails before its own clear.
            If Not ds.Tables("alertdiv") Is Nothing Then
                ds.Tables("alertdiv").Clear()
            End If
            scon = New SqlClient.SqlConnection(constr)
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", scon)
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            If ds.Tables("offcode").Rows.Count > 0 Then
                ' Same customer-care lookup as in Button1_Click, without the branch check.
                If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                    CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
                Else
                    CCareID = ""
                End If
            Else
                CCareID = ""
            End If
            sbucmd = New SqlClient.SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlClient.SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then
                ds.Tables("divcat").Clear()
            End If
            sbuda.Fill(ds, "divcat")
            ' The division rows are built the same way as in Button1_Click: one row per category,
            ' with its quoted code list.
            For i As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                Dim sbutypval As String = ""
                sbucmd1 = New SqlClient.SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(i)("divcat").ToString.Trim)
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbucode") Is Nothing Then
                    ds.Tables("sbucode").Clear()
                End If
                sbuda1.Fill(ds, "sbucode")
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim.ToUpper
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString.Trim.ToUpper
                    End If
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        If j = 0 Then
                            sbutypval = "'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        Else
                            sbutypval = sbutypval & ",'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        End If
                    Next
                    dr("code") = sbutypval
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' For each division, set the heads and label, run the alert query, and mail only when
            ' it found customers.
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                sbucmd1 = New SqlClient.SqlCommand("select uidcode+'@lanvador.example' uidcode from MKTUSER where flowcode in ( select distinct EXTAPPCODE from APPRFLOW where mloc=@loc and REGRP in (select code from SBUCODE where divcat=@divcat))", scon)
                sbucmd1.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("division").Rows(mxi)("name").ToString.Trim.ToUpper())
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbuhdml") Is Nothing Then
                    ds.Tables("sbuhdml").Clear()
                End If
                sbuda1.Fill(ds, "sbuhdml")
                If ds.Tables("sbuhdml").Rows.Count > 0 Then
                    For l As Integer = 0 To ds.Tables("sbuhdml").Rows.Count - 1
                        If l = 0 Then
                            MSBUHdMail = ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        Else
                            MSBUHdMail = MSBUHdMail & "," & ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        End If
                    Next
                Else
                    MSBUHdMail = ""
                End If
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString.Trim.ToUpper
                ' AutoAlertFrz reads mxi and fills AlertDiv, which SendAlertMail then reads.
                Call AutoAlertFrz()
                If Not ds.Tables("AlertDiv") Is Nothing Then
                    If ds.Tables("AlertDiv").Rows.Count > 0 Then
                        call SendAlertMail()
                    End If
                End If
            Next
        Catch ex As Exception
            ' Failures in this driver are logged under the same ADV FREEZE prefix as the query's
            ' failures.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "ADV FREEZE -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' CustomerS For Dwindling Approach
    ''' </summary>
    Public Sub SendAlertMail()
        ' Mails the AlertDiv list for the current division. When the customers carry their own
        ' addresses in fzuzrsmse, those addresses become the To list and the local approvers and
        ' division heads go to CC; otherwise the approvers are the To list.
        Try
            Try
                Dim MailMsg As MailMessage = New MailMessage()
                Dim smtp As SmtpClient = New SmtpClient()
                FEMAIL = "co.it@lanvador.example"
                fPWD = "<SMTP_PASSWORD>"
                Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
                Try
                    If MailMsg Is Nothing Then
                        MailMsg = New MailMessage()
                    End If
                    Dim body As String = ""
                    Dim fzbody As String = ""
                    Dim afzbody As String = ""
                    Dim brnval As String = ""
                    Dim val As Integer = 0
                    Dim CurDate As Date = Today.Date
                    Dim sdate As String = CurDate.ToShortDateString

                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    ' Local approvers for the division, found the same way as in SendMail.
                    Dim cmd = New SqlClient.SqlCommand("select * from mktuser where flowcode in (select lclappcode from apprflow where mloc=@loc and regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString & "))", con)
                    cmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                    Dim da = New SqlClient.SqlDataAdapter(cmd)
                    If Not ds.Tables("mktusr") Is Nothing Then
                        ds.Tables("mktusr").Rows.Clear()
                    End If
                    da.Fill(ds, "mktusr")

                    If ds.Tables("mktusr").Rows.Count > 0 Then
                        ' temail and desgval are only reset when approver rows exist; otherwise
                        ' they keep the values from an earlier call.
                        desgval = "The "
                        temail = ""
                        For i As Integer = 0 To ds.Tables("mktusr").Rows.Count - 1
                            If i = 0 Then
                                temail = ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                                desgval = desgval & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                            Else
                                temail = temail & "," & ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                                desgval = desgval & "/" & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                            End If
                        Next
                    End If

                    ' The office row supplies the fixed CC addresses and the fzdesg designation.
                    descmd = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
                    descmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
                    desda = New SqlClient.SqlDataAdapter(descmd)
                    If Not ds.Tables("offcd") Is Nothing Then
                        ds.Tables("offcd").Rows.Clear()
                    End If
                    desda.Fill(ds, "offcd")
                    If ds.Tables("offcd").Rows.Count > 0 Then
                        desgval = ds.Tables("offcd").Rows(0)("fzdesg").ToString
                        CCMAIL = ds.Tables("offcd").Rows(0)("fzmail").ToString & "," & ds.Tables("offcd").Rows(0)("acctemail").ToString & "," & ds.Tables("offcd").Rows(0)("stocksid").ToString
                        CCMAIL = CCMAIL & "," & ds.Tables("offcd").Rows(0)("rmmail").ToString
                    End If
                    ' Builds one row per alerted customer with thirteen columns, in the same order
                    ' as the header in the body below.
                    If ds.Tables("AlertDiv").Rows.Count > 0 Then
                        Dim tmpsbunm As String = ""
                        ' For each alerted customer, the division name is looked up from its
                        ' sbutyp code. tmpsbunm is declared outside the loop, so when no code
                        ' matches it keeps the previous customer's name.
                        For k = 0 To ds.Tables("AlertDiv").Rows.Count - 1
                            Dim sbcmd = New SqlClient.SqlCommand("select * from sbucode where code=@code", con)
                            sbcmd.Parameters.AddWithValue("@code", ds.Tables("alertdiv").Rows(k)("sbutyp").ToString.Trim)
                            Dim sbda = New SqlClient.SqlDataAdapter(sbcmd)
                            If Not ds.Tables("getsbu") Is Nothing Then
                                ds.Tables("getsbu").Clear()
                            End If
                            sbda.Fill(ds, "getsbu")
                            For sbi As Integer = 0 To ds.Tables("getsbu").Rows.Count - 1
                                If ds.Tables("getsbu").Rows(sbi)("code").ToString.Trim = ds.Tables("alertdiv").Rows(k)("sbutyp").ToString.Trim Then
                                    tmpsbunm = ds.Tables("getsbu").Rows(sbi)("name").ToString.Trim.ToUpper
                                End If
                            Next
                            fzbody = fzbody & "<tr>"
                            fzbody = fzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (k + 1).ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("AlertDiv").Rows(k)("custcode").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("AlertDiv").Rows(k)("name").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("AlertDiv").Rows(k)("sbutyp").ToString.Trim & "-" & tmpsbunm & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("AlertDiv").Rows(k)("crperiod").ToString.Trim & "</font></td>"
                            ' Amounts are shown with thousands separators and two decimals, so
                            ' 1234567.5 prints as 1,234,567.50. A null amount cannot be parsed and
                            ' stops the mail.
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("outstand")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("overdue")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("d1to120")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("d121to180")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("d181to198")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("d199to200")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("d201to210")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & Format(Double.Parse(ds.Tables("AlertDiv").Rows(k)("dabv210")), "##,##0.00") & "</font></td>"
                            fzbody = fzbody & "</tr>"
                        Next
                    End If
                    For i As Integer = 0 To ds.Tables("AlertDiv").Rows.Count - 1
                        Dim conxt As String
                        Dim cnt As Integer
                        Dim spcnt As Integer
                        Dim lstval As Integer
                        Dim ValStr As String
                        conxt = ds.Tables("AlertDiv").Rows(i)("fzuzrsmse").ToString.Trim.ToLower
                        cnt = conxt.Length
                        spcnt = 0
                        ' Same semicolon split as in SendMail, except that the first kept part has
                        ' no leading comma, so brnval reads "a,b".
                        While spcnt < cnt
                            lstval = conxt.IndexOf(";", spcnt)
                            If lstval <= -1 Then
                                val = cnt - spcnt
                            Else
                                val = lstval - spcnt
                            End If
                            ValStr = conxt.Substring(spcnt, val)
                            ' A part already in brnval or in the approver list is not added again,
                            ' so an approver is never in both To and the customer list.
                            If Not (brnval.Contains(ValStr) Or temail.Contains(ValStr)) Then
                                If brnval.Trim.Length > 0 Then
                                    brnval = brnval & "," & ValStr
                                Else
                                    brnval = ValStr
                                End If
                            End If
                            lstval = conxt.IndexOf(";", spcnt)
                            If lstval = -1 Then
                                spcnt = cnt
                            Else
                                spcnt = lstval + 1
                            End If
                        End While
                    Next
                    If DateTime.Now.Hour < 12 Then
                        ttval = "Morning"
                    Else
                        ttval = "Evening"
                    End If
                    ' The body lists each customer's total, overdue amount and the seven age
                    ' bands, with the 199-200 day band highlighted.
                    body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & "Dear Team,<BR><BR>In the next 10 days, the below account(s) would go on credit hold & the ageing is as on today. Please collect the over dues as per the credit period.<BR> <BR><table border='1'><tr><th bgcolor='Maroon'><font color='white'>SLNO</font></th><th bgcolor='Maroon'><font color='white'>Customer Code</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Name</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Div.</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Pymt Terms</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Total Amount</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Overdue as on " & Format(Today.Date, "dd/MM/yyyy") & "</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>1-120 Days</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>121-180 Days</font></th><th bgcolor='Maroon'><font color='white'>181-198 Days</font></th><th bgcolor='Yellow'><font color='Maroon'>199-200 Days</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>201-210 Days</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Above 210 Days</font></th></tr>" & fzbody & "</table><BR><BR>CC: The Credit Controller<BR><BR><BR><B>This is system generated information.</B></body></html>"
                    ' When customer addresses were found they are the To list, and the approvers
                    ' move to CC. Otherwise the approvers receive the mail, and the CC adds the
                    ' division heads and brnval, which is empty in that branch.
                    If Not brnval.Trim = "" Then
                        MailMsg.To.Add(brnval)
                        CCMAIL = CCMAIL & "," & temail & "," & MSBUHdMail
                        MailMsg.CC.Add(CCMAIL)
                    Else
                        MailMsg.To.Add(temail)
                        CCMAIL = CCMAIL & "," & MSBUHdMail & "," & brnval
                        MailMsg.CC.Add(CCMAIL)
                    End If
                    MailMsg.From = New MailAddress(FEMAIL.Trim())
                    MailMsg.IsBodyHtml = True
                    MailMsg.Body = body
                    ' The subject names the division label set by the caller.
                    MailMsg.Subject = curnm.Trim & " - " & MSBUCdHead & " Div. Customers Would Go On Credit Hold in Next 10 Days"

                    ' Send settings are the same as in SendMail and depend on the host and port
                    ' already being loaded.
                    smtp.Timeout = 100000
                    smtp.Host = OutGoingServer
                    smtp.Port = OutGoingPort
                    smtp.EnableSsl = True
                    smtp.Credentials = mailAuthentication
                    Try
                        If ds.Tables("AlertDiv").Rows.Count > 0 Then
                            smtp.Send(MailMsg)
                        End If
                    Catch ex As Exception
                        ' A send failure is logged as SendAlert; the nested handlers below use
                        ' SendAlertM, SendAlertO and SendAlertLst, which show which level failed.
                        edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                        edcmd = Nothing
                        con = Nothing
                        con = New SqlClient.SqlConnection(constr)
                        con.Open()
                        edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendAlert',@sdt,@edt,'FAILED')", con)
                        edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                        edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                        edcmd.Parameters.AddWithValue("@edt", edt)
                        edcmd.ExecuteNonQuery()
                    End Try
                Catch ex As Exception
                    ' A failure while building the message, for example an empty address list,
                    ' lands here.
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendAlertM',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try
                MailMsg = Nothing
            Catch ex As Exception
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendAlertO',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'SendAlertLst',@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

    ''' <summary>
    ''' Executive Approach Limit Above 180 Days Or 10 Lacs
    ''' </summary>
    Public Sub ExecAppLmtAbv180_Click(ByVal sender As System.Object, ByVal e As EventArgs)

        Try
            ' Mail settings are loaded first, because this job sends without calling
            ' MailServerFill again.
            Call MailServerFill()
            If ds.Tables("division") Is Nothing Then
                call Data_Table()
            End If

            ' The table is emptied so that the division rows are rebuilt fresh for this run.
            If Not ds.Tables("division") Is Nothing Then
                ds.Tables("division").Clear()
            End If
            scon = New SqlClient.SqlConnection(constr)
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", scon)
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            If ds.Tables("offcode").Rows.Count > 0 Then

                If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                    CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
                Else
                    CCareID = ""
                End If
            Else
                CCareID = ""
            End If
            sbucmd = New SqlClient.SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlClient.SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then
                ds.Tables("divcat").Clear()
            End If
            sbuda.Fill(ds, "divcat")
            For i As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                Dim sbutypval As String = ""
                sbucmd1 = New SqlClient.SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(i)("divcat").ToString.Trim)
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbucode") Is Nothing Then
                    ds.Tables("sbucode").Clear()
                End If
                sbuda1.Fill(ds, "sbucode")
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim.ToUpper
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString.Trim.ToUpper
                    End If
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        If j = 0 Then
                            sbutypval = "'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        Else
                            sbutypval = sbutypval & ",'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        End If
                    Next
                    dr("code") = sbutypval
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' TOexecmail and CCexecmail collect approver addresses for each division, while the
            ' alert mail itself goes to fixed addresses.
            TOexecmail = ""
            CCexecmail = ""
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                ' Local approver codes of the flow for this location and the division's codes.
                Dim execcmd = New SqlClient.SqlCommand("select * from MKTUSER where FLOWCODE in (select distinct lclappcode flcd from APPRFLOW where  mloc=@loc and REGRP in (" & ds.Tables("division").Rows(mxi)("code").ToString & ") and mloc=@loc)", scon)
                execcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                Dim execda = New SqlClient.SqlDataAdapter(execcmd)
                If Not ds.Tables("ExecMailID") Is Nothing Then
                    ds.Tables("ExecMailID").Clear()
                End If
                execda.Fill(ds, "ExecMailID")
                ' Each division overwrites the lists from its first row, so after the loop they
                ' hold the last division's addresses.
                For Drow = 0 To ds.Tables("ExecMailID").Rows.Count - 1
                    If Drow = 0 Then
                        TOexecmail = ds.Tables("ExecMailID").Rows(Drow)("uidcode").ToString.Trim & "@lanvador.example"
                    Else
                        TOexecmail = TOexecmail & "," & ds.Tables("ExecMailID").Rows(Drow)("uidcode").ToString.Trim & "@lanvador.example"
                    End If
                Next

                ' CC candidates combine the external approver codes and the ab3yrapcode codes of
                ' the flow; union all can return the same user twice.
                Dim ccexeccmd = New SqlClient.SqlCommand("select * from MKTUSER where FLOWCODE in (select distinct extappcode flcd from APPRFLOW where mloc=@loc and REGRP in (" & ds.Tables("division").Rows(mxi)("code").ToString & ") union all select distinct ab3yrapcode flcd from APPRFLOW where mloc=@loc and REGRP in (" & ds.Tables("division").Rows(mxi)("code").ToString & "))", scon)
                ccexeccmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                Dim ccexecda = New SqlClient.SqlDataAdapter(ccexeccmd)
                If Not ds.Tables("CCExecMailID") Is Nothing Then
                    ds.Tables("CCExecMailID").Clear()
                End If
                ccexecda.Fill(ds, "CCExecMailID")
                For CCDrow = 0 To ds.Tables("CCExecMailID").Rows.Count - 1
                    If CCDrow = 0 Then
                        CCexecmail = ds.Tables("CCExecMailID").Rows(CCDrow)("uidcode").ToString.Trim & "@lanvador.example"
                    Else
                        CCexecmail = CCexecmail & "," & ds.Tables("CCExecMailID").Rows(CCDrow)("uidcode").ToString.Trim & "@lanvador.example"
                    End If
                Next

                ' The division label goes into the alert subject.
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString.Trim.ToUpper
                ' AutoAlertExecApprLmt reads mxi and fills ExecTrns, which the mail step below
                ' reads.
                Call AutoAlertExecApprLmt()

                If Not ds.Tables("ExecTrns") Is Nothing Then
                    If ds.Tables("ExecTrns").Rows.Count > 0 Then
                        call SendAlertExecLmtMail()
                    End If
                End If
            Next
        Catch ex As Exception
            ' Driver failures are logged under the same ExecAppLmtA prefix as the query's
            ' failures.
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "ExecAppLmtA -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    ''' <summary>
    ''' Mails the ExecTrns rows for the current division to a fixed credit-controller address with a
    ''' fixed CC, printing each value as the query returned it.
    ''' </summary>
    Public Sub SendAlertExecLmtMail()
        Try
            Try
                Dim MailMsg As MailMessage = New MailMessage()
                Dim smtp As SmtpClient = New SmtpClient()
                FEMAIL = "co.it@lanvador.example"
                fPWD = "<SMTP_PASSWORD>"
                Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
                Try
                    If MailMsg Is Nothing Then
                        MailMsg = New MailMessage()
                    End If
                    Dim body As String = ""
                    Dim fzbody As String = ""
                    Dim afzbody As String = ""
                    Dim brnval As String = ""
                    Dim CurDate As Date = Today.Date
                    Dim sdate As String = CurDate.ToShortDateString

                    ' A connection is opened here, but the mail is built only from ExecTrns.
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()

                    If ds.Tables("ExecTrns").Rows.Count > 0 Then

                        ' Builds one table row per executive code, in the same column order as the
                        ' header in the body.
                        For i As Integer = 0 To ds.Tables("ExecTrns").Rows.Count - 1
                            fzbody = fzbody & "<tr>"
                            fzbody = fzbody & "<td align ='center' width= '30'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("loc").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '70'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("custcode").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("name").ToString.Trim & "</font></td>"
                            ' Quantities and values are printed unformatted, as the query returned
                            ' them.
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("PenQtyabv180Dys").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '70'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("PenQtyGrssValabv180Dys").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("PenQtyNetValabv180Dys").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotAppQty").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '70'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotAppQtyGrssVal").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotAppQtyNetVal").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotPenQty").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '70'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotPenQtyGrssVal").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '50'> <font color='maroon'>" & ds.Tables("ExecTrns").Rows(i)("TotPenQtyNetVal").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "</tr>"
                        Next
                    End If

                    If DateTime.Now.Hour < 12 Then
                        ttval = "Morning"
                    Else
                        ttval = "Evening"
                    End If
                    ' The body's column headers follow the ExecTrns column order used above.
                    body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & "The Credit Controller,<BR>Central Office, Hyderabad<BR>The following Executives Approval Codes have crossed 180 days or Rs. 10 Lac<BR> <BR><table border='1'><tr><th bgcolor='Maroon'><font color='white'>SLNO</font></th><th bgcolor='Maroon'><font color='white'>Location Code</font></th><th bgcolor='Maroon'><font color='white'>Executive Code</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Name</font></th><th bgcolor='Maroon'><font color='white'>Pending Qty Abv 180 Days</font></th><th bgcolor='Maroon'><font color='white'>Pending Gross Value Abv 180 Days</font></th><th bgcolor='Maroon'><font color='white'>Pending Net Value Abv 180 Days</font></th><th bgcolor='Maroon'><font color='white'>Approval Authorized Qty</font></th><th bgcolor='Maroon'><font color='white'>Approval Authorized Gross Value</font></th><th bgcolor='Maroon'><font color='white'>Approval Authorized Net Value</font></th><th bgcolor='Maroon'><font color='white'>Total Pending Qty</font></th><th bgcolor='Maroon'><font color='white'>Total Pending Gross Value</font></th><th bgcolor='Maroon'><font color='white'>Total Pending Net Value</font></th></tr>" & fzbody & "</table><BR><BR>CC: The President (Finance)<BR><BR><BR><B>This is system generated information.</B></body></html>"
                    ' The To and CC addresses here are fixed and do not depend on the division.
                    MailMsg.To.Add("credit.controller@lanvador.example")
                    MailMsg.CC.Add("president.finance@lanvador.example")
                    MailMsg.From = New MailAddress(FEMAIL.Trim())
                    MailMsg.IsBodyHtml = True
                    MailMsg.Body = body
                    ' The division label appears in the subject, since the recipients are the same
                    ' for every division.
                    MailMsg.Subject = curnm.Trim & " -  Auto Alert on Executives (" & MSBUCdHead & ") Approval Codes Freezing"
                    smtp.Timeout = 100000
                    smtp.Host = OutGoingServer
                    smtp.Port = OutGoingPort
                    smtp.EnableSsl = True
                    smtp.Credentials = mailAuthentication
                    Try
                        ' This repeats the row check so that an empty list is never sent.
                        If ds.Tables("ExecTrns").Rows.Count > 0 Then
                            smtp.Send(MailMsg)
                        End If
                    Catch ex As Exception
                        edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                        edcmd = Nothing
                        con = Nothing
                        con = New SqlClient.SqlConnection(constr)
                        con.Open()
                        edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ExecAppLmtA-M',@sdt,@edt,'FAILED')", con)
                        edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                        edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                        edcmd.Parameters.AddWithValue("@edt", edt)
                        edcmd.ExecuteNonQuery()
                    End Try
                Catch ex As Exception
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ExecAppLmtA-M',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try
                MailMsg = Nothing
            Catch ex As Exception
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ExecAppLmtA-M',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'ExecAppLmtA-M',@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    ''' <summary>
    ''' Fills ExecTrns with one row per executive code: repcode on typdoc '1' promote rows for
    ''' titles of the current division, not frozen, with '4' as the fifth character of the code. A
    ''' row is kept when its pending net value is above 1,000,000 or its most recent pending
    ''' approval is more than 180 days old.
    ''' </summary>
    Public Sub AutoAlertExecApprLmt()
        Try
            ' sdt is refreshed so that the NO ROWS log row carries this query's start time.
            sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' Net value per line is qtybal*price*(1-discount/100), so 10 units at 500 with 20
            ' discount give 4,000. The abv180 columns come from a grouped subquery that only
            ' returns a value when even the newest pending approval is over 180 days old (the
            ' minimum of the ages), and 0 otherwise. TotApp columns sum stkappg rows with appstat
            ' 'A', the net one using the title's discount from TITLEDET. TotPen columns sum all
            ' pending promote rows.
            refcmd = New SqlClient.SqlCommand("select c.offcode loc,p.repcode custcode,c.name," &
                                         "PenQtyabv180Dys=case when (p.repcode IS not null) then isnull((select sum(qtybal) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0 GROUP by p1.REPCODE having min(datediff(day,apprdt,getdate()))>180),0) end," &
                                         " PenQtyGrssValabv180Dys=case when (p.repcode IS not null)then isnull((select convert(numeric(15,2),sum(qtybal*price)) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0  " &
                                         "GROUP by p1.REPCODE having min(datediff(day,apprdt,getdate()))>180),0) end,PenQtyNetValabv180Dys=case when (p.repcode IS not null) then isnull((select convert(numeric(15,2),sum(qtybal*price*(1-discount/100))) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0  " &
                                         "GROUP by p1.REPCODE having min(datediff(day,apprdt,getdate()))>180),0) end,TotAppQty=case when (p.repcode IS not null) then isnull((select sum(appqty) from stkappg p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.appstat='A' GROUP by p1.REPCODE),0) end, " &
                                         "TotAppQtyGrssVal=case when (p.repcode IS not null) then isnull((select convert(numeric(15,2),sum(appqty*listprice)) from stkappg p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.appstat='A' GROUP by p1.REPCODE),0) end, " &
                                         "TotAppQtyNetVal=case when (p.repcode IS not null) then isnull((select convert(numeric(15,2),sum(p1.appqty*p1.listprice*(1-t.discount/100))) from stkappg p1,TITLEDET t where p1.isbn=t.isbn and p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.appstat='A' GROUP by p1.REPCODE),0) end, " &
                                         "TotPenQty=case when (p.repcode IS not null) then isnull((select sum(qtybal) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0  GROUP by p1.REPCODE),0) end, " &
                                         "TotPenQtyGrssVal=case when (p.repcode IS not null) then isnull((select convert(numeric(15,2),sum(qtybal*price)) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0  GROUP by p1.REPCODE),0) end," &
                                         "TotPenQtyNetVal=case when (p.repcode IS not null) then isnull((select convert(numeric(15,2),sum(qtybal*price*(1-discount/100))) from promote p1 where p1.REPCODE=p.repcode and p.typdoc=p1.TYPDOC and p1.qtybal>0  GROUP by p1.REPCODE),0) end from brnmasters.dbo.CUSTMAST c,brnmasters.dbo.promote p where " &
                                         "c.custcode=p.repcode and  p.typdoc='1' and not p.repcode in (select repcode from brnmasters.dbo.freeze) and SUBSTRING(c.custcode,5,1)='4'  and p.isbn in (select isbn from titledet mt where regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ")) " &
                                         "group by c.offcode,p.repcode,c.name,p.typdoc having(Convert(numeric(15, 2), sum(qtybal * price * (1 - discount / 100))) > 1000000) or min(datediff(day,apprdt,getdate()))>180 order by p.REPCODE", con)
            ' The query has no parameters; only the division codes are spliced in.
            refda = New SqlClient.SqlDataAdapter(refcmd)
            ' ExecTrns is cleared so the caller's row check reflects this division only.
            If Not ds.Tables("ExecTrns") Is Nothing Then
                ds.Tables("ExecTrns").Rows.Clear()
            End If
            refda.Fill(ds, "ExecTrns")
            ' Only the empty case is logged here; success is not logged.
            If Not ds.Tables("ExecTrns").Rows.Count > 0 Then
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values(@loc,'ExecAppLmtA',@sdt,@edt,'NO ROWS')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "ExecAppLmtA -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub CustNoTrnsFrzAbv18Mths_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Blanks the year database names so that MailServerFill recomputes them, freezes customers
        ' with no transactions, and mails the list when any were frozen. If MailServerFill fails,
        ' the names stay empty and the freeze query fails and is logged.
        Try
            CurrYrDBNM = ""
            LstYrDBNM = ""
            PrvYrDBNM = ""
            Call MailServerFill()
            ' AutoCustNoTrnsFrz also refreshes CCareID, which the mail step uses.
            Call AutoCustNoTrnsFrz()
            ' The mail is only attempted when the query left rows in CustNoTrns.
            If Not ds.Tables("CustNoTrns") Is Nothing Then
                If ds.Tables("CustNoTrns").Rows.Count > 0 Then
                    Call SendCustNoTrnsFrzMail()
                End If
            End If
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' Failures in this job are logged with status Error, and in AutoCustNoTrnsFrz with
            ' ERROR, rather than FAILED.
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'Error')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "CustNoTrnsFrz -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub SendCustNoTrnsFrzMail()
        ' Mails the CustNoTrns list to fixed recipients, adding the customer-care id to CC when
        ' one was loaded.
        Try
            Try
                Dim MailMsg As MailMessage = New MailMessage()
                Dim smtp As SmtpClient = New SmtpClient()
                FEMAIL = "co.it@lanvador.example"
                fPWD = "<SMTP_PASSWORD>"
                Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
                Try
                    If MailMsg Is Nothing Then
                        MailMsg = New MailMessage()
                    End If
                    Dim body As String = ""
                    Dim fzbody As String = ""
                    Dim afzbody As String = ""
                    Dim brnval As String = ""
                    Dim CurDate As Date = Today.Date
                    Dim sdate As String = CurDate.ToShortDateString

                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()

                    ' Builds one row per frozen customer, with a serial number, code and name.
                    If ds.Tables("CustNoTrns").Rows.Count > 0 Then

                        For i As Integer = 0 To ds.Tables("CustNoTrns").Rows.Count - 1
                            fzbody = fzbody & "<tr>"
                            fzbody = fzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '300'> <font color='maroon'>" & ds.Tables("CustNoTrns").Rows(i)("custcode").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "<td align ='center' width= '250'> <font color='maroon'>" & ds.Tables("CustNoTrns").Rows(i)("name").ToString.Trim & "</font></td>"
                            fzbody = fzbody & "</tr>"
                        Next
                    End If

                    If DateTime.Now.Hour < 12 Then
                        ttval = "Morning"
                    Else
                        ttval = "Evening"
                    End If
                    ' The body states the reason that the freeze remarks also carry: no
                    ' transactions in the last one and a half years.
                    body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & "The Credit Controller,<BR>Central Office, Hyderabad<BR>Customer accounts auto-freeze for the week as there are no transactions in the last one and half years.<BR> <BR><table border='1'><tr><th bgcolor='Maroon'><font color='white'>SLNO</font></th><th bgcolor='Maroon'><font color='white'>Customer Code</font></th><th bgcolor='Maroon'><font color='white' bgcolor='Maroon'>Name</font></th></tr>" & fzbody & "</table><BR><BR>CC: The President (Finance)<BR><BR><BR><B>This is system generated information.</B></body></html>"
                    MailMsg.To.Add("credit.controller@lanvador.example")
                    MailMsg.CC.Add("president.finance@lanvador.example")
                    ' CCareID is filled by AutoCustNoTrnsFrz, which runs just before this.
                    If Not CCareID.Trim = "" Then
                        MailMsg.CC.Add(CCareID)
                    End If
                    MailMsg.From = New MailAddress(FEMAIL.Trim())
                    MailMsg.IsBodyHtml = True
                    MailMsg.Body = body
                    MailMsg.Subject = curnm.Trim & " - Customer Accounts Auto Freeze For No Transactions For Above 18 Months"
                    smtp.Timeout = 100000
                    smtp.Host = OutGoingServer
                    smtp.Port = OutGoingPort
                    smtp.EnableSsl = True
                    smtp.Credentials = mailAuthentication
                    Try
                        ' The row check guards the send, just as in the other mail methods.
                        If ds.Tables("CustNoTrns").Rows.Count > 0 Then
                            smtp.Send(MailMsg)
                        End If
                    Catch ex As Exception
                        edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                        edcmd = Nothing
                        con = Nothing
                        con = New SqlClient.SqlConnection(constr)
                        con.Open()
                        edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CustNoTrnsFrz-M',@sdt,@edt,'FAILED')", con)
                        edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                        edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                        edcmd.Parameters.AddWithValue("@edt", edt)
                        edcmd.ExecuteNonQuery()
                    End Try
                Catch ex As Exception
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CustNoTrnsFrz-M',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try
                MailMsg = Nothing
            Catch ex As Exception
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CustNoTrnsFrz-M',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'CustNoTrnsFrz-M',@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub AutoCustNoTrnsFrz()
        ' Freezes customers of this location that have had no artrans entry in the last 543 days,
        ' the period its remark calls one and a half years, checking the current and both earlier
        ' yearly databases.
        Try
            sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' The office row is read here to refresh CCareID for the mail that follows.
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            If ds.Tables("offcode").Rows.Count > 0 Then

                If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                    CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
                Else
                    CCareID = ""
                End If
            Else
                CCareID = ""
            End If
            ' A customer is chosen when it has typcust '1', is not already frozen, does not have
            ' '4' as the fifth code character, was created before MCrDt or has no creation date,
            ' and has no artrans row between 543 days ago and now in any of the three databases.
            ' frdate is built without zero padding, so the seventh day of the third month reads
            ' yyyy/3/7.
            refcmd = New SqlClient.SqlCommand("select offcode loc,custcode,name,'Auto Freeze as no transactions in the last one and half years.' remarks, " &
                                               "convert(varchar(4),datepart(yyyy,getdate()))+'/'+convert(varchar(4),datepart(MM,getdate()))+'/'+convert(varchar(4),datepart(DD,getdate())) frdate, 'AC:0477/10-7-2015' letternum,GETDATE() origdate from " & CurrYrDBNM & ".dbo.CUSTMAST where offcode=@loc and not custcode in ( " &
                                               "select distinct custcode from " & CurrYrDBNM & ".dbo.artrans where loc=@loc and date between DATEADD(day,-543,getdate()) and GETDATE() " &
                                               " union all select distinct custcode from " & LstYrDBNM & ".dbo.artrans where loc=@loc and date between DATEADD(day,-543,getdate()) and GETDATE() " &
                                               "union all select distinct custcode from " & PrvYrDBNM & ".dbo.artrans where loc=@loc and date between DATEADD(day,-543,getdate()) and GETDATE())  and typcust='1' " &
                                               "and not offcode+custcode in (select loc+repcode from " & CurrYrDBNM & ".dbo.freeze) and NOT SUBSTRING(custcode,5,1)='4'  and (datecr is null or datecr<@crdt) Order by Custcode", con)
            ' @loc scopes both the customers and the artrans lookups; the database names are
            ' spliced into the text.
            refcmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            ' MCrDt comes from MailServerFill and is passed in month-first form.
            refcmd.Parameters.AddWithValue("@crdt", Format(MCrDt, "MM/dd/yyyy"))
            refda = New SqlClient.SqlDataAdapter(refcmd)
            ' CustNoTrns is cleared so that only this run's freezes are mailed.
            If Not ds.Tables("CustNoTrns") Is Nothing Then
                ds.Tables("CustNoTrns").Rows.Clear()
            End If
            refda.Fill(ds, "CustNoTrns")
            If ds.Tables("CustNoTrns").Rows.Count > 0 Then
                For i = 0 To ds.Tables("CustNoTrns").Rows.Count - 1
                    inscmd = Nothing
                    ' The no-transaction freeze uses its own letter tag from the query, so
                    ' AutoDeFrz, which only removes rows with the ageing tag, never unfreezes
                    ' these.
                    inscmd = New SqlClient.SqlCommand("insert into freeze (loc,repcode,name,remarks,frdate,letternum,origdate) values (@loc,@repcode,@name,@remarks,@frdate,@letternum,GETDATE())", con)
                    inscmd.Parameters.AddWithValue("@loc", ds.Tables("CustNoTrns").Rows(i)("loc").ToString)
                    inscmd.Parameters.AddWithValue("@repcode", ds.Tables("CustNoTrns").Rows(i)("custcode").ToString)
                    inscmd.Parameters.AddWithValue("@name", ds.Tables("CustNoTrns").Rows(i)("name").ToString.Trim.Replace("'", ""))
                    inscmd.Parameters.AddWithValue("@remarks", ds.Tables("CustNoTrns").Rows(i)("remarks").ToString)
                    ' The freeze date is the padded-free text built by the query, not GETDATE();
                    ' only origdate takes the server time.
                    inscmd.Parameters.AddWithValue("@frdate", ds.Tables("CustNoTrns").Rows(i)("frdate").ToString)
                    inscmd.Parameters.AddWithValue("@letternum", ds.Tables("CustNoTrns").Rows(i)("letternum").ToString)
                    inscmd.ExecuteNonQuery()

                    instrncmd = Nothing
                    ' History rows use the same AUTOFREEZE opcode and FREEZE status as ageing
                    ' freezes.
                    instrncmd = New SqlClient.SqlCommand("insert into freezetrans(opcode,loc,repcode,remarks,frdate,editremarks,status,editdt)values('AUTOFREEZE',@loc,@repcode,@remarks,@frdate,'','FREEZE',NULL)", con)
                    instrncmd.Parameters.AddWithValue("@loc", ds.Tables("CustNoTrns").Rows(i)("loc").ToString)
                    instrncmd.Parameters.AddWithValue("@repcode", ds.Tables("CustNoTrns").Rows(i)("custcode").ToString)
                    instrncmd.Parameters.AddWithValue("@remarks", ds.Tables("CustNoTrns").Rows(i)("remarks").ToString)
                    instrncmd.Parameters.AddWithValue("@frdate", ds.Tables("CustNoTrns").Rows(i)("frdate").ToString)
                    instrncmd.ExecuteNonQuery()

                Next
                ' One SUCCEDED row is written per run, under the CustNoTrnsFRZE name.
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values(@loc,'CustNoTrnsFRZE',@sdt,@edt,'SUCCEDED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            Else
                ' The NO ROWS row is logged under CustNoTrnsFrz, a different name from the success
                ' row.
                edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                edcmd = Nothing
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values(@loc,'CustNoTrnsFrz',@sdt,@edt,'NO ROWS')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", sdt)
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'ERROR')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "CustNoTrnsFrz -" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub StkrtnAlertApp3days(ByVal MQryExt As String, ByVal Code As String)
        ' Reminds the stock section, per division, about authorized stock-return requisitions
        ' whose return quantity is still open. MQryExt is spliced into the WHERE clause after the
        ' isbn join, so it must be empty or start with "and". Code "1" selects the 3-day wording
        ' and the narrower CC list in the mail.
        Try
            ' The division table is dropped and rebuilt so that no rows from another job remain.
            ' After removal, the check below always finds it missing.
            If Not ds.Tables("division") Is Nothing Then
                ds.Tables.Remove("division")
            End If
            If ds.Tables("division") Is Nothing Then
                Call Data_Table()
            Else
                ds.Tables("division").Clear()
            End If

            ' Same office and division setup as the other jobs, on a new connection.
            scon = New SqlClient.SqlConnection(constr)
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", scon)
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            If ds.Tables("offcode").Rows.Count > 0 Then
                If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                    CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
                Else
                    CCareID = ""
                End If
            Else
                CCareID = ""
            End If
            sbucmd = New SqlClient.SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlClient.SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then
                ds.Tables("divcat").Clear()
            End If
            sbuda.Fill(ds, "divcat")
            ' Division rows are built the same way as in Button1_Click.
            For i As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                Dim sbutypval As String = ""
                sbucmd1 = New SqlClient.SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(i)("divcat").ToString.Trim)
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbucode") Is Nothing Then
                    ds.Tables("sbucode").Clear()
                End If
                sbuda1.Fill(ds, "sbucode")
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim.ToUpper
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString.Trim.ToUpper
                    End If
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        If j = 0 Then
                            sbutypval = "'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        Else
                            sbutypval = sbutypval & ",'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        End If
                    Next
                    dr("code") = sbutypval
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' Loaded once here, before the division loop, so every send in this job uses the same
            ' host and port.
            Call MailServerFill()
            ' For each division, collect the heads, run the requisition query and mail when it
            ' finds rows.
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                sbucmd1 = New SqlClient.SqlCommand("select uidcode+'@lanvador.example' uidcode from MKTUSER where flowcode in ( select distinct EXTAPPCODE from APPRFLOW where mloc=@loc and REGRP in (select code from SBUCODE where divcat=@divcat))", scon)
                sbucmd1.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("division").Rows(mxi)("name").ToString.Trim.ToUpper())
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbuhdml") Is Nothing Then
                    ds.Tables("sbuhdml").Clear()
                End If
                sbuda1.Fill(ds, "sbuhdml")
                If ds.Tables("sbuhdml").Rows.Count > 0 Then
                    For l As Integer = 0 To ds.Tables("sbuhdml").Rows.Count - 1
                        If l = 0 Then
                            MSBUHdMail = ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        Else
                            MSBUHdMail = MSBUHdMail & "," & ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        End If
                    Next
                Else
                    MSBUHdMail = ""
                End If
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString.Trim.ToUpper
                ' Each division's query gets its own start time and connection.
                sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                ' Lines come from the location's own invdet table, named invdet plus the location
                ' code. A requisition counts when it has a LCLAPPCODE entry in stkrtnrem, whose
                ' date is its authorization date, and its requested return quantity still sums
                ' above zero. Only invoice types 1, 2, 3, 5, 6 and 7 and titles of the division
                ' are read. Net value applies disper: 4 copies at 250 with 10 give 900.
                refcmd = New SqlClient.SqlCommand("select distinct i.custcode,c.name,i.invtyp,i.retreq,i.retreqdt,s.date," &
                                                "max(DATEDIFF(day,s.date,getdate())) no_days,SUM(reqretqty) rtnqty," &
                                                "convert(numeric(15,2),sum(reqretqty*i.listprice)) GrossValue," &
                                                " convert(numeric(15,2),sum(reqretqty*i.listprice*(1-i.disper/100))) NetValue from invdet" & MCurloc & " i,custmast c,titledet t,stkrtnrem s where" &
                                                " not (retreq is null or LTRIM(retreq)='') and c.custcode=i.custcode and t.isbn=i.isbn " & MQryExt & " and s.reqno=i.retreq and s.designation='LCLAPPCODE' and invtyp in ('1','2','3','5','6','7') and " &
                                                "t.regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ") group by i.custcode,c.name,t.regrp,i.invtyp,i.retreq,i.retreqdt,s.date having SUM(reqretqty)>0", con)
                ' No parameters here: the location, the division codes and MQryExt are all part of
                ' the text.
                refda = New SqlClient.SqlDataAdapter(refcmd)
                If Not ds.Tables("appaged") Is Nothing Then
                    ds.Tables("appaged").Rows.Clear()
                End If
                refda.Fill(ds, "appaged")
                ' Success is logged before the mail is sent, so a send failure appears as a
                ' separate row.
                If ds.Tables("appaged").Rows.Count > 0 Then
                    edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                    edcmd = Nothing
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNAPP3Days',@sdt,@edt,'SUCCEDED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", sdt)
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                    ' The mail method reads appaged and the shared mxi, so it is called inside
                    ' this loop while both still match the current division.
                    Call StkRtnApp3DaysSendMail(Code)
                Else
                    edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                    edcmd = Nothing
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNAPP3Days',@sdt,@edt,'NO ROWS')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", sdt)
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "StkRTNAPP3Days" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub StkRtnApp3DaysSendMail(ByVal Code As String)
        ' Mails the appaged list to the office's stock address. CC holds the division's local
        ' approvers, plus the regional mail and the division heads for the 10-day variant, and a
        ' fixed BCC copy goes to the sender address.
        Try
            Dim MailMsg As MailMessage = New MailMessage()
            Dim smtp As SmtpClient = New SmtpClient()
            FEMAIL = "co.it@lanvador.example"
            fPWD = "<SMTP_PASSWORD>"
            Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
            Try
                If MailMsg Is Nothing Then
                    MailMsg = New MailMessage()
                End If
                Dim body As String = ""
                Dim fzbody As String = ""
                Dim afzbody As String = ""
                Dim brnval As String = ""
                ' CCMAIL and temail are reset first, so nothing from another job leaks into this
                ' mail.
                CCMAIL = ""
                temail = ""
                Dim CurDate As Date = Today.Date
                Dim sdate As String = CurDate.ToShortDateString

                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                ' Local approvers of the division; here they go to CC, not To.
                Dim cmd = New SqlClient.SqlCommand("select * from mktuser where flowcode in (select lclappcode from apprflow where mloc=@loc and regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString & "))", con)
                cmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                Dim da = New SqlClient.SqlDataAdapter(cmd)
                If Not ds.Tables("mktusr") Is Nothing Then
                    ds.Tables("mktusr").Rows.Clear()
                End If
                da.Fill(ds, "mktusr")
                temail = ""
                If ds.Tables("mktusr").Rows.Count > 0 Then
                    ' The greeting is fixed here, and the approvers only feed CC.
                    desgval = "The Stock Incharge"
                    For i As Integer = 0 To ds.Tables("mktusr").Rows.Count - 1
                        If i = 0 Then
                            CCMAIL = ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                        Else
                            CCMAIL = CCMAIL & "," & ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                        End If
                    Next
                End If
                Dim inc As String
                ' Any Code other than "1" gets the 10-day wording.
                If Code = "1" Then
                    inc = "3 Days"
                Else
                    inc = "10 Days"
                End If
                descmd = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
                descmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
                desda = New SqlClient.SqlDataAdapter(descmd)
                If Not ds.Tables("offcd") Is Nothing Then
                    ds.Tables("offcd").Rows.Clear()
                End If
                desda.Fill(ds, "offcd")
                If ds.Tables("offcd").Rows.Count > 0 Then
                    ' The office's stock address is the only To recipient; with no office row
                    ' temail stays empty and To.Add throws.
                    temail = ds.Tables("offcd").Rows(0)("stocksid").ToString
                    If Code = "1" Then
                        CCMAIL = CCMAIL
                    Else
                        ' The 10-day reminder widens CC to the regional mail and the division
                        ' heads.
                        CCMAIL = CCMAIL & "," & ds.Tables("offcd").Rows(0)("rmmail").ToString & "," & MSBUHdMail
                    End If
                End If

                ' Builds one row per requisition, in the same column order as the header in the
                ' body.
                For i As Integer = 0 To ds.Tables("appaged").Rows.Count - 1
                    fzbody = fzbody & "<tr>"
                    fzbody = fzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '180'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("custcode").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '350'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("name").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("retreq").ToString.Trim & "</font></td>"
                    ' Dates are reformatted day-first; a value that fails DateTime.Parse stops the
                    ' mail and is logged as FAILED.
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & Format(DateTime.Parse(ds.Tables("appaged").Rows(i)("retreqdt").ToString.Trim), "dd/MM/yyyy") & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & Format(DateTime.Parse(ds.Tables("appaged").Rows(i)("date").ToString.Trim), "dd/MM/yyyy") & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '100'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("invtyp").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("rtnqty").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '150'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("grossvalue").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '150'> <font color='maroon'>" & ds.Tables("appaged").Rows(i)("netvalue").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "</tr>"
                Next
                If DateTime.Now.Hour < 12 Then
                    ttval = "Morning"
                Else
                    ttval = "Evening"
                End If
                ' The body repeats the 3- or 10-day wording, in lower case within the sentence.
                body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & desgval.Trim & ",<BR>" & curnm.Trim & ".<BR><BR>Sub: " & curnm.Trim & " - Stock Return Document (" & MSBUCdHead & ") Not Raised Even After " & inc & " of Authorization<BR><BR>The following requistions are still pending for raising the stock return document at your end even after " & inc.ToLower & " of authorization date. Please look into this immediately.<Br> <BR><table border='1'><tr bgcolor='Maroon'><th><font color='white'>SLNO</font></th><th><font color='white'>Customer Code</font></th><th><font color='white'>Name</font></th><th><font color='white'>Requistion No.</font></th><th><font color='white'>Requistion Date.</font></th><th><font color='white'>Approved Date.</font></th><th><font color='white'>Invoice Type</font></th><th><font color='white'>Req Return Qty</font></th><th><font color='white'>Req Gross Value</font></th><th><font color='white'>Req Net Value</font></th></tr>" & fzbody & "</table><BR><BR><BR><B>This is system generated information.</B></body></html>"
                MailMsg.To.Add(temail)
                MailMsg.CC.Add(CCMAIL)
                ' A fixed BCC copy goes to the sender address.
                MailMsg.Bcc.Add("co.it@lanvador.example")
                MailMsg.From = New MailAddress(FEMAIL.Trim())
                MailMsg.IsBodyHtml = True
                MailMsg.Body = body
                MailMsg.Subject = curnm.Trim & " - Stock Return Document (" & MSBUCdHead & ") Not Raised Even After " & inc & " of Authorization"
                smtp.Timeout = 100000
                smtp.Host = OutGoingServer
                smtp.Port = OutGoingPort
                smtp.EnableSsl = True
                smtp.Credentials = mailAuthentication
                Try
                    ' The row check guards the send, although the caller only calls this method
                    ' when appaged has rows.
                    If ds.Tables("appaged").Rows.Count > 0 Then
                        smtp.Send(MailMsg)
                    End If
                Catch ex As Exception
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNApp3DaysML',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try
            Catch ex As Exception
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNApp3DaysML',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
            MailMsg = Nothing
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' Failures at the outermost level are logged with status BodyFAILED.
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNApp3DaysML',@sdt,@edt,'BodyFAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub StkrtnAlertRBH3Days(ByVal MQryExt As String, ByVal Code As String)
        ' Reminds approvers about stock-return requisitions that are still not authorized, meaning
        ' requisitions with open return quantity and no LCLAPPCODE entry in stkrtnrem. It follows
        ' the same division loop and the same MQryExt and Code rules as StkrtnAlertApp3days, but
        ' fills the table "aged" and mails through StkRtnRBH3DaysSendMail.
        Try
            If Not ds.Tables("division") Is Nothing Then
                ds.Tables.Remove("division")
            End If
            If ds.Tables("division") Is Nothing Then
                Call Data_Table()
            Else
                ds.Tables("division").Clear()
            End If

            scon = New SqlClient.SqlConnection(constr)
            getuid = New SqlClient.SqlCommand("select * from offcode where code=@loc", scon)
            getuid.Parameters.AddWithValue("@loc", If(MCurloc, ""))
            uidda = New SqlClient.SqlDataAdapter(getuid)

            If Not ds.Tables("offcode") Is Nothing Then
                ds.Tables("offcode").Clear()
            End If
            uidda.Fill(ds, "offcode")
            If ds.Tables("offcode").Rows.Count > 0 Then
                If Not (IsDBNull(ds.Tables("offcode").Rows(0)("custcareid")) Or ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim = "") Then
                    CCareID = ds.Tables("offcode").Rows(0)("custcareid").ToString.Trim
                Else
                    CCareID = ""
                End If
            Else
                CCareID = ""
            End If
            sbucmd = New SqlClient.SqlCommand("select distinct DivCat from sbucode where not (divcat is null or ltrim(divcat)='')", scon)
            sbuda = New SqlClient.SqlDataAdapter(sbucmd)
            If Not ds.Tables("divcat") Is Nothing Then
                ds.Tables("divcat").Clear()
            End If
            sbuda.Fill(ds, "divcat")
            For i As Integer = 0 To ds.Tables("divcat").Rows.Count - 1
                Dim sbutypval As String = ""
                sbucmd1 = New SqlClient.SqlCommand("select * from sbucode where divcat=@divcat order by code", scon)
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("divcat").Rows(i)("divcat").ToString.Trim)
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbucode") Is Nothing Then
                    ds.Tables("sbucode").Clear()
                End If
                sbuda1.Fill(ds, "sbucode")
                If ds.Tables("sbucode").Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables("division").NewRow()
                    dr("name") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim
                    If ds.Tables("sbucode").Rows.Count > 1 Then
                        dr("Fullname") = ds.Tables("divcat").Rows(i)("divcat").ToString.Trim.ToUpper
                    Else
                        dr("Fullname") = ds.Tables("sbucode").Rows(0)("Name").ToString.Trim.ToUpper
                    End If
                    For j As Integer = 0 To ds.Tables("sbucode").Rows.Count - 1
                        If j = 0 Then
                            sbutypval = "'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        Else
                            sbutypval = sbutypval & ",'" & ds.Tables("sbucode").Rows(j)("code").ToString.Trim & "'"
                        End If
                    Next
                    dr("code") = sbutypval
                    ds.Tables("division").Rows.Add(dr)
                End If
            Next
            ' Mail settings are loaded once before the loop, as in the approved-return job.
            Call MailServerFill()
            For mxi = 0 To ds.Tables("division").Rows.Count - 1
                sbucmd1 = New SqlClient.SqlCommand("select uidcode+'@lanvador.example' uidcode from MKTUSER where flowcode in ( select distinct EXTAPPCODE from APPRFLOW where mloc=@loc and REGRP in (select code from SBUCODE where divcat=@divcat))", scon)
                sbucmd1.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                sbucmd1.Parameters.AddWithValue("@divcat", ds.Tables("division").Rows(mxi)("name").ToString.Trim.ToUpper())
                sbuda1 = New SqlClient.SqlDataAdapter(sbucmd1)
                If Not ds.Tables("sbuhdml") Is Nothing Then
                    ds.Tables("sbuhdml").Clear()
                End If
                sbuda1.Fill(ds, "sbuhdml")
                If ds.Tables("sbuhdml").Rows.Count > 0 Then
                    For l As Integer = 0 To ds.Tables("sbuhdml").Rows.Count - 1
                        If l = 0 Then
                            MSBUHdMail = ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        Else
                            MSBUHdMail = MSBUHdMail & "," & ds.Tables("sbuhdml").Rows(l)("uidcode").ToString.Trim
                        End If
                    Next
                Else
                    MSBUHdMail = ""
                End If
                MSBUCdHead = ds.Tables("division").Rows(mxi)("fullname").ToString.Trim.ToUpper
                ' Each division gets its own start time and connection.
                sdt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                ' no_days counts the days since the requisition date, and rows are ordered oldest
                ' requisition first. The "aged" table is also used by AutoFrz; both clear it
                ' before Fill.
                refcmd = New SqlClient.SqlCommand("select distinct i.custcode,c.name,i.invtyp,i.retreq,i.retreqdt,DATEDIFF(day,retreqdt,getdate()) no_days,SUM(reqretqty) rtnqty," &
                                                "convert(numeric(15,2),sum(reqretqty*i.listprice)) GrossValue," &
                                                "convert(numeric(15,2),sum(reqretqty*i.listprice*(1-i.disper/100))) NetValue from invdet" & MCurloc & " i,custmast c,titledet t where" &
                                                " not (retreq is null or LTRIM(retreq)='') and t.regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString.Trim & ") and" &
                                                " c.custcode=i.custcode and t.isbn=i.isbn " & MQryExt & " and not retreq in (select reqno from stkrtnrem where designation='LCLAPPCODE') " &
                                                "group by i.custcode,c.name,i.invtyp,i.retreq,i.retreqdt having SUM(reqretqty)>0 order by i.retreqdt,i.retreq", con)
                refda = New SqlClient.SqlDataAdapter(refcmd)
                If Not ds.Tables("aged") Is Nothing Then
                    ds.Tables("aged").Rows.Clear()
                End If
                refda.Fill(ds, "aged")
                ' Success is logged before the mail is sent, so a send failure appears as its own
                ' row.
                If ds.Tables("aged").Rows.Count > 0 Then
                    edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                    edcmd = Nothing
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNRBH3Days',@sdt,@edt,'SUCCEDED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", sdt)
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                    ' The mail method reads "aged" and the shared mxi, so it must run inside this
                    ' loop.
                    Call StkRtnRBH3DaysSendMail(Code)
                Else
                    edt = Format(DateTime.Now, "MM/dd/yyyy  hh:mm:ss tt")
                    edcmd = Nothing
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNRBH3Days',@sdt,@edt,'NO ROWS')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", sdt)
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End If
            Next
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,@name,@sdt,@edt,'FAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@name", "StkRTNRBH3Days" & ex.ToString())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub
    Public Sub StkRtnRBH3DaysSendMail(ByVal Code As String)
        ' Sends the pending-authorization list for the current division to its local approvers. CC
        ' holds the stock address and, for the 10-day variant, also the regional mail and the
        ' division heads; a fixed BCC copy goes to the sender address.
        Try
            Dim MailMsg As MailMessage = New MailMessage()
            Dim smtp As SmtpClient = New SmtpClient()
            FEMAIL = "co.it@lanvador.example"
            fPWD = "<SMTP_PASSWORD>"
            Dim mailAuthentication As New System.Net.NetworkCredential(FEMAIL.Trim(), fPWD.Trim())
            Try
                If MailMsg Is Nothing Then
                    MailMsg = New MailMessage()
                End If
                Dim body As String = ""
                Dim fzbody As String = ""
                Dim afzbody As String = ""
                Dim brnval As String = ""
                Dim CurDate As Date = Today.Date
                Dim sdate As String = CurDate.ToShortDateString

                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                ' Local approvers of the division, who receive this mail directly.
                Dim cmd = New SqlClient.SqlCommand("select * from mktuser where flowcode in (select lclappcode from apprflow where mloc=@loc and regrp in (" & ds.Tables("division").Rows(mxi)("code").ToString & "))", con)
                cmd.Parameters.AddWithValue("@loc", If(MCurloc, ""))
                Dim da = New SqlClient.SqlDataAdapter(cmd)
                If Not ds.Tables("mktusr") Is Nothing Then
                    ds.Tables("mktusr").Rows.Clear()
                End If
                da.Fill(ds, "mktusr")
                ' temail is only rebuilt when approver rows exist; otherwise an earlier value is
                ' used.
                If ds.Tables("mktusr").Rows.Count > 0 Then
                    desgval = "The "
                    temail = ""
                    For i As Integer = 0 To ds.Tables("mktusr").Rows.Count - 1
                        If i = 0 Then
                            temail = ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                            desgval = desgval & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                        Else
                            temail = temail & "," & ds.Tables("mktusr").Rows(i)("uidcode").ToString.Trim & "@lanvador.example"
                            desgval = desgval & "/" & ds.Tables("mktusr").Rows(i)("designation").ToString.Trim()
                        End If
                    Next
                End If
                Dim inc As String
                ' Any Code other than "1" gets the 10-day wording.
                If Code = "1" Then
                    inc = "3 Days"
                Else
                    inc = "10 Days"
                End If
                descmd = New SqlClient.SqlCommand("select * from offcode where code=@loc", con)
                descmd.Parameters.AddWithValue("@loc", MCurloc.Trim)
                desda = New SqlClient.SqlDataAdapter(descmd)
                If Not ds.Tables("offcd") Is Nothing Then
                    ds.Tables("offcd").Rows.Clear()
                End If
                desda.Fill(ds, "offcd")
                If ds.Tables("offcd").Rows.Count > 0 Then
                    ' The greeting uses the office's fzdesg value, replacing the approver
                    ' designations gathered above.
                    desgval = ds.Tables("offcd").Rows(0)("fzdesg").ToString
                    If Code = "1" Then
                        ' CC is rebuilt from scratch here, so nothing from an earlier call carries
                        ' over when offcd has a row.
                        CCMAIL = ds.Tables("offcd").Rows(0)("stocksid").ToString
                    Else
                        CCMAIL = ds.Tables("offcd").Rows(0)("stocksid").ToString & "," & ds.Tables("offcd").Rows(0)("rmmail").ToString & "," & MSBUHdMail
                    End If
                End If

                ' Builds one row per pending requisition, without an approval date column, since
                ' none exists yet.
                For i As Integer = 0 To ds.Tables("aged").Rows.Count - 1
                    fzbody = fzbody & "<tr>"
                    fzbody = fzbody & "<td align ='center' width= '80'> <font color='maroon'>" & (i + 1).ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '180'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("custcode").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '350'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("name").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("retreq").ToString.Trim & "</font></td>"
                    ' The requisition date is reformatted day-first; a value that cannot be parsed
                    ' stops the mail.
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & Format(DateTime.Parse(ds.Tables("aged").Rows(i)("retreqdt").ToString.Trim), "dd/MM/yyyy") & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '100'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("invtyp").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '120'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("rtnqty").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '150'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("grossvalue").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "<td align ='center' width= '150'> <font color='maroon'>" & ds.Tables("aged").Rows(i)("netvalue").ToString.Trim & "</font></td>"
                    fzbody = fzbody & "</tr>"
                Next
                If DateTime.Now.Hour < 12 Then
                    ttval = "Morning"
                Else
                    ttval = "Evening"
                End If
                ' The body repeats the 3- or 10-day wording for the authorization delay.
                body = "<html><body>Date: " & Format(DateTime.Now, "dd/MM/yyyy hh:mm:ss tt") & "<BR><BR>" & desgval.Trim & ",<BR>" & curnm.Trim & ".<BR><BR>Sub: " & curnm.Trim & " - Stock Return Requisitions (" & MSBUCdHead & ") Raised But Not Authorized Even After " & inc & "<BR><BR>The following stock return requistions authorization is still pending even after " & inc.ToLower & " of request date. Please look into this immediately.<Br> <BR><table border='1'><tr bgcolor='Maroon'><th><font color='white'>SLNO</font></th><th><font color='white'>Customer Code</font></th><th><font color='white'>Name</font></th><th><font color='white'>Requistion No.</font></th><th><font color='white'>Requistion Date.</font></th><th><font color='white'>Invoice Type</font></th><th><font color='white'>Req Return Qty</font></th><th><font color='white'>Req Gross Value</font></th><th><font color='white'>Req Net Value</font></th></tr>" & fzbody & "</table><BR><BR><BR><B>This is system generated information.</B></body></html>"
                ' To.Add accepts the comma-separated approver list; an empty list throws and is
                ' logged below.
                MailMsg.To.Add(temail)
                MailMsg.CC.Add(CCMAIL)
                ' A fixed BCC copy goes to the sender address.
                MailMsg.Bcc.Add("co.it@lanvador.example")
                MailMsg.From = New MailAddress(FEMAIL.Trim())
                MailMsg.IsBodyHtml = True
                MailMsg.Body = body
                MailMsg.Subject = curnm.Trim & " - Stock Return Requisitions (" & MSBUCdHead & ") Raised But Not Authorized Even After " & inc
                smtp.Timeout = 100000
                smtp.Host = OutGoingServer
                smtp.Port = OutGoingPort
                smtp.EnableSsl = True
                smtp.Credentials = mailAuthentication
                Try
                    ' The row check guards the send.
                    If ds.Tables("aged").Rows.Count > 0 Then
                        smtp.Send(MailMsg)
                    End If
                Catch ex As Exception
                    edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                    edcmd = Nothing
                    con = Nothing
                    con = New SqlClient.SqlConnection(constr)
                    con.Open()
                    edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNRBH3DaysML',@sdt,@edt,'FAILED')", con)
                    edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                    edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                    edcmd.Parameters.AddWithValue("@edt", edt)
                    edcmd.ExecuteNonQuery()
                End Try
            Catch ex As Exception
                edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
                edcmd = Nothing
                con = Nothing
                con = New SqlClient.SqlConnection(constr)
                con.Open()
                edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNRBH3DaysML',@sdt,@edt,'FAILED')", con)
                edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
                edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
                edcmd.Parameters.AddWithValue("@edt", edt)
                edcmd.ExecuteNonQuery()
            End Try
            MailMsg = Nothing
        Catch ex As Exception
            edt = Format(DateTime.Now, "MM/dd/yyyy hh:mm:ss tt")
            edcmd = Nothing
            con = Nothing
            con = New SqlClient.SqlConnection(constr)
            con.Open()
            ' Outermost failures are logged with status BodyFAILED, as in the approved-return
            ' mail.
            edcmd = New SqlClient.SqlCommand("insert into ERRLOGREP (loc,name,startdt,enddt,status) values (@loc,'StkRTNRBH3DaysML',@sdt,@edt,'BodyFAILED')", con)
            edcmd.Parameters.AddWithValue("@loc", MCurloc.Trim())
            edcmd.Parameters.AddWithValue("@sdt", If(sdt, ""))
            edcmd.Parameters.AddWithValue("@edt", edt)
            edcmd.ExecuteNonQuery()
        End Try
    End Sub

End Class
