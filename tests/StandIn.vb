Imports Microsoft.Data.Sqlite

''' <summary>
''' The SQL Server stand-in on a free loopback port, with both databases made from its scripts in a
''' temp folder, and the program started against it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly _server As SqlServer.Server

    ''' <summary>
    ''' The GUID gives every instance its own folder, so tests never share database files.
    ''' </summary>
    Public ReadOnly Property Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "autostorereader-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        ' Both database files are created in Folder before the server starts. Rows opens them as
        ' the database name plus .db.
        Execute("CONCEPT", IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Concept.sql")))
        Execute("MGT", IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "MGT.sql")))
        ' Port comes from the server, so it is only usable once Start has run here.
        _server = New SqlServer.Server(0, Folder)
        _server.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _server.Port
        End Get
    End Property

    Public Function Run() As ProgramRun
        ' The program gets only CONCEPT in its connection string; MGT is reached through each
        ' configuration's own settings.
        Return ProgramRun.Start("-c", $"Server=127.0.0.1,{Port};Database=CONCEPT;User ID=sa;Password=sa")
    End Function

    ''' <summary>
    ''' Switches the plugin on and adds its settings for one configuration index.
    ''' </summary>
    Public Sub Configure(plugin As String, index As Integer, ParamArray settings As String())
        Setting($"AUTOSTOREREADER_WAREHOUSE_{plugin}", "", "1")
        ' Settings come as name/value pairs, so their count must be even.
        For i = 0 To settings.Length - 1 Step 2
            ' The index is formatted with two digits, so plugin Kardex, index 1 and name MAC give
            ' AUTOSTOREREADER_Kardex_01_MAC.
            Setting($"AUTOSTOREREADER_{plugin}_{index:00}_{settings(i)}", "", settings(i + 1))
        Next
    End Sub

    Public Sub Setting(key As String, user As String, value As String)
        Execute("CONCEPT", "INSERT OR REPLACE INTO SYS_CFG (KEYCF, CFUSR, CFVAL) VALUES ($key, $user, $value)", key, user, value)
    End Sub

    Public Function Setting(key As String, user As String) As String
        ' Returns Nothing when the key is missing and throws if more than one row matches.
        Return Rows("CONCEPT", "SELECT CFVAL FROM SYS_CFG WHERE KEYCF = $key AND CFUSR = $user", key, user).SingleOrDefault()
    End Function

    Public Sub Execute(database As String, sql As String, ParamArray values As Object())
        Rows(database, sql, values)
    End Sub

    ''' <summary>
    ''' Each row's values joined with "|". The values are bound in the order of their names' first
    ''' appearance.
    ''' </summary>
    Public Function Rows(database As String, sql As String, ParamArray values As Object()) As List(Of String)
        Dim result As New List(Of String)
        ' Pooling is off so the file is not held open after the connection is disposed, which lets
        ' Dispose delete Folder.
        Using connection As New SqliteConnection($"Data Source={IO.Path.Combine(Folder, database & ".db")};Pooling=False")
            connection.Open()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = sql
                ' Parameter names are collected in the order they first appear, and the i-th value
                ' binds to the i-th name. In Article's insert, $code, $class and $inserted take
                ' the three values, and the repeated $code reuses the first.
                Dim names = Text.RegularExpressions.Regex.Matches(sql, "\$\w+").Select(Function(m) m.Value).Distinct().ToList()
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue(names(i), values(i))
                Next
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' The invariant culture makes 2.5 print as "2.5" whatever the machine's
                        ' locale.
                        result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its folder is deleted.
        _server.Stop()
        Try
            IO.Directory.Delete(Folder, True)
        Catch ex As IO.IOException
        End Try
    End Sub
End Class
