' Stands in for Microsoft SQL Server, which can't be had here: it listens on 127.0.0.1 only, speaks
' the TDS protocol as System.Data.SqlClient uses it, and hands each statement to SQLite
' (Microsoft.Data.Sqlite), which does the real work. The database named at login is the SQLite file
' <data folder>/<name>.db; a stored procedure is SQL text kept in its table SQL_PROCEDURES.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Server
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _dataFolder As String

    Public Sub New(port As Integer, dataFolder As String)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _dataFolder = dataFolder
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim session As New Session(_listener.AcceptTcpClient(), _dataFolder)
                        Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
                        worker.Start()
                    Loop
                Catch ex As SocketException
                    ' Stopped.
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    ''' <summary>
    ''' dotnet run --project stubs/SqlServer -- --port 14330 --data DIR
    ''' </summary>
    Public Shared Sub Main(args As String())
        Dim port As Integer = 14330
        Dim dataFolder As String = "."
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--data" Then dataFolder = args(i + 1)
        Next
        Dim server As New Server(port, dataFolder)
        server.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{server.Port}, databases in {IO.Path.GetFullPath(dataFolder)}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Rewrites the T-SQL forms that SQLite lacks.
    ''' </summary>
    Friend Shared Function Translate(sql As String) As String
        Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Options)
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", Options)
        If top.Success Then Return $"SELECT {top.Groups(2).Value} LIMIT {top.Groups(1).Value}"
        ' DELETE alias FROM table alias INNER JOIN ... WHERE ...
        Dim join As Match = Regex.Match(sql, "^\s*DELETE\s+(\w+)\s+(FROM\s.*)$", Options)
        If join.Success Then
            Dim name As String = join.Groups(1).Value
            Dim table As String = Regex.Match(join.Groups(2).Value, $"(?:FROM|JOIN)\s+(\S+)\s+(?:AS\s+)?{name}\b", Options).Groups(1).Value
            Return $"DELETE FROM {table} WHERE rowid IN (SELECT {name}.rowid {join.Groups(2).Value})"
        End If
        ' DELETE table WHERE ...
        Return Regex.Replace(sql, "^(\s*DELETE)\s+(?!FROM\b)", "$1 FROM ", Options)
    End Function

    ''' <summary>
    ''' T-SQL LIKE: % and _ wildcards, [...] and [^...] character classes, an optional escape
    ''' character, case-insensitive as SQL Server's default collation is.
    ''' </summary>
    Friend Shared Function LikeMatch(pattern As String, value As String, escape As String) As Object
        If pattern Is Nothing OrElse value Is Nothing Then Return DBNull.Value
        Dim expression As New StringBuilder("^")
        Dim i As Integer = 0
        While i < pattern.Length
            Dim c As Char = pattern(i)
            Dim close As Integer = pattern.IndexOf("]"c, i + 1)
            If Not String.IsNullOrEmpty(escape) AndAlso c = escape(0) AndAlso i + 1 < pattern.Length Then
                i += 1
                expression.Append(Regex.Escape(pattern(i).ToString()))
            ElseIf c = "%"c Then
                expression.Append(".*")
            ElseIf c = "_"c Then
                expression.Append(".")
            ElseIf c = "["c AndAlso close > i + 1 Then
                expression.Append("[").Append(pattern.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("[", "\[")).Append("]")
                i = close
            Else
                expression.Append(Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        Return Regex.IsMatch(value, expression.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function
End Class
