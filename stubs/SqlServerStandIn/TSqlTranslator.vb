' Part of the SQL Server stand-in (see SqlServerStandIn.vb): makes PostgreSQL take the programs'
' T-SQL as written. Each database is a PostgreSQL schema; the functions and the text + operator
' that carry the rest of the dialect are made once by Prelude.
Imports System.Text.RegularExpressions

Public Class TSqlTranslator
    ''' <summary>
    ''' datediff and dateadd give NULL for any part but day, and datepart gives NULL for any part
    ''' but yyyy, mm and dd, where SQL Server takes many more; isnumeric gives 0 for forms that SQL
    ''' Server's ISNUMERIC accepts, such as 1e5 or a currency sign.
    ''' </summary>
    Public Const Prelude As String =
        "DO $$ BEGIN CREATE DOMAIN public.datetime AS timestamp(3); EXCEPTION WHEN duplicate_object THEN NULL; END $$;" &
        "DO $$ BEGIN CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$;" &
        "CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';" &
        "CREATE OR REPLACE FUNCTION public.datediff(part text, a timestamp, b timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS " &
        "$$ SELECT CASE WHEN lower(part) = 'day' THEN b::date - a::date END $$;" &
        "CREATE OR REPLACE FUNCTION public.dateadd(part text, n int, d timestamp) RETURNS timestamp(3) LANGUAGE sql IMMUTABLE AS " &
        "$$ SELECT CASE WHEN lower(part) = 'day' THEN d + make_interval(days => n) END $$;" &
        "CREATE OR REPLACE FUNCTION public.datepart(part text, d timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS " &
        "$$ SELECT CASE lower(part) WHEN 'yyyy' THEN extract(year FROM d) WHEN 'mm' THEN extract(month FROM d) WHEN 'dd' THEN extract(day FROM d) END::int $$;" &
        "CREATE OR REPLACE FUNCTION public.isnumeric(v text) RETURNS int LANGUAGE sql IMMUTABLE AS " &
        "$$ SELECT CASE WHEN v ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)\s*$' THEN 1 ELSE 0 END $$;"

    Private ReadOnly serverName As String

    Public Sub New(serverName As String)
        Me.serverName = serverName
    End Sub

    ''' <summary>The schema that holds a database: DB on this server, or DB on linked server SRV.</summary>
    Public Function SchemaOf(database As String, Optional server As String = Nothing) As String
        If server Is Nothing OrElse String.Equals(server, serverName, StringComparison.OrdinalIgnoreCase) Then
            Return """" & database.ToLowerInvariant() & """"
        End If
        Return """" & (server & "." & database).ToLowerInvariant() & """"
    End Function

    ''' <summary>
    ''' Rewrites one batch; each @name becomes $n, and names receives the parameter names in the
    ''' order of their numbers.
    ''' </summary>
    Public Function Translate(sql As String, names As List(Of String)) As String
        Dim literals As New List(Of String)
        Dim code = Regex.Replace(sql, "--[^\r\n]*|'(?:[^']|'')*'", Function(m)
                                                                       If m.Value.StartsWith("--") Then Return ""
                                                                       literals.Add(m.Value)
                                                                       Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                                   End Function)
        code = Regex.Replace(code, "\b(\w+)\.(\w+)\.dbo\.(\w+)", Function(m) SchemaOf(m.Groups(2).Value, m.Groups(1).Value) & "." & m.Groups(3).Value, RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "\b(\w+)\.dbo\.(\w+)", Function(m) SchemaOf(m.Groups(1).Value) & "." & m.Groups(2).Value, RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "\b(datediff|dateadd|datepart)\s*\(\s*(\w+)\s*,", "$1('$2',", RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "\bisnull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "\bfreeze\b", """freeze""", RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "^\s*delete\s+(?!from\b)", "delete from ", RegexOptions.IgnoreCase)
        code = Regex.Replace(code, "\(\s*max\s*\)", "", RegexOptions.IgnoreCase)
        code = ConvertToCast(code)
        code = SelectAliases(code)
        code = Regex.Replace(code, "@(\w+)", Function(m)
                                                 Dim index = names.FindIndex(Function(n) String.Equals(n, m.Value, StringComparison.OrdinalIgnoreCase))
                                                 If index < 0 Then
                                                     names.Add(m.Value)
                                                     index = names.Count - 1
                                                 End If
                                                 Return "$" & (index + 1)
                                             End Function)
        Return Regex.Replace(code, ChrW(1) & "(\d+)" & ChrW(2), Function(m) literals(CInt(m.Groups(1).Value)))
    End Function

    ' CONVERT(type, expr) becomes CAST(expr AS type), the last one first so that nested ones resolve.
    Private Shared Function ConvertToCast(code As String) As String
        Do
            Dim found = Regex.Matches(code, "\bconvert\s*\(", RegexOptions.IgnoreCase)
            If found.Count = 0 Then Return code
            Dim m = found(found.Count - 1)
            Dim comma = EndOfItem(code, m.Index + m.Length)
            Dim close = EndOfItem(code, comma + 1)
            code = code.Substring(0, m.Index) & "cast(" & code.Substring(comma + 1, close - comma - 1) & " as " &
                   code.Substring(m.Index + m.Length, comma - m.Index - m.Length) & ")" & code.Substring(close + 1)
        Loop
    End Function

    ' Select-list items written alias=expr become expr AS alias, inner selects first.
    Private Shared Function SelectAliases(code As String) As String
        Dim selects = Regex.Matches(code, "\bselect\b", RegexOptions.IgnoreCase)
        For s = selects.Count - 1 To 0 Step -1
            Dim start = selects(s).Index + selects(s).Length
            Dim items As New List(Of String)
            Dim pos = start
            Do
                Dim stop_ = EndOfItem(code, pos)
                items.Add(code.Substring(pos, stop_ - pos))
                pos = stop_ + 1
                If stop_ >= code.Length OrElse code(stop_) <> ","c Then Exit Do
            Loop
            Dim listEnd = pos - 1
            For k = 0 To items.Count - 1
                items(k) = Regex.Replace(items(k), "^(\s*(?:distinct\s+)?)([A-Za-z_]\w*)\s*=(?![=<>])(.*?)(\s*)$", "$1$3 as $2$4 ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Next
            code = code.Substring(0, start) & String.Join(",", items) & code.Substring(Math.Min(listEnd, code.Length))
        Next
        Return code
    End Function

    ' The index of the comma, closing parenthesis or FROM that ends the item starting at pos.
    Private Shared Function EndOfItem(code As String, pos As Integer) As Integer
        Dim depth = 0
        For i = pos To code.Length - 1
            Select Case code(i)
                Case "("c : depth += 1
                Case ")"c
                    If depth = 0 Then Return i
                    depth -= 1
                Case ","c
                    If depth = 0 Then Return i
                Case Else
                    If depth = 0 AndAlso Regex.IsMatch(code.Substring(i, Math.Min(5, code.Length - i)), "^from\b", RegexOptions.IgnoreCase) AndAlso
                       (i = 0 OrElse Not (Char.IsLetterOrDigit(code(i - 1)) OrElse code(i - 1) = "_"c)) Then Return i
            End Select
        Next
        Return code.Length
    End Function
End Class
