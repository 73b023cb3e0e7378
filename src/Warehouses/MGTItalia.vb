' Synchronizes article and stock data between the main database and an external
' automated-warehouse SQL Server database, using up to 99 numbered configuration slots. The
' constructor reads the slots in order, logs each one, checks its required keys and stores a
' pass/fail result per index in _configurationCheck. It also reads a license customer code from
' the main database. Execute then walks the same slots, skips failed ones, and runs the read
' and/or write routine each slot enables, choosing the _RENRATIX pair or the standard pair by that
' license code. The read routine uses TMP_CPT_SYN in the warehouse database to remember the last
' quantity synced per article, so each run only posts stock movements for what changed or
' disappeared.
Imports Lorvidor.Concept.MultiCompany.DBf
Imports Lorvidor.Core
Imports Lorvidor.Core.Diagnostics.Log
Imports Lorvidor.Database.SqlClient

Namespace Warehouses
    ''' <summary>
    ''' Warehouse plugin whose settings are all read through Item(index, key, default), which
    ''' returns the given default when a key is not set for that slot.
    ''' </summary>
    Public Class MGTItalia
        Inherits Warehouse

        ''' <summary>
        ''' Shown in log messages only; it is not used as a configuration key.
        ''' </summary>
        Private Const WarehouseName As String = "MGT Italia"

        ''' <summary>
        ''' Slots must be contiguous from 1. The loop stops at the first index whose AZI is empty,
        ''' so if slot 2 is blank a filled slot 3 is never read. Each slot that is read gets exactly
        ''' one _configurationCheck entry, and Execute relies on that.
        ''' </summary>
        Public Sub New(ByVal name As String)
            MyBase.New(name)
            ' The index is logged with the "00" format, so slots run 01 to 99.
            For configurationIndex As Integer = 1 To 99
                ' A non-empty firm code is what makes a slot exist at all. The else branch below
                ' ends the scan.
                If Me.Item(configurationIndex, "AZI", "").Length > 0 Then

                    ' INIT LOG STATUS
                    Log.Information(New Message(String.Format("{0} Warehouse Plugin Configuration", WarehouseName)).
                                            Append("warehouse plugin prefix", PluginPrefix).
                                            Append("configuration index", configurationIndex.ToString("00")).
                                            Append("firm (AZI)", Me.Item(configurationIndex, "AZI", "")).
                                            Append("machine (MAC)", Me.Item(configurationIndex, "MAC", "")).
                                            Append("store (MAG)", Me.Item(configurationIndex, "MAG", "")).
                                            Append("write enable (WRITE)", Me.Item(configurationIndex, "WRITE", "0")).
                                            Append("read enable (READ)", Me.Item(configurationIndex, "READ", "0")).
                                            Append("stock movement cause get (CAU_GET)", Me.Item(configurationIndex, "CAU_GET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_PRELIEVO", Me.Item(configurationIndex, "AZI", ""), ""))).
                                            Append("stock movement cause let (CAU_LET)", Me.Item(configurationIndex, "CAU_LET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_VERSAMENTO", Me.Item(configurationIndex, "AZI", ""), ""))).
                                            Append("mgt database server name (SERVERNAME)", Me.Item(configurationIndex, "SERVERNAME", "")).
                                            Append("mgt database name (DATABASENAME)", Me.Item(configurationIndex, "DATABASENAME", "")).
                                            Append("mgt user name (USERNAME)", Me.Item(configurationIndex, "USERNAME", "")).
                                            Append("mgt use network credential (NETWORKCREDENTIAL)", Me.Item(configurationIndex, "NETWORKCREDENTIAL", "0")))

                    ' INIT CHECK CFG VALIDITY
                    Dim configurationAlert As Boolean = False


                    ' FIRM
                    If Me.Item(configurationIndex, "AZI", "").Length = 0 Then
                        ' Each failed check only logs and raises the flag. Every check runs, so
                        ' one pass reports all missing keys of the slot.
                        Log.Alert(New Message("Firm not configured.").
                                           Append("parameter", "AZI"))
                        configurationAlert = True
                    End If

                    ' MACHINE
                    If Me.Item(configurationIndex, "MAC", "").Length = 0 Then
                        ' MAC is also used by Execute to build the last-sync config key,
                        ' MACHINELINK_LASTSYNC_ plus MAC.
                        Log.Alert(New Message("Warehouse machine not configured.").
                                           Append("parameter", "MAC"))
                        configurationAlert = True
                    End If

                    ' STORE
                    If Me.Item(configurationIndex, "MAG", "").Length = 0 Then
                        ' MAG is the store code for every stock balance lookup and stock movement
                        ' in the read routine.
                        Log.Alert(New Message("Store not configured.").
                                           Append("parameter", "MAG"))
                        configurationAlert = True
                    End If

                    ' CAU_GET
                    If Me.Item(configurationIndex, "CAU_GET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_PRELIEVO", Me.Item(configurationIndex, "AZI", ""), "")).Length = 0 Then
                        ' The slot's CAU_GET falls back to the firm-level
                        ' STORE_ARTIC_CAU_MAG_PRELIEVO setting. The alert fires only when both are
                        ' empty. The read routine resolves the cause the same way when it posts a
                        ' take-out movement.
                        Log.Alert(New Message("Stock movement cause get not configured.").
                                           Append("parameter", "CAU_GET").
                                           Append("parameter", "STORE_ARTIC_CAU_MAG_PRELIEVO"))
                        configurationAlert = True
                    End If

                    ' CAU_LET
                    If Me.Item(configurationIndex, "CAU_LET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_VERSAMENTO", Me.Item(configurationIndex, "AZI", ""), "")).Length = 0 Then
                        ' Same fallback as CAU_GET, using STORE_ARTIC_CAU_MAG_VERSAMENTO. This
                        ' cause is used for put-in movements.
                        Log.Alert(New Message("Stock movement cause let not configured.").
                                           Append("parameter", "CAU_LET").
                                           Append("parameter", "STORE_ARTIC_CAU_MAG_VERSAMENTO"))
                        configurationAlert = True
                    End If

                    ' SAVE CFG VALIDITY INFO
                    If configurationAlert Then
                        ' False keeps the slot known but unusable. Execute logs it and moves on to
                        ' the next slot without stopping.
                        _configurationCheck.Add(configurationIndex, False)
                    Else
                        _configurationCheck.Add(configurationIndex, True)
                    End If

                Else
                    ' Ends the scan at the first gap, as described on the constructor.
                    Exit For
                End If

            Next

            ' This ORs all stored results together, so one valid slot is enough to avoid the
            ' alert. If no slot was found, the dictionary is empty and the alert also fires. The
            ' constructor carries on either way.
            Dim foundConfigValidity As Boolean = False
            For Each keyValuePair As KeyValuePair(Of Integer, Boolean) In _configurationCheck
                foundConfigValidity = foundConfigValidity Or keyValuePair.Value
            Next
            If Not foundConfigValidity Then
                Log.Alert(New Message("No valid configuration found!").
                                      Append("warehouse", WarehouseName))
            End If

            ' The license code is read from the main database after validation. It is stored for
            ' Execute, which compares it to choose the _RENRATIX routines.
            Using connection As New SqlClient.SqlConnection(Main.ConnectionString)
                connection.Open()

                Using command As New SqlClient.SqlCommand("SELECT LIAZE FROM SYS_LIC WHERE LICOD = @LICOD", connection)
                    command.Parameters.AddWithValue("@LICOD", "CPT")
                    ' The scalar is converted with ToString, so a stored numeric code is compared
                    ' as text in Execute.
                    _licenseCustomerCode = Main.SqlHandler.ExecuteScalar(command).ToString()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Slots are processed in index order, and for each slot the read routine runs before the
        ''' write routine.
        ''' </summary>
        Public Overrides Sub Execute()
            Try
                ' The whole loop is inside one Try, so an exception in one slot ends processing of
                ' all later slots for this run.
                For configurationIndex As Integer = 1 To 99

                    Dim configurationValid As Boolean = False
                    ' A missing key means the loop has passed the last contiguous slot found by
                    ' the constructor. At index 1 that means no slot exists, which is the only
                    ' case that gets its own alert.
                    If Not _configurationCheck.TryGetValue(configurationIndex, configurationValid) Then
                        If configurationIndex = 1 Then ' CHECK IF ANY CFG AVAILABLE
                            Log.Alert(New Message(String.Format("{0} warehouse plugin execution is not allowed. No configurations found.", WarehouseName)).
                                          Append("warehouse plugin prefix", PluginPrefix))
                        End If
                        Exit For
                    End If

                    ' Invalid slots are skipped but not treated as the end of the list, so later
                    ' valid slots still run.
                    If Not configurationValid Then
                        Log.Alert(New Message(String.Format("{0} warehouse plugin execution is not allowed for configuration issues.", WarehouseName)).
                                      Append("warehouse plugin prefix", PluginPrefix).
                                      Append("configuration index", configurationIndex.ToString("00")))
                    Else

                        ' Starts True and is ANDed with each routine's result, so one False turns
                        ' it off. Below, READ and WRITE are parsed with Convert.ToInt32: "0" is
                        ' off and any other integer is on. A non-integer value throws, and the
                        ' outer Catch then stops the whole run.
                        Dim syncExecuted As Boolean = True

                        ' READ FROM AUTOMATED WAREHOUSE
                        If Convert.ToBoolean(Convert.ToInt32(Me.Item(configurationIndex, "READ", "0"))) Then
                            ' Only the customer code compared here runs the _RENRATIX routines;
                            ' every other code runs the standard ones.
                            If _licenseCustomerCode = "000885" Then
                                syncExecuted = syncExecuted And ReadFromAutomatedWarehouse_RENRATIX(configurationIndex)
                            Else
                                syncExecuted = syncExecuted And ReadFromAutomatedWarehouse(configurationIndex)
                            End If
                        End If

                        ' WRITE TO AUTOMATED WAREHOUSE
                        If Convert.ToBoolean(Convert.ToInt32(Me.Item(configurationIndex, "WRITE", "0"))) Then
                            ' The same license comparison as for reading picks the write routine.
                            If _licenseCustomerCode = "000885" Then
                                syncExecuted = syncExecuted And WriteToAutomatedWarehouse_RENRATIX(configurationIndex)
                            Else
                                syncExecuted = syncExecuted And WriteToAutomatedWarehouse(configurationIndex)
                            End If
                        End If

                        ' MARK CYCLE EXECUTION
                        Main.ConceptHelper.SaveConfig(String.Concat("MACHINELINK_LASTSYNC_", Me.Item(configurationIndex, "MAC", "")),
                                            Me.Item(configurationIndex, "AZI", ""),
                                            DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"),
                                            Name)
                        ' The last-sync timestamp above is saved even when a routine returned
                        ' False. Only this information log depends on syncExecuted.
                        If syncExecuted Then
                            Log.Information(New Message(String.Format("{0} warehouse plugin executed.", WarehouseName)).
                                            Append("configuration index", configurationIndex.ToString("00")))
                        End If
                    End If

                Next
            Catch ex As Exception
                ' Logged once for the run. The exception is not rethrown, so the caller sees
                ' Execute return normally.
                Log.Error(New Message(String.Format("Error executing {0} plugin", WarehouseName)), ex)
            End Try
        End Sub

        ''' <summary>
        ''' Filled only in the constructor and only read in Execute. Keys form the contiguous range
        ''' 1..n of slots that have a firm code.
        ''' </summary>
        Private ReadOnly _configurationCheck As New Dictionary(Of Integer, Boolean)
        ''' <summary>
        ''' ReadOnly still allows the assignment made inside the constructor.
        ''' </summary>
        Private ReadOnly _licenseCustomerCode As String = ""

#Region "Standard - hourly execution"

        Private Function WriteToAutomatedWarehouse(ByVal configurationIndex As Integer) As Boolean
            Try
                'NON USATA
                Return True

            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on writing to automated warehouse", WarehouseName)), ex)
                Return False
            End Try

        End Function

        Private Function ReadFromAutomatedWarehouse(ByVal configurationIndex As Integer) As Boolean
            Try
                'NON USATA
                Return True

            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on reading from automated warehouse", WarehouseName)), ex)
                Return False
            End Try
        End Function

#End Region

#Region "Custom features"

        ''' <summary>
        ''' Pushes articles changed since the slot's LASTWRITE mark into the warehouse's GOODS_ITEM
        ''' table. It inserts a row or updates prices per article code and barcode, and only then
        ''' moves LASTWRITE forward. Returns True when there was nothing to send, and False on any
        ''' failure so Execute can report it.
        ''' </summary>
        Private Function WriteToAutomatedWarehouse_RENRATIX(ByVal configurationIndex As Integer) As Boolean
            Try
                Log.Debug(New Message("WriteToAutomatedWarehouse_RENRATIX - START"))
                ' The time is taken before the query runs. An article changed while this run is in
                ' progress gets a DTMDF later than the saved mark, so the next run picks it up
                ' instead of losing it.
                Dim syncTime = Now
                Dim lastWrite As New Date(0)
                ' LASTWRITE holds DateTime ticks written at the end of this routine. New
                ' Date(ticks) rebuilds the exact saved moment.
                If Me.Item(configurationIndex, "LASTWRITE", "").Trim.Length > 0 Then
                    lastWrite = New Date(Convert.ToInt64(Me.Item(configurationIndex, "LASTWRITE", "")))
                Else
                    ' With no saved mark, every article modified after 1 January 2000 is eligible.
                    lastWrite = New Date(2000, 1, 1)
                End If
                ' Counts both inserts and updates. It only decides whether the end log is
                ' information or debug.
                Dim syncRes = 0

                ' Runs on the main database. The firm code passed to Execute is what Query
                ' receives alongside the A01_ table names.
                Dim q As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler)
                q.Sql.AppendLine("SELECT ART.CDART, COD.CDCOD, COD.CODES, ART.ARCOS, ART.ARPRZ FROM A01_ART_ICO ART")
                q.Sql.AppendLine("INNER JOIN A01_ART_COD COD ON ART.CDART = COD.CDART")
                q.Sql.AppendLine("WHERE ARMAA = @ARMAA")
                q.Sql.AppendLine("AND   COTIP = @COTIP")
                q.Sql.AppendLine("AND   COTPC = @COTPC")
                ' The trailing % in the parameter makes this exclude codes whose description
                ' starts with that text.
                q.Sql.AppendLine("AND   CODES NOT LIKE @CODES")
                ' Strictly later than the mark, so a change stamped exactly at the saved moment is
                ' not sent again.
                q.Sql.AppendLine("AND   ART.DTMDF > @DTMDF")
                q.Parameters.Add("@ARMAA", "S")
                q.Parameters.Add("@COTIP", "I")
                q.Parameters.Add("@COTPC", "PER")
                q.Parameters.Add("@CODES", "Variazione codice articolo%")
                q.Parameters.Add("@DTMDF", lastWrite)
                ' Each result row is one article/code pair. An article with several matching code
                ' rows produces several GOODS_ITEM writes.
                Dim dt = q.Execute(Me.Item(configurationIndex, "AZI", ""))

                ' The warehouse connection is only opened, and LASTWRITE only advanced, when there
                ' are rows to send. An empty run leaves the mark unchanged.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim scsb As New SqlClient.SqlConnectionStringBuilder()
                    scsb.DataSource = Me.Item(configurationIndex, "SERVERNAME", "")
                    ' NETWORKCREDENTIAL "1" selects Windows authentication. USERNAME and PASSWORD
                    ' are still put into the builder.
                    scsb.IntegratedSecurity = Convert.ToBoolean(Convert.ToInt32(Me.Item(configurationIndex, "NETWORKCREDENTIAL", "0")))
                    scsb.InitialCatalog = Me.Item(configurationIndex, "DATABASENAME", "")
                    scsb.UserID = Me.Item(configurationIndex, "USERNAME", "")
                    scsb.Password = Me.Item(configurationIndex, "PASSWORD", "")

                    Using connection As New SqlClient.SqlConnection(scsb.ConnectionString)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            Log.Error(New Message("Error on connecting to MGT Italia warehouse Database. Write to automated warehouse not executed.").
                                          Append("configuration index", configurationIndex.ToString("00")), ex)
                            ' Returning here skips the LASTWRITE update, so the same articles are
                            ' selected again next cycle.
                            Return False
                        End Try

                        ' All rows share the one open warehouse connection.
                        For Each r As DataRow In dt.Rows

                            ' Passing the warehouse connection makes this query, and the insert
                            ' and update below, run against the warehouse database rather than the
                            ' main one.
                            Dim q1 As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler, connection)
                            q1.Sql.AppendLine("SELECT COUNT(*) FROM GOODS_ITEM")
                            q1.Sql.AppendLine("WHERE [Art Info Supplier] = @CDART")
                            q1.Sql.AppendLine("AND   Barcode = @CDCOD")
                            q1.Sql.AppendLine("AND   bSync = @BSYNC")
                            q1.Parameters.Add("@CDART", r("CDART"))
                            q1.Parameters.Add("@CDCOD", r("CDCOD"))
                            q1.Parameters.Add("@BSYNC", False)

                            ' The count only includes rows still flagged bSync False.
                            Dim res = q1.ExecuteScalar(Me.Item(configurationIndex, "AZI", ""))

                            ' Example: if the only existing row for an article and barcode has
                            ' bSync True, the count is 0, so a new unsynced row is inserted rather
                            ' than the synced one being changed. With one or more unsynced rows,
                            ' all of them get the new prices.
                            If res Is Nothing OrElse Convert.ToInt32(res) = 0 Then
                                Dim q2 As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler, connection)
                                q2.Sql.AppendLine("INSERT INTO GOODS_ITEM ([Art Info Supplier], [Art Name Title], Barcode, Price, SellPrice, bSync) VALUES (@CDART, @CODES, @CDCOD, @ARCOS, @ARPRZ, @BSYNC)")

                                q2.Parameters.Add("@CDART", r("CDART"))
                                q2.Parameters.Add("@CODES", r("CODES"))
                                q2.Parameters.Add("@CDCOD", r("CDCOD"))
                                q2.Parameters.Add("@ARCOS", r("ARCOS"))
                                q2.Parameters.Add("@ARPRZ", r("ARPRZ"))
                                q2.Parameters.Add("@BSYNC", False)

                                q2.ExecuteNonQuery("")

                                ' Inserted rows carry code, description, both prices and bSync
                                ' False.
                                syncRes += 1
                            Else
                                ' Only prices are refreshed. The description of an existing
                                ' unsynced row is left as it was.
                                Dim q3 As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler, connection)
                                q3.Sql.AppendLine("UPDATE GOODS_ITEM SET Price = @ARCOS, SellPrice = @ARPRZ WHERE [Art Info Supplier] = @CDART AND Barcode = @CDCOD AND bSync = @BSYNC")

                                q3.Parameters.Add("@CDART", r("CDART"))
                                q3.Parameters.Add("@CDCOD", r("CDCOD"))
                                q3.Parameters.Add("@ARCOS", r("ARCOS"))
                                q3.Parameters.Add("@ARPRZ", r("ARPRZ"))
                                q3.Parameters.Add("@BSYNC", False)

                                q3.ExecuteNonQuery("")

                                ' An update is counted even when the row's prices did not change.
                                syncRes += 1
                            End If

                        Next
                    End Using

                    ' The mark moves only after every row has been written. If an exception
                    ' interrupts the loop, the outer Catch returns False with the mark unchanged,
                    ' and already-written rows take the update branch next time.
                    UpdateConfig(configurationIndex, "LASTWRITE", syncTime.Ticks.ToString())
                End If

                ' The information log is used only when something was written.
                If syncRes > 0 Then
                    Log.Information(New Message("WriteToAutomatedWarehouse_RENRATIX executed").
                                      Append("art updated", syncRes.ToString()))
                Else
                    Log.Debug(New Message("WriteToAutomatedWarehouse_RENRATIX executed"))
                End If

                ' A normal finish returns True even when no rows were eligible.
                Return True

            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on writing to automated warehouse", WarehouseName)), ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs in two phases against the warehouse's location report. Phase 1 takes report rows
        ''' that are new or whose quantity differs from TMP_CPT_SYN. It creates missing articles,
        ''' posts a movement that brings book stock in store MAG to the report quantity, and records
        ''' that quantity in TMP_CPT_SYN. Phase 2 takes TMP_CPT_SYN entries no longer in the report,
        ''' brings their book stock to zero and deletes the entries. A connection failure returns
        ''' False partway through, and work already done is kept.
        ''' </summary>
        Private Function ReadFromAutomatedWarehouse_RENRATIX(ByVal configurationIndex As Integer) As Boolean
            Try
                Log.Debug(New Message("ReadFromAutomatedWarehouse_RENRATIX - START"))
                ' syncArtRes counts new articles and syncWareRes counts stock movements that were
                ' posted. They only decide the log level at the end.
                Dim syncArtRes = 0
                Dim syncWareRes = 0

                ' The same table variable holds the phase 1 result and then the phase 2 result.
                Dim dt As DataTable

                ' This one builder supplies the connection string for all four warehouse
                ' connections opened below, the steps numbered 1 to 4 in the error logs.
                Dim scsb As New SqlClient.SqlConnectionStringBuilder()
                scsb.DataSource = Me.Item(configurationIndex, "SERVERNAME", "")
                scsb.IntegratedSecurity = Convert.ToBoolean(Convert.ToInt32(Me.Item(configurationIndex, "NETWORKCREDENTIAL", "0")))
                scsb.InitialCatalog = Me.Item(configurationIndex, "DATABASENAME", "")
                scsb.UserID = Me.Item(configurationIndex, "USERNAME", "")
                scsb.Password = Me.Item(configurationIndex, "PASSWORD", "")
                ' The connection is closed right after loading the report. Later TMP_CPT_SYN
                ' writes open their own connections.
                Using connection As New SqlClient.SqlConnection(scsb.ConnectionString)
                    Try
                        connection.Open()
                    Catch ex As Exception
                        Log.Error(New Message("Error on connecting to MGT Italia warehouse Database. Read from automated warehouse not executed.").
                                          Append("step", "1").
                                          Append("configuration index", configurationIndex.ToString("00")), ex)
                        ' Nothing has been changed yet at step 1, so this failure has no side
                        ' effects.
                        Return False
                    End Try

                    Dim query1 As New Text.StringBuilder()
                    query1.AppendLine("SELECT MAG.*,")
                    ' INSYN is 1 when the article already has a TMP_CPT_SYN record. It later
                    ' chooses between UPDATE and INSERT on that table.
                    query1.AppendLine("CASE WHEN ISNULL(SYN.MAART, '') = '' THEN 0 ELSE 1 END INSYN")
                    query1.AppendLine("FROM ['All_locations_report'] MAG")
                    query1.AppendLine("LEFT OUTER JOIN TMP_CPT_SYN SYN ON MAG.[Customer Product] = SYN.MAART")
                    ' Comparing against an empty string drops rows with an empty or NULL product
                    ' code.
                    query1.AppendLine("WHERE [Customer Product] > ''")
                    ' The second term is needed because for an article with no sync record MAGIA
                    ' is NULL, so the inequality alone never matches. Example: report 12 and MAGIA
                    ' 12 is skipped, report 12 and MAGIA 10 is selected, and a new article is
                    ' always selected.
                    query1.AppendLine("AND   ([Quantity (pieces)] <> MAGIA OR ISNULL(SYN.MAART, '') = '')")
                    Using command As New SqlClient.SqlCommand(query1.ToString(), connection)
                        ' The full change set is loaded into memory before any row is processed.
                        dt = Main.SqlHandler.FillDataTable(command)
                    End Using
                End Using

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    ' Each report row gets its own main-database connection, which is closed at
                    ' the end of the row.
                    For Each r As DataRow In dt.Rows
                        Dim cdart As String = String.Empty

                        ' ART_ICO
                        Using connection As New SqlClient.SqlConnection(Main.ConnectionString)
                            ' This connection is used for the article lookup and for the
                            ' stock-movement procedure.
                            connection.Open()

                            ' ReplaceFirm turns the A01 prefix into the slot's firm table prefix.
                            ' The same convention shows up below as the firm code followed by
                            ' _ART_ICO.
                            Using command As New SqlClient.SqlCommand(Concept.Database.Helper.ReplaceFirm("SELECT CDART FROM A01_ART_ICO WHERE CDART = @CDART", Me.Item(configurationIndex, "AZI", ""), "A01"), connection)
                                command.Parameters.AddWithValue("@CDART", r("Customer Product"))
                                ' If() maps a missing row to an empty string, and an empty result
                                ' means the article must be created.
                                cdart = If(Main.SqlHandler.ExecuteScalar(command), "").ToString()
                            End Using

                            ' INSERT ART_ICO 
                            If cdart.Length = 0 Then
                                ' The new article record uses fixed values: NR units with factors
                                ' of 1, ARMAA "S", and the firm passed in with the A01 prefix to
                                ' replace.
                                Dim articleInsert As Lorvidor.Concept.Database.SqlBuilder.Insert = New Lorvidor.Concept.Database.SqlBuilder.Insert("A01_ART_ICO", Main.SqlHandler, Me.Item(configurationIndex, "AZI", ""), "A01", "_")
                                ' The code is trimmed and cut to 50 characters. The supplier link
                                ' and code rows below use the same trimmed, truncated value.
                                articleInsert.Columns.Add("CDART", r("Customer Product").ToString.Trim().Left(50))
                                articleInsert.Columns.Add("USINS", Name)
                                articleInsert.Columns.Add("DTINS", DateTime.Now)
                                articleInsert.Columns.Add("ARANN", False)
                                articleInsert.Columns.Add("ARINV", DateTime.Now)
                                articleInsert.Columns.Add("ARDES", r("Customer Description").ToString.Trim().Left(100))
                                ' ARCDR joins code and description, for example "A1 - Bolt", cut
                                ' to 100 characters.
                                articleInsert.Columns.Add("ARCDR", $"{r("Customer Product").ToString.Trim()} - {r("Customer Description").ToString.Trim()}".Left(100))
                                articleInsert.Columns.Add("ARSD2", True)
                                articleInsert.Columns.Add("ARCLA", "CM")
                                articleInsert.Columns.Add("ARUMS", "NR")
                                articleInsert.Columns.Add("ARUM2", "NR")
                                articleInsert.Columns.Add("ARUMP", "NR")
                                articleInsert.Columns.Add("ARCOE", 1)
                                articleInsert.Columns.Add("ARCOP", 1)
                                articleInsert.Columns.Add("ARMAG", 1)
                                articleInsert.Columns.Add("ARMAA", "S")
                                articleInsert.Columns.Add("ARTPG", "CO")
                                articleInsert.Columns.Add("ARIVA", "022")
                                articleInsert.Execute()

                                ' Counted as soon as the article insert succeeds, before the
                                ' supplier link and code rows are added.
                                syncArtRes += 1

                                ' SET TRANSLATED DESCRIPTION
                                Main.ConceptHelper.SetLanguageTextValue(Me.Item(configurationIndex, "AZI", ""), $"{Me.Item(configurationIndex, "AZI", "")}_ART_ICO", r("Customer Product").ToString.Trim().Left(50), "ARDES", r("Customer Description").ToString.Trim().Left(100), "")
                                Main.ConceptHelper.SetLanguageTextValue(Me.Item(configurationIndex, "AZI", ""), $"{Me.Item(configurationIndex, "AZI", "")}_ART_ICO", r("Customer Product").ToString.Trim().Left(50), "ARDEC", r("Customer Description").ToString(), "")

                                ' INSERT ART_FOR 
                                If r("Supplier").ToString.Trim.Length > 0 Then
                                    Dim q As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler)
                                    ' This takes the first contact whose CORAS starts with the
                                    ' supplier name. There is no ORDER BY, so when several
                                    ' contacts match, the server decides which one is returned.
                                    q.Sql.AppendLine("SELECT TOP 1 CDCON FROM A01_CON_TRO")
                                    q.Sql.AppendLine("WHERE CORAS LIKE @CORAS")
                                    q.Parameters.Add("@CORAS", $"{r("Supplier").ToString.Trim()}%")

                                    Dim con As String = If(q.ExecuteScalar(Me.Item(configurationIndex, "AZI", "")), "").ToString

                                    ' When no contact matches, no supplier link is written and no
                                    ' warning is logged.
                                    If con.Length > 0 Then
                                        Dim supplierInsert As Lorvidor.Concept.Database.SqlBuilder.Insert = New Lorvidor.Concept.Database.SqlBuilder.Insert("A01_ART_FOR", Main.SqlHandler, Me.Item(configurationIndex, "AZI", ""), "A01", "_")
                                        supplierInsert.Columns.Add("CDART", r("Customer Product").ToString.Trim().Left(50))
                                        supplierInsert.Columns.Add("CDCON", con)
                                        supplierInsert.Columns.Add("USINS", Name)
                                        supplierInsert.Columns.Add("DTINS", DateTime.Now)
                                        supplierInsert.Columns.Add("AFABI", True)
                                        supplierInsert.Execute()
                                    End If
                                End If

                                ' INSERT CODES
                                Dim codeInsert As Lorvidor.Concept.Database.SqlBuilder.Insert = New Lorvidor.Concept.Database.SqlBuilder.Insert("A01_ART_COD", Main.SqlHandler, Me.Item(configurationIndex, "AZI", ""), "A01", "_")
                                ' The barcode comes from "Product info", and COTIP "I" with COTPC
                                ' "PER" are the same values the write routine filters on.
                                codeInsert.Columns.Add("CDART", r("Customer Product").ToString.Trim().Left(50))
                                codeInsert.Columns.Add("CDCOD", r("Product info").ToString.Trim().Left(50))
                                codeInsert.Columns.Add("USINS", Name)
                                codeInsert.Columns.Add("DTINS", DateTime.Now)
                                codeInsert.Columns.Add("COTIP", "I")
                                codeInsert.Columns.Add("COTPC", "PER")
                                codeInsert.Columns.Add("COCON", "")
                                codeInsert.Columns.Add("CODES", r("Customer Description").ToString.Trim().Left(100))
                                codeInsert.Execute()
                            End If

                            'Check Art Sal Quantity
                            Dim syncRes As Boolean = False
                            ' Reads the book stock SAGIA for the article in the slot's store, with
                            ' type M and SQLAV -1.
                            Dim q_art As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler)
                            q_art.Sql.AppendLine("SELECT SAGIA")
                            q_art.Sql.AppendLine("FROM   A01_ART_SAL")
                            q_art.Sql.AppendLine("WHERE  CDART = @CDART")
                            q_art.Sql.AppendLine("AND    TPMAG = @TPMAG")
                            q_art.Sql.AppendLine("AND    CDMAG = @CDMAG")
                            q_art.Sql.AppendLine("AND    SQLAV = @SQLAV")
                            q_art.Parameters.Add("@CDART", r("Customer Product"))
                            q_art.Parameters.Add("@TPMAG", "M")
                            q_art.Parameters.Add("@CDMAG", Me.Item(configurationIndex, "MAG", ""))
                            q_art.Parameters.Add("@SQLAV", -1)

                            ' The firm code passed here tells Query which firm's A01_ART_SAL table
                            ' to read.
                            Dim salQta As Object = q_art.ExecuteScalar(Me.Item(configurationIndex, "AZI", ""))
                            ' A missing balance row or a NULL balance counts as 0, so a brand-new
                            ' article is treated as having no stock.
                            Dim iniQta As Double = DirectCast(If(salQta IsNot Nothing AndAlso salQta IsNot DBNull.Value, salQta, 0R), Double)
                            ' A movement is posted only when book stock and the report quantity
                            ' differ.
                            If iniQta <> Convert.ToDouble(r("Quantity (pieces)")) Then

                                ' The procedure name is the firm code followed by
                                ' _XSP_MOV_MAG_NEW. It runs on the main-database connection of
                                ' this row.
                                Using command As New SqlClient.SqlCommand(Me.Item(configurationIndex, "AZI", "") & "_XSP_MOV_MAG_NEW", connection)
                                    command.CommandType = CommandType.StoredProcedure
                                    command.Parameters.AddWithValue("@MMDAT", DateTime.Now)
                                    command.Parameters.AddWithValue("@MMINV", False)
                                    command.Parameters.AddWithValue("@MMCON", "")
                                    command.Parameters.AddWithValue("@MRTPM", "M")
                                    command.Parameters.AddWithValue("@MRMAG", Me.Item(configurationIndex, "MAG", ""))

                                    ' Book stock above the report means stock must be taken out,
                                    ' so the get cause is used. Otherwise the let cause puts stock
                                    ' in.
                                    If iniQta > Convert.ToDouble(r("Quantity (pieces)")) Then
                                        command.Parameters.AddWithValue("@MRCAM", Me.Item(configurationIndex, "CAU_GET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_PRELIEVO", Me.Item(configurationIndex, "AZI", ""), "")))
                                    Else
                                        command.Parameters.AddWithValue("@MRCAM", Me.Item(configurationIndex, "CAU_LET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_VERSAMENTO", Me.Item(configurationIndex, "AZI", ""), "")))
                                    End If

                                    command.Parameters.AddWithValue("@MRSTA", "CO")
                                    command.Parameters.AddWithValue("@MRART", r("Customer Product"))
                                    command.Parameters.AddWithValue("@MRDES", r("Customer Description"))
                                    command.Parameters.AddWithValue("@MRUMS", "NR")
                                    command.Parameters.AddWithValue("@MRCFQ", 1)

                                    ' The quantity is always the positive difference. Example:
                                    ' book 10 and report 7 give 3 with the get cause, while book 4
                                    ' and report 9 give 5 with the let cause.
                                    If iniQta > Convert.ToDouble(r("Quantity (pieces)")) Then
                                        command.Parameters.AddWithValue("@MRQTA", iniQta - Convert.ToDouble(r("Quantity (pieces)")))
                                    Else
                                        command.Parameters.AddWithValue("@MRQTA", Convert.ToDouble(r("Quantity (pieces)")) - iniQta)
                                    End If

                                    command.Parameters.AddWithValue("@USER", Name)

                                    Using drc As SqlClient.SqlDataReader = Main.SqlHandler.ExecuteReader(command)
                                        ' The movement counts as posted only when the procedure
                                        ' returns at least one row.
                                        If drc IsNot Nothing AndAlso drc.Read Then
                                            syncRes = True
                                            syncWareRes += 1
                                        Else
                                            ' If the movement fails, syncRes stays False, so
                                            ' TMP_CPT_SYN is not touched and the row is selected
                                            ' again next run.
                                            Log.Warning(New Message("Problem on generating stock movement. Stock quantity not synced."). _
                                                        Append("article", r("Customer Product").ToString()))
                                        End If
                                    End Using
                                End Using
                            Else
                                ' Quantities already match, so only the sync record needs
                                ' updating.
                                syncRes = True
                            End If

                            ' TMP_CPT_SYN
                            If syncRes Then

                                ' A new warehouse connection is opened for each row's TMP_CPT_SYN
                                ' write.
                                Using connection1 As New SqlClient.SqlConnection(scsb.ConnectionString)
                                    Try
                                        connection1.Open()
                                    Catch ex As Exception
                                        Log.Error(New Message("Error on connecting to MGT Italia warehouse Database. Align sync not executed.").
                                                      Append("step", "2").
                                                      Append("configuration index", configurationIndex.ToString("00")), ex)
                                        ' At step 2 the movement for this row may already be
                                        ' posted while its sync record is not. Next run re-selects
                                        ' the row, but book stock then equals the report, so no
                                        ' second movement follows.
                                        Return False
                                    End Try

                                    Dim query4 As Text.StringBuilder
                                    ' INSYN comes from the phase 1 query, so UPDATE is used only
                                    ' for articles that already had a record.
                                    If Convert.ToBoolean(Convert.ToInt32(r("INSYN"))) Then
                                        query4 = New Text.StringBuilder()
                                        query4.AppendLine("UPDATE TMP_CPT_SYN")
                                        query4.AppendLine("SET MAGIA = @MAGIA,")
                                        query4.AppendLine("    DTSYN = @DTSYN")
                                        query4.AppendLine("WHERE MAART = @MAART")
                                        Using command As New SqlClient.SqlCommand(query4.ToString(), connection1)
                                            command.Parameters.AddWithValue("@MAGIA", r("Quantity (pieces)"))
                                            command.Parameters.AddWithValue("@DTSYN", DateTime.Now)
                                            command.Parameters.AddWithValue("@MAART", r("Customer Product"))

                                            command.ExecuteNonQuery()
                                        End Using
                                    Else
                                        ' The first successful sync of an article creates its
                                        ' record, and from then on phase 1 only selects it when
                                        ' the quantity changes.
                                        query4 = New Text.StringBuilder()
                                        query4.AppendLine("INSERT INTO TMP_CPT_SYN (MAART, MAGIA, DTSYN) VALUES (@MAART, @MAGIA, @DTSYN)")
                                        Using command As New SqlClient.SqlCommand(query4.ToString(), connection1)
                                            command.Parameters.AddWithValue("@MAART", r("Customer Product"))
                                            command.Parameters.AddWithValue("@MAGIA", r("Quantity (pieces)"))
                                            command.Parameters.AddWithValue("@DTSYN", DateTime.Now)

                                            command.ExecuteNonQuery()
                                        End Using
                                    End If
                                End Using

                            End If

                        End Using ' ART_ICO

                    Next
                End If

                ' Phase 2 runs even when phase 1 found nothing.
                Using connection As New SqlClient.SqlConnection(scsb.ConnectionString)
                    Try
                        connection.Open()
                    Catch ex As Exception
                        Log.Error(New Message("Error on connecting to MGT Italia warehouse Database. Read from automated warehouse not executed.").
                                          Append("step", "3").
                                          Append("configuration index", configurationIndex.ToString("00")), ex)
                        Return False
                    End Try

                    Dim query1 As New Text.StringBuilder()
                    query1.AppendLine("SELECT SYN.*")
                    query1.AppendLine("FROM TMP_CPT_SYN SYN")
                    query1.AppendLine("LEFT OUTER JOIN ['All_locations_report'] MAG ON MAG.[Customer Product] = SYN.MAART")
                    ' A left join kept only where no report row exists finds articles that have
                    ' left the report since their last sync.
                    query1.AppendLine("WHERE ISNULL([Customer Product], '') = ''")
                    Using command As New SqlClient.SqlCommand(query1.ToString(), connection)
                        ' The phase 1 table is replaced here, and only sync records are processed
                        ' from now on.
                        dt = Main.SqlHandler.FillDataTable(command)
                    End Using
                End Using

                ' Each row here is a TMP_CPT_SYN record, read by its MAART column.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    For Each r As DataRow In dt.Rows
                        Dim cdart As String = String.Empty
                        Dim ardes As String = String.Empty

                        ' ART_ICO
                        Using connection As New SqlClient.SqlConnection(Main.ConnectionString)
                            ' The same pattern as phase 1: one main-database connection per
                            ' record.
                            connection.Open()

                            Dim dtRes As DataTable
                            Using command As New SqlClient.SqlCommand(Concept.Database.Helper.ReplaceFirm("SELECT CDART, ARDES FROM A01_ART_ICO WHERE CDART = @CDART", Me.Item(configurationIndex, "AZI", ""), "A01"), connection)
                                command.Parameters.AddWithValue("@CDART", r("MAART"))
                                dtRes = Main.SqlHandler.FillDataTable(command)
                            End Using

                            ' ARDES is read as well because the report row is gone, and the
                            ' movement description has to come from the article itself.
                            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                                cdart = dtRes.Rows(0)("CDART").ToString()
                                ardes = dtRes.Rows(0)("ARDES").ToString()
                            End If

                            ' If the article is not found in the firm, nothing is done and the
                            ' sync record stays, so it is checked again every run.
                            If cdart.Length > 0 Then

                                'Check Art Sal Quantity
                                Dim syncRes As Boolean = False
                                Dim q_art As New Lorvidor.Concept.Database.SqlBuilder.Query(Main.SqlHandler)
                                q_art.Sql.AppendLine("SELECT SAGIA")
                                q_art.Sql.AppendLine("FROM   A01_ART_SAL")
                                q_art.Sql.AppendLine("WHERE  CDART = @CDART")
                                q_art.Sql.AppendLine("AND    TPMAG = @TPMAG")
                                q_art.Sql.AppendLine("AND    CDMAG = @CDMAG")
                                q_art.Sql.AppendLine("AND    SQLAV = @SQLAV")
                                q_art.Parameters.Add("@CDART", r("MAART"))
                                q_art.Parameters.Add("@TPMAG", "M")
                                q_art.Parameters.Add("@CDMAG", Me.Item(configurationIndex, "MAG", ""))
                                q_art.Parameters.Add("@SQLAV", -1)

                                Dim salQta As Object = q_art.ExecuteScalar(Me.Item(configurationIndex, "AZI", ""))
                                Dim newQta As Double = DirectCast(If(salQta IsNot Nothing AndAlso salQta IsNot DBNull.Value, salQta, 0R), Double)
                                ' Zero book stock needs no movement, and the record can be removed
                                ' at once.
                                If newQta = 0R Then

                                    syncRes = True

                                Else ' newQta <> 0

                                    ' Uses the same procedure and parameters as phase 1, but the
                                    ' target quantity is zero.
                                    Using command As New SqlClient.SqlCommand(Me.Item(configurationIndex, "AZI", "") & "_XSP_MOV_MAG_NEW", connection)
                                        command.CommandType = CommandType.StoredProcedure
                                        command.Parameters.AddWithValue("@MMDAT", DateTime.Now)
                                        command.Parameters.AddWithValue("@MMINV", False)
                                        command.Parameters.AddWithValue("@MMCON", "")
                                        command.Parameters.AddWithValue("@MRTPM", "M")
                                        command.Parameters.AddWithValue("@MRMAG", Me.Item(configurationIndex, "MAG", ""))

                                        ' A positive book stock is taken out with the get cause.
                                        ' For example, book 5 gives a movement of 5 that leaves 0,
                                        ' and book -5 one of 5 with the let cause. MRQTA below is
                                        ' the book quantity's absolute value, and the direction
                                        ' comes from the cause.
                                        If newQta > 0R Then
                                            command.Parameters.AddWithValue("@MRCAM", Me.Item(configurationIndex, "CAU_GET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_PRELIEVO", Me.Item(configurationIndex, "AZI", ""), "")))
                                        Else
                                            command.Parameters.AddWithValue("@MRCAM", Me.Item(configurationIndex, "CAU_LET", Main.ConceptHelper.ReadConfig("STORE_ARTIC_CAU_MAG_VERSAMENTO", Me.Item(configurationIndex, "AZI", ""), "")))
                                        End If

                                        command.Parameters.AddWithValue("@MRSTA", "CO")
                                        command.Parameters.AddWithValue("@MRART", r("MAART"))
                                        command.Parameters.AddWithValue("@MRDES", ardes)
                                        command.Parameters.AddWithValue("@MRUMS", "NR")
                                        command.Parameters.AddWithValue("@MRCFQ", 1)
                                        ' Math.Abs gives the book quantity as a positive amount,
                                        ' and the direction comes from the cause chosen above.
                                        command.Parameters.AddWithValue("@MRQTA", Math.Abs(newQta))

                                        command.Parameters.AddWithValue("@USER", Name)

                                        Using drc As SqlClient.SqlDataReader = Main.SqlHandler.ExecuteReader(command)
                                            ' As in phase 1, the procedure must return a row for
                                            ' the movement to count as done.
                                            If drc IsNot Nothing AndAlso drc.Read Then
                                                syncRes = True
                                                syncWareRes += 1
                                            Else
                                                Log.Warning(New Message("Problem on generating stock movement. Stock quantity not synced."). _
                                                            Append("article", r("MAART").ToString()))
                                            End If
                                        End Using
                                    End Using

                                End If

                                ' TMP_CPT_SYN
                                If syncRes Then

                                    ' The record is deleted only after book stock has been cleared
                                    ' or was already zero.
                                    Using connection1 As New SqlClient.SqlConnection(scsb.ConnectionString)
                                        Try
                                            connection1.Open()
                                        Catch ex As Exception
                                            Log.Error(New Message("Error on connecting to MGT Italia warehouse Database. Align sync not executed.").
                                                               Append("step", "4").
                                                               Append("configuration index", configurationIndex.ToString("00")), ex)
                                            ' At step 4 a movement may already be posted with its
                                            ' record still present. Next run the book stock is 0,
                                            ' so the record is simply deleted.
                                            Return False
                                        End Try

                                        ' Once deleted, the article is no longer tracked. If it
                                        ' reappears in the report, phase 1 treats it as new, with
                                        ' INSYN 0.
                                        Dim delete As New Text.StringBuilder()
                                        delete.AppendLine("DELETE TMP_CPT_SYN")
                                        delete.AppendLine("WHERE MAART = @MAART")
                                        Using command As New SqlClient.SqlCommand(delete.ToString(), connection1)
                                            command.Parameters.AddWithValue("@MAART", r("MAART"))
                                            command.ExecuteNonQuery()
                                        End Using
                                    End Using
                                End If
                                ' TMP_CPT_SYN
                            End If

                        End Using ' ART_ICO

                    Next

                End If

                ' The information log is used only when an article was created or a movement was
                ' posted.
                If syncArtRes + syncWareRes > 0 Then
                    Log.Information(New Message("ReadFromAutomatedWarehouse_RENRATIX executed").
                                        Append("new art_ico", syncArtRes.ToString()).
                                        Append("stock movement", syncWareRes.ToString()))
                Else
                    Log.Debug(New Message("ReadFromAutomatedWarehouse_RENRATIX executed"))
                End If

                ' Movement failures inside the loops only log warnings, so True means no exception
                ' and no lost connection, not that every article was synced.
                Return True

            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on reading from automated warehouse", WarehouseName)), ex)
                Return False
            End Try
        End Function

#End Region

    End Class
End Namespace
