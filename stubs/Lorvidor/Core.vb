' Stands in for the maker's Lorvidor.Core library, which can't be had: a small working
' replacement with only the members the program calls.
Namespace Lorvidor.Core.Environment
    Public NotInheritable Class CommandLine
        ''' <summary>
        ''' Splits a whole command line (program path first) into pairs: each token that starts with
        ''' the prefix is a key, and the token after it, unquoted, its value.
        ''' </summary>
        Public Shared Function Split(commandLine As String, prefix As Char) As Dictionary(Of String, String)
            Dim tokens As New List(Of String)
            For Each match As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(commandLine, "(?:""(?:\\.|[^""])*""|\S)+")
                ' 2n backslashes before a quote stand for n, 2n + 1 for n and a literal quote; other
                ' backslashes are literal.
                tokens.Add(Text.RegularExpressions.Regex.Replace(match.Value, "(\\*)""", Function(m) New String("\"c, m.Groups(1).Length \ 2) & If(m.Groups(1).Length Mod 2 = 1, """", "")))
            Next
            Dim pairs As New Dictionary(Of String, String)
            For i = 1 To tokens.Count - 1
                If tokens(i).StartsWith(prefix) Then pairs(tokens(i)) = If(i + 1 < tokens.Count, tokens(i + 1), "")
            Next
            Return pairs
        End Function
    End Class
End Namespace

Namespace Lorvidor.Core
    Public Module Extensions
        ''' <summary>
        ''' The first <paramref name="length"/> characters, or the whole string when shorter.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function Left(value As String, length As Integer) As String
            Return If(value.Length > length, value.Substring(0, length), value)
        End Function
    End Module
End Namespace

Namespace Lorvidor.Core.IO
    Public NotInheritable Class File
        ''' <summary>
        ''' Copies a file, trying again up to <paramref name="retries"/> times while it can't be read
        ''' yet. False when every try failed.
        ''' </summary>
        Public Shared Function Copy(log As Diagnostics.Log.Pool, source As String, destination As String, retries As Integer) As Boolean
            For attempt = 0 To retries
                Try
                    System.IO.File.Copy(source, destination, True)
                    Return True
                Catch ex As Exception
                    log.Warning(New Diagnostics.Log.Message("File copy failed").Append("source", source).Append("attempt", (attempt + 1).ToString()).Append("error", ex.Message))
                    If attempt < retries Then Threading.Thread.Sleep(200)
                End Try
            Next
            Return False
        End Function
    End Class
End Namespace

Namespace Lorvidor.Core.Settings.Objects.SqlClient
    Public Class Connection
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property ConnectionString As String

        ''' <summary>
        ''' Command timeout in seconds; 0 waits without limit.
        ''' </summary>
        Public Property Timeout As Integer
    End Class
End Namespace
