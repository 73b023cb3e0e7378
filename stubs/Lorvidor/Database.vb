' Stands in for the maker's Lorvidor.Database library, which can't be had: a small working
' replacement with only the members the program calls.
Imports Lorvidor.Core.Diagnostics.Log
Imports Lorvidor.Core.Settings.Objects.SqlClient

Namespace Lorvidor.Database.SqlClient
    ''' <summary>
    ''' Runs the commands the caller built, on the caller's open connection.
    ''' </summary>
    Public Class Handler
        Private ReadOnly _log As Pool

        Public Sub New(log As Pool, connection As Connection)
            _log = log
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Connection As Connection

        ''' <summary>
        ''' True rethrows a failed command; False logs it and returns Nothing.
        ''' </summary>
        Public Property RaiseError As Boolean

        Public Function ExecuteReader(cmd As SqlCommand) As SqlDataReader
            Return Run(cmd, Function() cmd.ExecuteReader())
        End Function

        Public Function ExecuteScalar(cmd As SqlCommand) As Object
            Return Run(cmd, Function() cmd.ExecuteScalar())
        End Function

        Public Function ExecuteNonQuery(cmd As SqlCommand) As Integer
            Return Run(cmd, Function() cmd.ExecuteNonQuery())
        End Function

        Public Function FillDataTable(cmd As SqlCommand) As DataTable
            Return Run(cmd, Function()
                                Dim table As New DataTable()
                                Using adapter As New SqlDataAdapter(cmd)
                                    adapter.Fill(table)
                                End Using
                                Return table
                            End Function)
        End Function

        Private Function Run(Of T)(cmd As SqlCommand, action As Func(Of T)) As T
            Try
                cmd.CommandTimeout = Connection.Timeout
                Return action()
            Catch ex As Exception
                _log.Error(New Message("SQL command failed").Append("command", cmd.CommandText), ex)
                If RaiseError Then Throw
                Return Nothing
            End Try
        End Function
    End Class

    Public Module SqlCommandExtensions
        ''' <summary>
        ''' Puts one parameter a value where <paramref name="name"/> stands in the command text
        ''' (@NAME0, @NAME1, …) and adds each.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Sub AddArrayParameters(cmd As SqlCommand, name As String, values As IEnumerable(Of String))
            Dim names As New List(Of String)
            For Each value In values
                names.Add(name & names.Count)
                cmd.Parameters.AddWithValue(names.Last(), value)
            Next
            cmd.CommandText = Text.RegularExpressions.Regex.Replace(cmd.CommandText, Text.RegularExpressions.Regex.Escape(name) & "(?!\w)", String.Join(", ", names))
        End Sub
    End Module
End Namespace
