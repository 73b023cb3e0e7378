' Entry point that builds a logging pool, reads the command line and stores the connection string,
' SQL handler and config helper in module-wide properties, then runs the plugin scheduler. The
' warehouse base class reads these shared properties, so they must be set before the scheduler
' constructs any plugin. Each failure class maps to its own process exit code: 2 for bad
' arguments, 3 for SQL errors and 1 for anything else, while a successful run exits with 0.
Imports Lorvidor.Core.Diagnostics
Imports Lorvidor.Core.Settings.Objects

Module Main

    Public Property SqlHandler As Lorvidor.Database.SqlClient.Handler
    Public Property ConceptHelper As Database.Helper
    Public Property ConnectionString As String = String.Empty
    Public Property Log As Log.Pool

    Private _logLevel As Log.Levels = Lorvidor.Core.Diagnostics.Log.Levels.NORMAL
    Private _pluginsScheduler As Scheduler

    <STAThread>
    Public Sub Main()
        Try
            ' Logging is built before parsing so that an invalid argument can still be reported
            ' through the catch blocks below.
            Dim consoleLog As New Log.ConsoleLog(_logLevel)
            Dim eventLog As New Log.EventLog("Lorvidor Concept AutoStoreReader", _logLevel)
            Log = New Log.Pool({eventLog, consoleLog})

            Dim pairs As Dictionary(Of String, String) = Core.Environment.CommandLine.Split(Environment.CommandLine, "-"c)
            For Each key In pairs.Keys
                Select Case key
                    Case "-", "-c"
                        ConnectionString = pairs(key)
                    Case "--log"
                        ' A non-numeric level makes CInt throw, which is not an ArgumentException,
                        ' so it ends in the generic handler with exit code 1.
                        _logLevel = CInt(pairs(key))
                        ' Both sinks are rebuilt because the level is passed only at construction.
                        consoleLog = New Log.ConsoleLog(_logLevel)
                        eventLog = New Log.EventLog("Lorvidor Concept AutoStoreReader", _logLevel)
                        Log = New Log.Pool({eventLog, consoleLog})
                    Case Else
                        Throw New ArgumentException("Unknown command line argument", key)
                End Select
            Next

            If ConnectionString.Length = 0 Then
                Throw New ArgumentException("No connection string specified", "-c")
            End If

            Dim connection As New SqlClient.Connection(ConnectionString) With {.Timeout = 0}

            SqlHandler = New Lorvidor.Database.SqlClient.Handler(Log, connection) With {.RaiseError = True}
            ConceptHelper = New Database.Helper(SqlHandler)

            _pluginsScheduler = New Scheduler()
            ' With no warehouses the method logs a warning and returns without calling
            ' Environment.Exit.
            If _pluginsScheduler.Warehouses.Count = 0 Then
                Log.Warning(New Log.Message(Reflection.Assembly.GetExecutingAssembly().GetName().Name + " starting aborted"))
            Else
                _pluginsScheduler.Execute()
                Environment.Exit(0)
            End If
        Catch ae As ArgumentException
            Log.Error(New Log.Message("Argument exception!"), ae)
            Environment.Exit(2)
        Catch sqlEx As System.Data.SqlClient.SqlException
            Log.Error(New Log.Message("SQL exception!"), sqlEx)
            Environment.Exit(3)
        Catch ex As Exception
            Log.Error(New Log.Message("Unhandled exception!"), ex)
            Environment.Exit(1)
        End Try
    End Sub
End Module
