' Part of the SQL Server stand-in (see Server.vb): one client connection, speaking TDS 7.4.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Friend Class Session
    Private Const PacketSize As Integer = 4096
    Private Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF
    Private Const DoneMore As UShort = &H1, DoneError As UShort = &H2, DoneCount As UShort = &H10, DoneAttention As UShort = &H20
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)
    ' Statements run one at a time, whichever connection sends them.
    Private Shared ReadOnly Gate As New Object()

    Private Enum ColumnType
        Int
        BigInt
        Bit
        Float
        DateTime
        NVarChar
        NVarCharMax
    End Enum

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _dataFolder As String
    Private ReadOnly _buffer As New MemoryStream()
    Private ReadOnly _out As New BinaryWriter(_buffer)
    Private _database As SqliteConnection

    Public Sub New(client As TcpClient, dataFolder As String)
        _client = client
        _stream = client.GetStream()
        _dataFolder = dataFolder
    End Sub

    Public Sub Run()
        Try
            Dim type As Byte
            Dim payload As Byte() = ReadMessage(type)
            While payload IsNot Nothing
                Try
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : If Not Login(payload) Then Exit While
                        Case &H1 : Batch(payload)
                        Case &H3 : Rpc(payload)
                        Case &H6 : WriteDone(TokenDone, DoneAttention, 0, 0) : Send()
                        Case Else : WriteDone(TokenDone, 0, 0, 0) : Send()
                    End Select
                Catch ex As Exception When TypeOf ex IsNot IOException
                    ' A failed request is a SQL error the client sees; the session goes on.
                    _buffer.SetLength(0)
                    ' Every failure goes back as error 50000 at severity 16 with the exception's
                    ' text, whereas SQL Server sends each error's own number and severity.
                    WriteError(50000, 16, ex.Message)
                    WriteDone(TokenDone, DoneError, 0, 0)
                    Send()
                End Try
                payload = ReadMessage(type)
            End While
        Catch ex As IOException
            ' The client went away.
        Finally
            _database?.Dispose()
            _client.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If _stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            _stream.ReadExactly(body)
            message.Write(body)
        Loop While (header(1) And 1) = 0
        Return message.ToArray()
    End Function

    Private Sub Send()
        Dim data As Byte() = _buffer.ToArray()
        _buffer.SetLength(0)
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            ' Each packet names session 51, whereas SQL Server gives every connection its own
            ' session id.
            _stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 51, CByte(packet And &HFF), 0})
            _stream.Write(data, offset, size)
            offset += size
            packet += 1
        Loop Until offset >= data.Length
    End Sub

    Private Sub PreLogin()
        ' Version 16.0, encryption not supported, instance accepted, no thread id, no MARS.
        Dim options As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            _out.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        _out.Write(CByte(&HFF))
        For Each value In options
            _out.Write(value)
        Next
        Send()
    End Sub

    Private Function Login(payload As Byte()) As Boolean
        ' Only the database name is read from the login, and the user name and password are never
        ' checked; SQL Server rejects a login whose credentials fail.
        Dim name As String = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), BitConverter.ToUInt16(payload, 70) * 2)
        Dim path As String = IO.Path.Combine(_dataFolder, name & ".db")
        If name.Length = 0 OrElse Not File.Exists(path) Then
            WriteError(4060, 11, $"Cannot open database ""{name}"" requested by the login. The login failed.")
            WriteDone(TokenDone, DoneError, 0, 0)
            Send()
            Return False
        End If
        _database = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = path, .Mode = SqliteOpenMode.ReadWrite}.ToString())
        _database.Open()
        ' Only LIKE is made case-insensitive here, while = and ORDER BY keep SQLite's binary
        ' comparison, so 'abc' = 'ABC' is false in this stub but true in SQL Server under the
        ' case-insensitive collation reported at login.
        _database.CreateFunction(Of String, String, Object)("like", Function(pattern, value) Server.LikeMatch(pattern, value, Nothing))
        _database.CreateFunction(Of String, String, String, Object)("like", Function(pattern, value, escape) Server.LikeMatch(pattern, value, escape))

        WriteToken(&HE3, Sub(w)
                             w.Write(CByte(1))
                             WriteBVarChar(w, name)
                             WriteBVarChar(w, "")
                         End Sub)
        WriteToken(&HE3, Sub(w)
                             w.Write(New Byte() {7, CByte(Collation.Length)})
                             w.Write(Collation)
                             w.Write(CByte(0))
                         End Sub)
        WriteToken(&HAD, Sub(w)
                             w.Write(New Byte() {1, &H74, 0, 0, 4})
                             WriteBVarChar(w, "SQL Server stand-in")
                             w.Write(New Byte() {16, 0, 0, 0})
                         End Sub)
        WriteDone(TokenDone, 0, 0, 0)
        Send()
        Return True
    End Function

    Private Sub Batch(payload As Byte())
        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
        Execute(Encoding.Unicode.GetString(payload, headers, payload.Length - headers), New Dictionary(Of String, Object), Nothing)
    End Sub

    Private Sub Rpc(payload As Byte())
        Dim reader As New BinaryReader(New MemoryStream(payload))
        reader.ReadBytes(reader.ReadInt32() - 4)
        Dim nameLength As UShort = reader.ReadUInt16()
        ' Procedure id 10 is sp_executesql.
        Dim name As String = If(nameLength = &HFFFF, If(reader.ReadUInt16() = 10, "sp_executesql", ""), Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2)))
        reader.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim parameter As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(parameter, ReadValue(reader)))
        End While
        Dim parameters As New Dictionary(Of String, Object)
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' The statement, then the parameters' declarations, then their values.
            For Each value In values.Skip(2)
                parameters(value.Key) = value.Value
            Next
            Execute(values(0).Value.ToString(), parameters, "")
        Else
            For Each value In values
                parameters(value.Key) = value.Value
            Next
            Execute(Nothing, parameters, name)
        End If
    End Sub

    Private Shared Function ReadValue(reader As BinaryReader) As Object
        Dim type As Byte = reader.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                reader.ReadByte()
                Dim length As Byte = reader.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = reader.ReadBytes(length)
                Select Case type
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(length = 4, BitConverter.ToSingle(data), BitConverter.ToDouble(data))
                    Case &H6F : Return BaseDate.AddDays(BitConverter.ToInt32(data, 0)).AddTicks(CLng(BitConverter.ToUInt32(data, 4) * 100000.0 / 3))
                End Select
                Select Case length
                    Case 1 : Return data(0)
                    Case 2 : Return BitConverter.ToInt16(data)
                    Case 4 : Return BitConverter.ToInt32(data)
                    Case Else : Return BitConverter.ToInt64(data)
                End Select
            Case &HE7, &HEF ' NVARCHAR, NCHAR
                Dim maxLength As UShort = reader.ReadUInt16()
                reader.ReadBytes(Collation.Length)
                If maxLength < &HFFFF Then
                    Dim length As UShort = reader.ReadUInt16()
                    Return If(length = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(reader.ReadBytes(length)))
                End If
                ' nvarchar(max): a total length, then chunks up to one of length 0.
                If reader.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim text As New MemoryStream()
                Dim chunk As UInteger = reader.ReadUInt32()
                While chunk > 0
                    text.Write(reader.ReadBytes(CInt(chunk)))
                    chunk = reader.ReadUInt32()
                End While
                Return Encoding.Unicode.GetString(text.ToArray())
            Case Else
                ' Only the integer, bit, float, datetime and Unicode string parameter types above
                ' are read here; SQL Server also takes decimal, binary, varchar and other types.
                Throw New NotSupportedException($"Parameter type 0x{type:X2} is not supported.")
        End Select
    End Function

    ''' <summary>
    ''' Runs the SQL, or the stored procedure named, to its end in SQLite, then sends its results.
    ''' A procedure is nonempty; an empty one marks sp_executesql, which answers as procedures do.
    ''' </summary>
    Private Sub Execute(sql As String, parameters As Dictionary(Of String, Object), procedure As String)
        Dim results As New List(Of (Names As List(Of String), Types As List(Of ColumnType), Rows As List(Of Object())))
        Dim affected As Integer
        ' One lock serves all sessions, so a statement waits for any other connection's statement
        ' to finish; SQL Server runs sessions side by side under its own locking.
        SyncLock Gate
            Using command As SqliteCommand = _database.CreateCommand()
                If Not String.IsNullOrEmpty(procedure) Then
                    command.CommandText = "SELECT BODY FROM SQL_PROCEDURES WHERE NAME = @NAME COLLATE NOCASE"
                    command.Parameters.AddWithValue("@NAME", procedure)
                    sql = command.ExecuteScalar()?.ToString()
                    If sql Is Nothing Then Throw New InvalidOperationException($"Could not find stored procedure '{procedure}'.")
                End If
                command.CommandText = Server.Translate(sql)
                For Each parameter In parameters
                    command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                Next
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then results.Add(ReadResult(reader))
                    Loop While reader.NextResult()
                    affected = reader.RecordsAffected
                End Using
            End Using
        End SyncLock
        For Each result In results
            WriteResult(result.Names, result.Types, result.Rows)
            ' 0xC1: a SELECT, whose count is not taken as rows affected.
            WriteDone(If(procedure Is Nothing, TokenDone, TokenDoneInProc), DoneMore Or DoneCount, &HC1, result.Rows.Count)
        Next
        If procedure IsNot Nothing Then
            ' The return status sent is always 0, whatever the procedure body does, whereas SQL
            ' Server sends the value the procedure returns.
            _out.Write(CByte(&H79))
            _out.Write(0)
        End If
        WriteDone(If(procedure Is Nothing, TokenDone, TokenDoneProc), If(affected >= 0, DoneCount, 0US), 0, Math.Max(affected, 0))
        Send()
    End Sub

    ''' <summary>
    ''' Rows of one result, typed from the columns' declared types or else from the values.
    ''' </summary>
    Private Shared Function ReadResult(reader As SqliteDataReader) As (List(Of String), List(Of ColumnType), List(Of Object()))
        Dim names As New List(Of String)
        Dim declared As New List(Of String)
        For i = 0 To reader.FieldCount - 1
            names.Add(reader.GetName(i))
            declared.Add(reader.GetDataTypeName(i).ToUpperInvariant())
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim types As New List(Of ColumnType)
        For i = 0 To names.Count - 1
            Dim column As Integer = i
            Dim values As List(Of Object) = rows.Select(Function(row) row(column)).Where(Function(value) value IsNot DBNull.Value).ToList()
            Dim type As ColumnType
            Select Case declared(i)
                Case "INT", "SMALLINT" : type = ColumnType.Int
                Case "BIGINT" : type = ColumnType.BigInt
                Case "BIT" : type = ColumnType.Bit
                Case "FLOAT", "DOUBLE" : type = ColumnType.Float
                Case "DATETIME", "DATE" : type = ColumnType.DateTime
                Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR" : type = ColumnType.NVarChar
                ' Here column types are guessed from SQLite's declared type name or from the
                ' values, whereas SQL Server sends each column's real type. An expression whose
                ' values are all integers goes out as int or bigint by size, and a mix of numbers
                ' and text goes out as nvarchar.
                Case Else
                    If values.All(Function(value) TypeOf value Is Long) Then
                        type = If(values.All(Function(value) CLng(value) = CInt(Math.Clamp(CLng(value), Integer.MinValue, Integer.MaxValue))), ColumnType.Int, ColumnType.BigInt)
                    ElseIf values.All(Function(value) TypeOf value Is Long OrElse TypeOf value Is Double) Then
                        type = ColumnType.Float
                    Else
                        type = ColumnType.NVarChar
                    End If
            End Select
            If type = ColumnType.NVarChar AndAlso values.Any(Function(value) Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Length > 4000) Then type = ColumnType.NVarCharMax
            types.Add(type)
        Next
        Return (names, types, rows)
    End Function

    Private Sub WriteResult(names As List(Of String), types As List(Of ColumnType), rows As List(Of Object()))
        _out.Write(CByte(&H81))
        _out.Write(CUShort(names.Count))
        For i = 0 To names.Count - 1
            _out.Write(0UI)
            ' Every column is reported as nullable, unlike SQL Server, which reports each column's
            ' real nullability.
            _out.Write(1US)
            Select Case types(i)
                Case ColumnType.Int : _out.Write(New Byte() {&H26, 4})
                Case ColumnType.BigInt : _out.Write(New Byte() {&H26, 8})
                Case ColumnType.Bit : _out.Write(New Byte() {&H68, 1})
                Case ColumnType.Float : _out.Write(New Byte() {&H6D, 8})
                Case ColumnType.DateTime : _out.Write(New Byte() {&H6F, 8})
                Case Else
                    _out.Write(CByte(&HE7))
                    _out.Write(If(types(i) = ColumnType.NVarChar, 8000US, &HFFFFUS))
                    _out.Write(Collation)
            End Select
            WriteBVarChar(_out, names(i))
        Next
        For Each row In rows
            _out.Write(CByte(&HD1))
            For i = 0 To names.Count - 1
                WriteValue(types(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(type As ColumnType, value As Object)
        Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If value Is DBNull.Value Then
            Select Case type
                Case ColumnType.NVarChar : _out.Write(&HFFFFUS)
                Case ColumnType.NVarCharMax : _out.Write(UInt64.MaxValue)
                Case Else : _out.Write(CByte(0))
            End Select
            Return
        End If
        Select Case type
            Case ColumnType.Int
                _out.Write(CByte(4))
                _out.Write(Convert.ToInt32(value, invariant))
            Case ColumnType.BigInt
                _out.Write(CByte(8))
                _out.Write(Convert.ToInt64(value, invariant))
            Case ColumnType.Bit
                _out.Write(New Byte() {1, If(Convert.ToBoolean(value, invariant), 1, 0)})
            Case ColumnType.Float
                _out.Write(CByte(8))
                _out.Write(Convert.ToDouble(value, invariant))
            Case ColumnType.DateTime
                Dim time As Date = Convert.ToDateTime(value, invariant)
                Dim days As Integer = (time.Date - BaseDate).Days
                ' The time of day in 1/300 seconds.
                Dim ticks As Long = CLng(Math.Round((time - time.Date).Ticks * 3 / 100000.0))
                If ticks >= 25920000 Then
                    days += 1
                    ticks = 0
                End If
                _out.Write(CByte(8))
                _out.Write(days)
                _out.Write(CUInt(ticks))
            Case Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, invariant))
                If type = ColumnType.NVarChar Then
                    _out.Write(CUShort(text.Length))
                Else
                    _out.Write(CULng(text.Length))
                    If text.Length > 0 Then _out.Write(CUInt(text.Length))
                End If
                _out.Write(text)
                If type = ColumnType.NVarCharMax Then _out.Write(0UI)
        End Select
    End Sub

    Private Sub WriteError(number As Integer, severity As Byte, message As String)
        WriteToken(&HAA, Sub(w)
                             w.Write(number)
                             w.Write(New Byte() {1, severity})
                             w.Write(CUShort(message.Length))
                             w.Write(Encoding.Unicode.GetBytes(message))
                             WriteBVarChar(w, "SQL Server stand-in")
                             WriteBVarChar(w, "")
                             w.Write(1)
                         End Sub)
    End Sub

    Private Sub WriteDone(token As Byte, status As UShort, command As UShort, count As Long)
        _out.Write(token)
        _out.Write(status)
        _out.Write(command)
        _out.Write(count)
    End Sub

    ''' <summary>
    ''' A token with its length before its body.
    ''' </summary>
    Private Sub WriteToken(token As Byte, body As Action(Of BinaryWriter))
        Dim content As New MemoryStream()
        body(New BinaryWriter(content))
        _out.Write(token)
        _out.Write(CUShort(content.Length))
        _out.Write(content.ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(writer As BinaryWriter, text As String)
        writer.Write(CByte(text.Length))
        writer.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class
