' One client connection of the SQL Server stand-in: TDS packets in, tokens out, statements on SQLite.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class Session
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    Private Const DoneMore As UShort = 1, DoneError As UShort = 2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const Literal As String = "'(?:[^']|'')*'"

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private db As SqliteConnection
    Private packetId As Byte

    Public Sub New(client As TcpClient)
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim payload = ReadMessage(type)
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (2: not supported), INSTOPT, MARS, then their data
                        Send(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10
                        Login(payload)
                    Case &H1
                        Dim start = HeadersLength(payload)
                        Execute(Encoding.Unicode.GetString(payload, start, payload.Length - start), New Dictionary(Of String, Object), False)
                    Case &H3
                        RemoteCall(payload)
                    Case &H6
                        Send(Done(DoneToken, DoneAttention, 0, 0))
                    ' Other packet types, such as transaction manager requests, get a bare DONE
                    ' and nothing is carried out, whereas SQL Server acts on them.
                    Case Else
                        Send(Done(DoneToken, 0, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            db?.Dispose()
            client.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim part(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(part)
            body.Write(part)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Sub Send(data As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(data.Length - offset, 4096 - 8)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0})
            stream.Write(data, offset, size)
            packetId = CByte((packetId + 1) Mod 256)
            offset += size
            If last Then Exit Do
        Loop
    End Sub

    ' Batches and calls start with ALL_HEADERS, whose first four bytes give its whole length.
    Private Shared Function HeadersLength(payload As Byte()) As Integer
        Dim length = If(payload.Length >= 4, BitConverter.ToInt32(payload, 0), 0)
        Return If(length >= 4 AndAlso length <= payload.Length, length, 0)
    End Function

    ''' <summary>
    ''' Unlike SQL Server, no login name or password is checked: any login succeeds as long as the
    ''' requested database exists. An empty database name opens master, where SQL Server would use
    ''' the login's default database.
    ''' </summary>
    Private Sub Login(payload As Byte())
        Dim database = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), BitConverter.ToUInt16(payload, 70) * 2)
        If database = "" Then database = "master"
        Dim name = CatalogName(database)
        Dim output As New MemoryStream
        Dim w As New BinaryWriter(output)
        If name Is Nothing Then
            WriteError(w, 4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            w.Write(Done(DoneToken, DoneError, 0, 0))
            Send(output.ToArray())
            Return
        End If
        db = Open(name)
        WriteEnvChange(w, 1, name, "master")
        w.Write(New Byte() {&HE3, 8, 0, 7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        WriteEnvChange(w, 4, "4096", "4096")
        Dim program = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + program.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(program.Length \ 2)})
        w.Write(program)
        w.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(Done(DoneToken, 0, 0, 0))
        Send(output.ToArray())
    End Sub

    Private Shared Function CatalogName(database As String) As String
        Using master = New SqliteConnection("Data Source=" & DatabaseFile("master"))
            master.Open()
            Using cmd = master.CreateCommand()
                cmd.CommandText = "SELECT name FROM databases WHERE name = @name"
                cmd.Parameters.AddWithValue("@name", database)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Shared Function Open(name As String) As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & DatabaseFile(name) & ";Pooling=False")
        connection.Open()
        connection.CreateFunction(Of String, String, Integer)("charindex", Function(find, text) If(find Is Nothing OrElse text Is Nothing, 0, text.IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1))
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE @file AS sys"
            cmd.Parameters.AddWithValue("@file", DatabaseFile("master"))
            cmd.ExecuteNonQuery()
        End Using
        Return connection
    End Function

    ' RPC: sp_executesql with the statement, the parameter list and the values.
    Private Sub RemoteCall(payload As Byte())
        Dim start = HeadersLength(payload)
        Dim r As New BinaryReader(New MemoryStream(payload, start, payload.Length - start))
        Dim nameLength = r.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim parameters As New Dictionary(Of String, Object)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            ' A parameter type that ReadValue does not carry, such as datetime, throws outside
            ' Execute's handler, so Run closes the connection; SQL Server accepts these types.
            Dim value = ReadValue(r)
            values.Add(value)
            If values.Count > 2 Then parameters(name) = value
        End While
        If procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Execute(CStr(values(0)), parameters, True)
        Else
            Execute("EXEC " & procedure, parameters, True)
        End If
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                r.ReadByte()
                Dim bytes = r.ReadBytes(r.ReadByte())
                If bytes.Length = 0 Then Return DBNull.Value
                If type = &H6D Then Return If(bytes.Length = 4, BitConverter.ToSingle(bytes, 0), BitConverter.ToDouble(bytes, 0))
                Array.Resize(bytes, 8)
                Return BitConverter.ToInt64(bytes, 0)
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim chunks As New MemoryStream
                    Do
                        Dim size = r.ReadInt32()
                        If size = 0 Then Exit Do
                        chunks.Write(r.ReadBytes(size))
                    Loop
                    bytes = chunks.ToArray()
                Else
                    Dim size = r.ReadUInt16()
                    If size = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(size)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(bytes)
        End Select
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not carried by the stand-in.")
    End Function

    ''' <summary>
    ''' Unlike SQL Server, where most statement errors end only that statement, the first error here
    ''' ends the whole batch: later statements don't run. Errors that SQLite raises are reported as
    ''' number 50000 instead of SQL Server's own numbers.
    ''' </summary>
    Private Sub Execute(sql As String, parameters As Dictionary(Of String, Object), isCall As Boolean)
        Dim output As New MemoryStream
        Dim w As New BinaryWriter(output)
        Dim last = If(isCall, DoneProcToken, DoneToken)
        Try
            Dim skipNext = False
            For Each statement In Statements(Translate(sql))
                If statement = "" Then Continue For
                If skipNext Then
                    skipNext = False
                    Continue For
                End If
                Dim condition = Regex.Match(statement, "^IF\s+(NOT\s+)?EXISTS\s*\(", RegexOptions.IgnoreCase)
                If condition.Success Then
                    Dim close = ClosingParenthesis(statement, condition.Length - 1)
                    Dim holds = CLng(Scalar("SELECT EXISTS (" & statement.Substring(condition.Length, close - condition.Length) & ")", parameters)) = 1
                    Dim run = holds Xor condition.Groups(1).Success
                    statement = statement.Substring(close + 1).Trim()
                    If statement = "" Then skipNext = Not run
                    If statement = "" OrElse Not run Then Continue For
                End If
                RunStatement(statement, parameters, w, If(isCall, DoneInProcToken, DoneToken))
            Next
            If isCall Then w.Write(New Byte() {&H79, 0, 0, 0, 0})
            w.Write(Done(last, 0, 0, 0))
        Catch ex As Exception
            WriteError(w, If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000), 16, ex.Message)
            w.Write(Done(last, DoneError, 0, 0))
        End Try
        Send(output.ToArray())
    End Sub

    Private Sub RunStatement(statement As String, parameters As Dictionary(Of String, Object), w As BinaryWriter, token As Byte)
        Dim database = Regex.Match(statement, "^(CREATE|DROP)\s+DATABASE\s+""?([^""\s]+)""?$", RegexOptions.IgnoreCase)
        If database.Success Then
            Dim name = database.Groups(2).Value
            Dim known = CatalogName(name)
            Dim named As New Dictionary(Of String, Object) From {{"@database", name}}
            If database.Groups(1).Value.Equals("CREATE", StringComparison.OrdinalIgnoreCase) Then
                If known IsNot Nothing Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
                Scalar("INSERT INTO sys.databases (name) VALUES (@database)", named)
                Open(name).Dispose()
            Else
                If known Is Nothing Then Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist.")
                Scalar("DELETE FROM sys.databases WHERE name = @database", named)
                File.Delete(DatabaseFile(known))
            End If
            w.Write(Done(token, DoneMore, 0, 0))
            Return
        End If
        Dim exec = Regex.Match(statement, "^EXEC(?:UTE)?\s+(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If exec.Success Then statement = SystemProcedure(exec.Groups(1).Value, exec.Groups(2).Value)
        Using cmd = Command(statement, parameters)
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    WriteResult(reader, w, token)
                Else
                    w.Write(Done(token, If(reader.RecordsAffected >= 0, DoneMore Or DoneCount, DoneMore), 0, Math.Max(reader.RecordsAffected, 0)))
                End If
            End Using
        End Using
    End Sub

    ' sp_addlogin 'login','password' and sp_addsrvrolemember @loginame = 'login', @rolename = 'role'.
    Private Shared Function SystemProcedure(name As String, arguments As String) As String
        Dim values = Regex.Matches(arguments, "(?:@\w+\s*=\s*)?(" & Literal & "|[^,\s]+)").Select(Function(m) m.Groups(1).Value).ToList()
        Select Case name.ToLowerInvariant()
            Case "sp_addlogin"
                Return "INSERT INTO sys.syslogins (name, loginname, password) VALUES (" & values(0) & ", " & values(0) & ", " & values(1) & ")"
            Case "sp_addsrvrolemember"
                ' Only the sysadmin role is recorded: for any other role this update changes no
                ' row and reports no error, whereas SQL Server adds the login to that role.
                Return "UPDATE sys.syslogins SET sysadmin = 1 WHERE name = " & values(0) & " AND " & values(1) & " = 'sysadmin'"
        End Select
        Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
    End Function

    Private Function Command(sql As String, parameters As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd = db.CreateCommand()
        cmd.CommandText = sql
        For Each p In parameters
            If sql.Contains(p.Key, StringComparison.OrdinalIgnoreCase) Then cmd.Parameters.AddWithValue(p.Key, p.Value)
        Next
        Return cmd
    End Function

    Private Function Scalar(sql As String, parameters As Dictionary(Of String, Object)) As Object
        Using cmd = Command(sql, parameters)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' dbo. goes, master.dbo. becomes the attached catalog sys., and [names] are quoted for SQLite;
    ' string literals are left as they are.
    Private Shared Function Translate(sql As String) As String
        Dim parts = Regex.Split(sql, "(" & Literal & ")")
        For i = 0 To parts.Length - 1 Step 2
            Dim part = Regex.Replace(parts(i), "\bmaster\.dbo\.", "sys.", RegexOptions.IgnoreCase)
            part = Regex.Replace(part, "\bdbo\.", "", RegexOptions.IgnoreCase)
            parts(i) = Regex.Replace(part, "\[([^\]]*)\]", """$1""")
        Next
        Return String.Concat(parts)
    End Function

    Private Shared Function Masked(sql As String) As String
        Return Regex.Replace(sql, Literal, Function(m) New String("x"c, m.Length))
    End Function

    ' A batch splits at semicolons and before each EXEC, outside string literals.
    Private Shared Iterator Function Statements(sql As String) As IEnumerable(Of String)
        Dim start = 0
        For Each m As Match In Regex.Matches(Masked(sql), ";|\bEXEC(UTE)?\b", RegexOptions.IgnoreCase)
            Yield sql.Substring(start, m.Index - start).Trim()
            start = If(m.Value = ";", m.Index + 1, m.Index)
        Next
        Yield sql.Substring(start).Trim()
    End Function

    Private Shared Function ClosingParenthesis(sql As String, open As Integer) As Integer
        Dim text = Masked(sql)
        Dim depth = 0
        For i = open To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If depth = 0 Then Return i
        Next
        Throw New SqlError(102, "Incorrect syntax near '('.")
    End Function

    ''' <summary>
    ''' Column types come from the values SQLite returns, not from declared SQL Server types. Every
    ''' column goes out as INTN, FLTN or NVARCHAR(MAX), so a bit, datetime or decimal column reaches
    ''' the client as an integer, float or string, unlike SQL Server.
    ''' </summary>
    Private Shared Sub WriteResult(reader As SqliteDataReader, w As BinaryWriter, token As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        ' Column kinds: 4 or 8 for integers, 0 for floating point, -1 for text.
        Dim kinds(reader.FieldCount - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim column = i
            Dim present = rows.Select(Function(row) row(column)).Where(Function(v) Not IsDBNull(v)).ToList()
            Dim declared = reader.GetDataTypeName(i).ToUpperInvariant()
            w.Write(0UI)
            w.Write(CUShort(1))
            If If(present.Count > 0, present.All(Function(v) TypeOf v Is Long), declared.Contains("INT")) Then
                kinds(i) = If(declared.Contains("BIGINT") OrElse present.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue), 8, 4)
                w.Write(New Byte() {&H26, CByte(kinds(i))})
            ElseIf If(present.Count > 0, present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB")) Then
                w.Write(New Byte() {&H6D, 8})
            Else
                kinds(i) = -1
                w.Write(New Byte() {&HE7, &HFF, &HFF})
                w.Write(Collation)
            End If
            Dim name = reader.GetName(i)
            w.Write(CByte(name.Length))
            w.Write(Encoding.Unicode.GetBytes(name))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim value = row(i)
                If kinds(i) = -1 Then
                    If IsDBNull(value) Then
                        w.Write(UInt64.MaxValue)
                        Continue For
                    End If
                    Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                    w.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then
                        w.Write(bytes.Length)
                        w.Write(bytes)
                    End If
                    w.Write(0)
                ElseIf IsDBNull(value) Then
                    w.Write(CByte(0))
                ElseIf kinds(i) = 0 Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(value))
                Else
                    w.Write(CByte(kinds(i)))
                    w.Write(If(kinds(i) = 4, BitConverter.GetBytes(CInt(value)), BitConverter.GetBytes(CLng(value))))
                End If
            Next
        Next
        w.Write(Done(token, DoneMore Or DoneCount, &HC1, rows.Count))
    End Sub

    Private Shared Function Done(token As Byte, status As UShort, command As UShort, count As Long) As Byte()
        Dim bytes(12) As Byte
        bytes(0) = token
        BitConverter.GetBytes(status).CopyTo(bytes, 1)
        BitConverter.GetBytes(command).CopyTo(bytes, 3)
        BitConverter.GetBytes(count).CopyTo(bytes, 5)
        Return bytes
    End Function

    Private Shared Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        For Each value In {newValue, oldValue}
            w.Write(CByte(value.Length))
            w.Write(Encoding.Unicode.GetBytes(value))
        Next
    End Sub

    Private Shared Sub WriteError(w As BinaryWriter, number As Integer, severity As Byte, message As String)
        Dim text = Encoding.Unicode.GetBytes(message)
        Dim server = Encoding.Unicode.GetBytes("localhost")
        w.Write(CByte(&HAA))
        w.Write(CUShort(14 + text.Length + server.Length))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CUShort(message.Length))
        w.Write(text)
        w.Write(CByte(server.Length \ 2))
        w.Write(server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub
End Class
