' Stands in for the maker's Lorvidor.Concept.Database library, which can't be had: a small working
' replacement with only the members the program calls.
Imports Lorvidor.Concept.Database.SqlBuilder
Imports Lorvidor.Database.SqlClient

Namespace Lorvidor.Concept.Database
    Public Class Helper
        Private ReadOnly _handler As Handler

        Public Sub New(handler As Handler)
            _handler = handler
        End Sub

        ''' <summary>
        ''' Updates the SYS_CFG row of the key and user, or inserts it, recording who changed it.
        ''' </summary>
        Public Sub SaveConfig(key As String, user As String, value As String, changedBy As String)
            Dim values As New Dictionary(Of String, Object) From {{"@KEYCF", key}, {"@CFUSR", user}, {"@CFVAL", value}, {"@USMDF", changedBy}, {"@DTMDF", DateTime.Now}}
            Upsert("UPDATE SYS_CFG SET CFVAL = @CFVAL, USMDF = @USMDF, DTMDF = @DTMDF WHERE KEYCF = @KEYCF AND CFUSR = @CFUSR",
                   "INSERT INTO SYS_CFG (KEYCF, CFUSR, CFVAL, USMDF, DTMDF) VALUES (@KEYCF, @CFUSR, @CFVAL, @USMDF, @DTMDF)", values)
        End Sub

        ''' <summary>
        ''' CFVAL of the key and user, or the default when there is none.
        ''' </summary>
        Public Function ReadConfig(key As String, user As String, [default] As String) As String
            Dim query As New Query(_handler)
            query.Sql.Append("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = @KEYCF AND CFUSR = @CFUSR")
            query.Parameters.Add("@KEYCF", key)
            query.Parameters.Add("@CFUSR", user)
            Dim value As Object = query.ExecuteScalar("")
            Return If(value Is Nothing OrElse value Is DBNull.Value, [default], value.ToString())
        End Function

        ''' <summary>
        ''' Stores the translated text of one field of one row, for a firm and a language.
        ''' </summary>
        Public Sub SetLanguageTextValue(firm As String, table As String, key As String, field As String, value As String, language As String)
            Dim values As New Dictionary(Of String, Object) From {{"@CDAZI", firm}, {"@TBNAM", table}, {"@TBKEY", key}, {"@FDNAM", field}, {"@CDLIN", language}, {"@LNTXT", value}}
            Upsert("UPDATE SYS_LNG SET LNTXT = @LNTXT WHERE CDAZI = @CDAZI AND TBNAM = @TBNAM AND TBKEY = @TBKEY AND FDNAM = @FDNAM AND CDLIN = @CDLIN",
                   "INSERT INTO SYS_LNG (CDAZI, TBNAM, TBKEY, FDNAM, CDLIN, LNTXT) VALUES (@CDAZI, @TBNAM, @TBKEY, @FDNAM, @CDLIN, @LNTXT)", values)
        End Sub

        Private Sub Upsert(update As String, insert As String, values As Dictionary(Of String, Object))
            For Each command As String In {update, insert}
                Dim query As New Query(_handler)
                query.Sql.Append(command)
                For Each value In values
                    query.Parameters.Add(value.Key, value.Value)
                Next
                If query.ExecuteNonQuery("") > 0 Then Return
            Next
        End Sub

        ''' <summary>
        ''' Puts the firm's table prefix where the default one stands; an empty firm leaves the SQL
        ''' as it is.
        ''' </summary>
        Public Shared Function ReplaceFirm(sql As String, firm As String, defaultFirm As String) As String
            Return ReplaceFirm(sql, firm, defaultFirm, "_")
        End Function

        Friend Shared Function ReplaceFirm(sql As String, firm As String, defaultFirm As String, separator As String) As String
            If String.IsNullOrEmpty(firm) Then Return sql
            Return Text.RegularExpressions.Regex.Replace(sql, "\b" & Text.RegularExpressions.Regex.Escape(defaultFirm & separator), firm & separator)
        End Function
    End Class
End Namespace

Namespace Lorvidor.Concept.Database.SqlBuilder
    ''' <summary>
    ''' SQL with parameters, run for a firm on the given connection, else on a new one.
    ''' </summary>
    Public Class Query
        Private Const DefaultFirm As String = "A01"
        Private ReadOnly _handler As Handler
        Private ReadOnly _connection As SqlConnection

        Public Sub New(handler As Handler, Optional connection As SqlConnection = Nothing)
            _handler = handler
            _connection = connection
        End Sub

        Public ReadOnly Property Sql As New Text.StringBuilder()
        Public ReadOnly Property Parameters As New Dictionary(Of String, Object)

        Public Function Execute(firm As String) As DataTable
            Return Run(firm, AddressOf _handler.FillDataTable)
        End Function

        Public Function ExecuteScalar(firm As String) As Object
            Return Run(firm, AddressOf _handler.ExecuteScalar)
        End Function

        Public Function ExecuteNonQuery(firm As String) As Integer
            Return Run(firm, AddressOf _handler.ExecuteNonQuery)
        End Function

        Private Function Run(Of T)(firm As String, action As Func(Of SqlCommand, T)) As T
            Dim connection As SqlConnection = _connection
            If connection Is Nothing Then
                connection = New SqlConnection(_handler.Connection.ConnectionString)
                connection.Open()
            End If
            Try
                Using cmd As New SqlCommand(Helper.ReplaceFirm(Sql.ToString(), firm, DefaultFirm), connection)
                    For Each parameter In Parameters
                        cmd.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                    Next
                    Return action(cmd)
                End Using
            Finally
                If _connection Is Nothing Then connection.Dispose()
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Columns and values of one row of a firm's table; the values go as parameters.
    ''' </summary>
    Public MustInherit Class Statement
        Protected ReadOnly _handler As Handler
        Protected ReadOnly _table As String

        Protected Sub New(table As String, handler As Handler, firm As String, defaultFirm As String, separator As String)
            _handler = handler
            _table = Helper.ReplaceFirm(table, firm, defaultFirm, separator)
        End Sub

        Public ReadOnly Property Columns As New Dictionary(Of String, Object)

        Protected Function Run(sql As String) As Integer
            Dim query As New Query(_handler)
            query.Sql.Append(sql)
            For Each column In Columns
                query.Parameters.Add("@" & column.Key, column.Value)
            Next
            Return query.ExecuteNonQuery("")
        End Function
    End Class

    Public Class Insert : Inherits Statement
        Public Sub New(table As String, handler As Handler, firm As String, defaultFirm As String, separator As String)
            MyBase.New(table, handler, firm, defaultFirm, separator)
        End Sub

        Public Function Execute() As Integer
            Return Run($"INSERT INTO {_table} ({String.Join(", ", Columns.Keys)}) VALUES ({String.Join(", ", Columns.Keys.Select(Function(name) "@" & name))})")
        End Function
    End Class

    Public Class Update : Inherits Statement
        Public Sub New(table As String, handler As Handler, firm As String, defaultFirm As String, separator As String)
            MyBase.New(table, handler, firm, defaultFirm, separator)
        End Sub

        ''' <summary>
        ''' The where clause is formatted from <paramref name="args"/>.
        ''' </summary>
        Public Function Execute(whereFormat As String, ParamArray args As Object()) As Integer
            Return Run($"UPDATE {_table} SET {String.Join(", ", Columns.Keys.Select(Function(name) $"{name} = @{name}"))} {String.Format(whereFormat, args)}")
        End Function
    End Class
End Namespace
