' SQL Server stand-in. SQL Server can't be had on this machine, so this small TDS 7.4 listener
' takes the programs' SqlClient connections and runs their statements on PostgreSQL through
' Npgsql: PRELOGIN without encryption, LOGIN7, SQL batches and sp_executesql with nvarchar
' parameters; every value travels as nvarchar(max) text. Settings (environment):
'   STANDIN_ADDRESS, STANDIN_PORT  where it listens (127.0.0.1, 14330)
'   STANDIN_SERVER                 its own server name, which a loopback linked server carries (SQLSRV)
'   STANDIN_PG                     the Npgsql connection string of the PostgreSQL server
' "SqlServerStandIn load DATABASE FILE" runs a T-SQL file in that database and ends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Main runs the translator's Prelude on PostgreSQL at every start, then either loads one file or
''' accepts clients forever. Each client gets a TdsSession on its own background thread, and all
''' sessions share the one TSqlTranslator. A session keeps only its database name between messages;
''' every batch opens a new Npgsql connection whose search path is that database's schema, then
''' public.
''' </summary>
Module SqlServerStandIn
    Function Setting(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function

    Function Connect(database As String, translator As TSqlTranslator) As NpgsqlConnection
        Dim builder As New NpgsqlConnectionStringBuilder(Setting("STANDIN_PG", "Host=127.0.0.1;Port=55432;Username=postgres;Database=postgres"))
        builder.SearchPath = translator.SchemaOf(database) & ",public"
        Dim conn As New NpgsqlConnection(builder.ConnectionString)
        conn.Open()
        Return conn
    End Function

    ' A database is a schema, made at its first login or load.
    Sub MakeDatabase(database As String, translator As TSqlTranslator)
        Using conn = Connect("master", translator)
            Call New NpgsqlCommand("CREATE SCHEMA IF NOT EXISTS " & translator.SchemaOf(database), conn).ExecuteNonQuery()
        End Using
    End Sub

    Sub Main(args As String())
        Dim translator As New TSqlTranslator(Setting("STANDIN_SERVER", "SQLSRV"))
        Using conn = Connect("master", translator)
            Call New NpgsqlCommand(TSqlTranslator.Prelude, conn).ExecuteNonQuery()
        End Using
        If args.Length = 3 AndAlso args(0) = "load" Then
            MakeDatabase(args(1), translator)
            Using conn = Connect(args(1), translator)
                Call New NpgsqlCommand(translator.Translate(File.ReadAllText(args(2)), New List(Of String)), conn).ExecuteNonQuery()
            End Using
            Return
        End If
        Dim listener As New TcpListener(IPAddress.Parse(Setting("STANDIN_ADDRESS", "127.0.0.1")), CInt(Setting("STANDIN_PORT", "14330")))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), translator)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module

Class TdsSession
    Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly translator As TSqlTranslator
    Private database As String = "master"

    Sub New(client As TcpClient, translator As TSqlTranslator)
        Me.client = client
        Me.stream = client.GetStream()
        Me.translator = translator
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte
                Dim payload = ReadMessage(type)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(&H4, Prelogin())
                    Case &H10 : Send(&H4, Login(payload))
                    Case &H1 : Send(&H4, Execute(Encoding.Unicode.GetString(payload, BitConverter.ToInt32(payload, 0), payload.Length - BitConverter.ToInt32(payload, 0)), Nothing))
                    Case &H3 : Send(&H4, Rpc(payload))
                    Case &H6 : Send(&H4, Tokens(Sub(w) WriteDone(w, &HFD, DoneAttention, 0, 0)))
                End Select
            Loop
        Catch ex As IOException
        End Try
        client.Close()
    End Sub

    ' One message: the payloads of its packets up to the one marked end of message.
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(type As Byte, data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function Tokens(write As Action(Of BinaryWriter)) As Byte()
        Dim buffer As New MemoryStream()
        Using w As New BinaryWriter(buffer, Encoding.Unicode)
            write(w)
        End Using
        Return buffer.ToArray()
    End Function

    ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS.
    Private Shared Function Prelogin() As Byte()
        Return {&H0, &H0, &H1A, &H0, &H6, &H1, &H0, &H20, &H0, &H1, &H2, &H0, &H21, &H0, &H1, &H3, &H0, &H22, &H0, &H0,
                &H4, &H0, &H22, &H0, &H1, &HFF, &HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0}
    End Function

    Private Function Login(p As Byte()) As Byte()
        Dim offset = BitConverter.ToUInt16(p, 68)
        Dim length = BitConverter.ToUInt16(p, 70)
        ' Only the database name is taken from LOGIN7, and no user name or password is checked,
        ' where SQL Server refuses a bad login. An unknown database is made on the spot where SQL
        ' Server would refuse it.
        If length > 0 Then database = Encoding.Unicode.GetString(p, offset, length * 2)
        MakeDatabase(database, translator)
        Return Tokens(Sub(w)
                          Dim program = "SQL Server stand-in"
                          w.Write(CByte(&HAD))
                          w.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4))
                          w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(program.Length)})
                          w.Write(program.ToCharArray())
                          w.Write(New Byte() {15, 0, 0, 0})
                          w.Write(CByte(&HE3))
                          w.Write(CUShort(3 + database.Length * 2))
                          w.Write(New Byte() {1, CByte(database.Length)})
                          w.Write(database.ToCharArray())
                          w.Write(CByte(0))
                          w.Write(CByte(&HE3))
                          w.Write(CUShort(8))
                          w.Write(New Byte() {7, 5})
                          w.Write(Collation)
                          w.Write(CByte(0))
                          WriteDone(w, &HFD, 0, 0, 0)
                      End Sub)
    End Function

    ' sp_executesql: the statement, the declarations, then each parameter's nvarchar value.
    Private Function Rpc(p As Byte()) As Byte()
        Dim pos = BitConverter.ToInt32(p, 0)
        Dim nameLength = BitConverter.ToUInt16(p, pos)
        pos += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        Dim sql As String = Nothing
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim index = 0
        While pos < p.Length
            Dim name = Encoding.Unicode.GetString(p, pos + 1, p(pos) * 2)
            pos += 1 + p(pos) * 2 + 1
            If p(pos) <> &HE7 Then Throw New NotSupportedException("parameter type " & p(pos))
            Dim maxLength = BitConverter.ToUInt16(p, pos + 1)
            pos += 8
            Dim value As String = Nothing
            If maxLength = &HFFFF Then
                Dim total = BitConverter.ToUInt64(p, pos)
                pos += 8
                If total <> ULong.MaxValue Then
                    Dim text As New StringBuilder()
                    Do
                        Dim chunk = BitConverter.ToInt32(p, pos)
                        pos += 4
                        If chunk = 0 Then Exit Do
                        text.Append(Encoding.Unicode.GetString(p, pos, chunk))
                        pos += chunk
                    Loop
                    value = text.ToString()
                End If
            Else
                Dim length = BitConverter.ToUInt16(p, pos)
                pos += 2
                If length <> &HFFFF Then
                    value = Encoding.Unicode.GetString(p, pos, length)
                    pos += length
                End If
            End If
            ' The procedure name skipped above is never checked, so every RPC runs its first
            ' parameter as the statement, where SQL Server runs the procedure it names; the second
            ' parameter is dropped.
            If index = 0 Then sql = value Else If index > 1 Then values(name) = value
            index += 1
        End While
        Return Execute(sql, values)
    End Function

    ' Runs one batch; values is Nothing for a plain batch, else the sp_executesql parameters.
    Private Function Execute(sql As String, values As Dictionary(Of String, String)) As Byte()
        Dim inProc = values IsNot Nothing
        Dim doneToken As Byte = If(inProc, CByte(&HFF), CByte(&HFD))
        Dim more As UShort = If(inProc, DoneMore, 0US)
        Return Tokens(Sub(w)
                          Try
                              Dim names As New List(Of String)
                              Dim text = translator.Translate(sql, names)
                              ' Each batch gets a new PostgreSQL connection, so temporary tables,
                              ' open transactions and session settings end with the batch, where a
                              ' SQL Server connection keeps them until it closes.
                              Using conn = Connect(database, translator), command As New NpgsqlCommand(text, conn)
                                  For Each name In names
                                      Dim value As String = Nothing
                                      If values Is Nothing OrElse Not values.TryGetValue(name, value) Then Throw New ArgumentException("Must declare the scalar variable """ & name & """.")
                                      ' Unknown-typed, so that PostgreSQL reads the text as the column's type (dates too);
                                      ' trailing spaces go, since SQL Server's text comparisons ignore them.
                                      command.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = If(value Is Nothing, CObj(DBNull.Value), value.TrimEnd(" "c))})
                                  Next
                                  Using reader = command.ExecuteReader()
                                      Do
                                          If reader.FieldCount > 0 Then WriteResult(w, reader, doneToken)
                                      Loop While reader.NextResult()
                                      If reader.RecordsAffected >= 0 Then
                                          WriteDone(w, doneToken, more Or DoneCount, 0, reader.RecordsAffected)
                                      Else
                                          WriteDone(w, doneToken, more, 0, 0)
                                      End If
                                  End Using
                              End Using
                          Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is ArgumentException
                              Dim message = ex.Message
                              Console.WriteLine(message & " in: " & sql)
                              w.Write(CByte(&HAA))
                              w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4))
                              ' Every failure goes out as error 50000 with state 1 and severity
                              ' 16, whatever PostgreSQL reported, so SqlException.Number never
                              ' carries SQL Server's own error numbers here.
                              w.Write(50000)
                              w.Write(New Byte() {1, 16})
                              w.Write(CUShort(message.Length))
                              w.Write(message.ToCharArray())
                              w.Write(New Byte() {0, 0})
                              w.Write(1)
                              WriteDone(w, doneToken, more Or DoneError, 0, 0)
                          End Try
                          If inProc Then
                              w.Write(CByte(&H79))
                              w.Write(0)
                              WriteDone(w, &HFE, 0, 0, 0)
                          End If
                      End Sub)
    End Function

    ' COLMETADATA with every column nvarchar(max), the ROWs as PLP text, and the DONE with the count.
    Private Shared Sub WriteResult(w As BinaryWriter, reader As NpgsqlDataReader, doneToken As Byte)
        ' SqlClient therefore sees every column as a string: DataTable columns come back as String
        ' and typed getters such as GetInt32 fail, where SQL Server sends each column's own type.
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(CByte(&HE7))
            w.Write(UShort.MaxValue)
            w.Write(Collation)
            w.Write(CByte(reader.GetName(i).Length))
            w.Write(reader.GetName(i).ToCharArray())
        Next
        Dim rows = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i = 0 To reader.FieldCount - 1
                Dim value = reader.GetValue(i)
                If TypeOf value Is DBNull Then
                    w.Write(ULong.MaxValue)
                    Continue For
                End If
                Dim text As String
                If TypeOf value Is DateTime Then
                    text = CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
                ElseIf TypeOf value Is IFormattable Then
                    text = CType(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
                Else
                    text = value.ToString()
                End If
                w.Write(CULng(text.Length * 2))
                If text.Length > 0 Then
                    w.Write(text.Length * 2)
                    w.Write(text.ToCharArray())
                End If
                w.Write(0)
            Next
            rows += 1
        End While
        WriteDone(w, doneToken, DoneMore Or DoneCount, &HC1, rows)
    End Sub

    Private Shared Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, command As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub
End Class
