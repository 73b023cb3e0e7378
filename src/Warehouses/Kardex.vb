' Synchronises an automated warehouse with the database through files, for up to 99 numbered
' configurations held by the base warehouse. The constructor checks each configuration index in
' turn, stops at the first index without an AZI value, and records a pass or fail flag per index
' in _configurationCheck. Execute walks those flags in index order. For each passing index it
' imports stock files when READ is set, exports changed articles when WRITE is set, and then saves
' a last-sync timestamp. WriteToAutomatedWarehouse writes a delimited article file into a tmp
' subfolder and then moves it out, while ReadFromAutomatedWarehouse archives each matching source
' file and hands the archived copy to ReadFile, which creates missing locations and sets stock
' quantities.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

Imports Lorvidor.Concept.Database
Imports Lorvidor.Concept.Database.SqlBuilder
Imports Lorvidor.Core.Extensions
Imports Lorvidor.Database.SqlClient
Imports Lorvidor.Core.Diagnostics.Log

Namespace Warehouses
    Public Class Kardex : Inherits Warehouse

        ''' <summary>
        ''' Used only as the warehouse name inside log messages.
        ''' </summary>
        Private Const WarehouseName As String = "Kardex"

        ''' <summary>
        ''' Maps each configuration index found by the constructor to whether it passed validation.
        ''' The keys run without gaps from 1, because the constructor stops at the first empty AZI,
        ''' and Execute relies on this by stopping at the first missing key.
        ''' </summary>
        Private ReadOnly _configurationCheck As New Dictionary(Of Integer, Boolean)

        Public Sub New(name As String)
            MyBase.New(name)

            Dim configurationAlert As Boolean
            ' Indices are scanned upward from 1, and the first index with an empty AZI ends the
            ' scan. So if index 4 has no AZI, a configuration at index 5 is never read or
            ' validated.
            For i = 1 To 99
                If Me(i, "AZI", "").Length > 0 Then
                    Log.Information(New Message(String.Format("{0} Warehouse Plugin Configuration", WarehouseName)).
                              Append("warehouse plugin prefix", PluginPrefix).
                              Append("configuration index", i.ToString("00")).
                              Append("firm (AZI)", Me(i, "AZI", "")).
                              Append("machine (MAC)", Me(i, "MAC", "")).
                              Append("store (MAG)", Me(i, "MAG", "")).
                              Append("write enable (WRITE)", Me(i, "WRITE", "0")).
                              Append("read enable (READ)", Me(i, "READ", "0")).
                              Append("filter on article class (CLASS_FILTER)", Me(i, "CLASS_FILTER", "")).
                              Append("kardex source folder (PATH_SRC)", Me(i, "PATH_SRC", "")).
                              Append("kardex stock file filter (FILE_FILTER)", Me(i, "FILE_FILTER", "")).
                              Append("kardex destination folder (PATH_DEST)", Me(i, "PATH_DEST", "")).
                              Append("kardex prefix articles filename (FILENAME_PREFIX)", Me(i, "FILENAME_PREFIX", "")).
                              Append("csv separator (CSV_SEP)", Me(i, "CSV_SEP", ";")).
                              Append("csv escape char (ESCAPECHAR)", Me(i, "ESCAPECHAR", "\")))

                    ' Reset for every index so that one bad configuration does not carry its
                    ' failure over to the next.
                    configurationAlert = False
                    If Me(i, "AZI", "").Length = 0 Then
                        Log.Alert(New Message("Firm not configured.").Append("parameter", "AZI"))
                        configurationAlert = True
                    End If
                    If Me(i, "MAC", "").Length = 0 Then
                        Log.Alert(New Message("Warehouse machine not configured.").Append("parameter", "MAC"))
                        configurationAlert = True
                    End If
                    If Me(i, "MAG", "").Length = 0 Then
                        Log.Alert(New Message("Store not configured.").Append("parameter", "MAG"))
                        configurationAlert = True
                    End If
                    ' WRITE and READ are parsed as integers, so any non-zero number enables them.
                    ' A non-numeric value throws here, and the constructor does not catch it.
                    ' Destination settings are only required when writing is enabled.
                    If Convert.ToBoolean(Convert.ToInt32(Me(i, "WRITE", "0"))) Then
                        If Me(i, "PATH_DEST", "").Length = 0 Then
                            Log.Alert(New Message("Destination folder not configured.").Append("parameter", "PATH_DEST"))
                            configurationAlert = True
                        End If
                        If Me(i, "FILENAME_PREFIX", "").Length = 0 Then
                            Log.Alert(New Message("Prefix articles filename not configured.").Append("parameter", "FILENAME_PREFIX"))
                            configurationAlert = True
                        End If
                    End If
                    ' Source folder and file filter are only required when reading is enabled,
                    ' mirroring the write checks above.
                    If Convert.ToBoolean(Convert.ToInt32(Me(i, "READ", "0"))) Then
                        If Me(i, "PATH_SRC", "").Length = 0 Then
                            Log.Alert(New Message("Source folder not configured.").Append("parameter", "PATH_SRC"))
                            configurationAlert = True
                        End If
                        If Me(i, "FILE_FILTER", "").Length = 0 Then
                            Log.Alert(New Message("File filter not configured.").Append("parameter", "FILE_FILTER"))
                            configurationAlert = True
                        End If
                    End If

                    ' A failing index is still stored, as False, so that Execute logs it and moves
                    ' on instead of treating it as the end of the list.
                    If configurationAlert Then
                        _configurationCheck.Add(i, False)
                    Else
                        _configurationCheck.Add(i, True)
                    End If
                Else
                    Exit For
                End If
            Next

            ' Or-ing the flags means a single passing index is enough to avoid the alert. An empty
            ' dictionary, which happens when index 1 has no AZI, leaves the value False and raises
            ' the alert.
            Dim validConfiguration As Boolean = False
            For Each item As KeyValuePair(Of Integer, Boolean) In _configurationCheck
                validConfiguration = validConfiguration Or item.Value
            Next
            If Not validConfiguration Then
                Log.Alert(New Message("No valid configuration found!").Append("warehouse", WarehouseName))
            End If
        End Sub

        Public Overrides Sub Execute()
            Try
                Dim i As Integer = 1
                ' Walks the indices in the same order the constructor recorded them, handling one
                ' configuration per pass.
                Do
                    Dim configurationCheck As Boolean = False
                    ' A missing key marks the end of the configured indices. Only when index 1 is
                    ' missing is the whole run reported as having no configurations.
                    If Not _configurationCheck.TryGetValue(i, configurationCheck) Then
                        If i = 1 Then
                            Log.Alert(New Message(String.Format("{0} warehouse plugin execution is not allowed. No configurations found.", WarehouseName)).
                            Append("warehouse plugin prefix", PluginPrefix))
                        End If

                        Exit Do
                    End If

                    ' A failing index is logged and skipped, but the loop continues with the next
                    ' index.
                    If Not configurationCheck Then
                        Log.Alert(New Message(String.Format("{0} warehouse plugin execution is not allowed for configuration issues.", WarehouseName)).
                                  Append("warehouse plugin prefix", PluginPrefix).
                                  Append("configuration index", i.ToString("00")))
                    Else
                        ' Starts True and is And-ed with each enabled step, so the success message
                        ' is logged only if every enabled step returns True. With neither READ nor
                        ' WRITE set it stays True.
                        Dim executeResult As Boolean = True
                        If Convert.ToBoolean(Convert.ToInt32(Me(i, "READ", "0"))) Then
                            executeResult = executeResult And ReadFromAutomatedWarehouse(i)
                        End If
                        If Convert.ToBoolean(Convert.ToInt32(Me(i, "WRITE", "0"))) Then
                            ' Reading runs before writing. VB's And evaluates both operands, so
                            ' the export still runs after a failed import.
                            executeResult = executeResult And WriteToAutomatedWarehouse(i)
                        End If

                        'aggiornamento data ultima sincronizzazione
                        Main.ConceptHelper.SaveConfig("MACHINELINK_LASTSYNC_" & Me(i, "MAC", ""), Me(i, "AZI", ""), DateTime.Now().ToString("dd/MM/yyyy HH:mm:ss"), Name)

                        ' The last-sync value is saved whether or not the steps succeeded; only
                        ' this log message depends on the result.
                        If executeResult Then
                            Log.Information(New Message(String.Format("{0} warehouse plugin executed.", WarehouseName)).Append("configuration index", i.ToString("00")))
                        End If
                    End If

                    ' Stops after index 99, the same upper bound the constructor scan uses.
                    i += 1
                Loop While i <= 99

            Catch ex As Exception
                ' An exception escaping any index ends the loop, so later indices are not
                ' processed in this run.
                Log.Error(New Message(String.Format("Error executing {0} plugin", WarehouseName)), ex)
            End Try
        End Sub

        ''' <summary>
        ''' Exports articles modified or inserted after the stored LASTWRITE cutoff to a delimited
        ''' text file, then advances LASTWRITE. Returns False when the database cannot be opened or
        ''' an exception occurs, and True otherwise, even when nothing is written.
        ''' </summary>
        Private Function WriteToAutomatedWarehouse(configurationIndex As Integer) As Boolean
            Try
                ' Captured before the query runs, so an article changed during the export has a
                ' later timestamp than the new LASTWRITE and is picked up by the next run.
                Dim syncTime As Date = Now
                Dim lastWrite As Date = New Date(0)

                Dim writingCount As Integer = 0
                ' The name embeds the current time to the second. For example, prefix "ART_" gives
                ' "ART_yyyyMMddHHmmss.txt" in PATH_DEST\tmp. The folder is created further down,
                ' only when there are rows to write.
                Dim articlesFilePath As String = IO.Path.Combine(Me(configurationIndex, "PATH_DEST", ""), "tmp", String.Concat(Me(configurationIndex, "FILENAME_PREFIX", ""), Format(DateTime.Now, "yyyyMMddHHmmss"), ".txt"))
                Dim line As String = ""
                ' The export reads key CSV_SEP, as ReadFile and the startup log do; it defaults
                ' to ";".
                Dim csvSeparator As String = Me(configurationIndex, "CSV_SEP", ";")
                ' The escape character is placed in front of each separator found inside a text
                ' field.
                Dim escapeChar As String = Me(configurationIndex, "ESCAPECHAR", "\")

                ' LASTWRITE holds DateTime ticks, exactly as written at the end of this method.
                ' When it is empty, the export treats this as a first run and takes everything
                ' after a fixed early cutoff.
                If Me(configurationIndex, "LASTWRITE", "").Trim().Length > 0 Then
                    'get last write
                    lastWrite = New Date(Convert.ToInt64(Me(configurationIndex, "LASTWRITE", "")))
                Else
                    lastWrite = New Date(2000, 1, 1)
                End If


                Dim resultTable As DataTable
                Using connection As New SqlConnection(Main.ConnectionString)

                    Try
                        ' If the connection cannot be opened, the method returns False before
                        ' LASTWRITE is touched, so the same cutoff is retried on the next run.
                        connection.Open()
                    Catch ex As Exception
                        Log.Error(New Message(String.Format("{0} warehouse plugin - Error on open database", WarehouseName)), ex)
                        Return False
                    End Try

                    Dim sql As New StringBuilder

                    ' The table name is built from the AZI value as a prefix; for example, AZI
                    ' "A01" reads A01_ART_ICO. The filter values are passed as parameters, and
                    ' lastWrite is compared against both the modification and insertion dates.
                    sql.
                        AppendLine("SELECT ART.*").
                        AppendLine(String.Concat("FROM ", Me(configurationIndex, "AZI", ""), "_ART_ICO ART")).
                        AppendLine("WHERE ARMAA = @ARMAA").
                        AppendLine("AND ARANN = @ARANN").
                        AppendLine("AND AROBS = @AROBS").
                        AppendLine("AND  (ART.DTMDF > @DTMDF").
                        AppendLine("OR   ART.DTINS > @DTINS)")

                    ' The class restriction is only added to the SQL when CLASS_FILTER is set.
                    If Me(configurationIndex, "CLASS_FILTER", "") <> "" Then
                        sql.AppendLine("AND   ART.ARCLA IN (@ARCLA)")
                    End If

                    Using sqlcmd As New SqlCommand(sql.ToString(), connection)
                        sqlcmd.Parameters.AddWithValue("@ARMAA", "S")
                        sqlcmd.Parameters.AddWithValue("@ARANN", 0)
                        sqlcmd.Parameters.AddWithValue("@AROBS", 0)
                        sqlcmd.Parameters.AddWithValue("@DTMDF", lastWrite)
                        sqlcmd.Parameters.AddWithValue("@DTINS", lastWrite)
                        ' CLASS_FILTER is split on commas into the @ARCLA values; for example,
                        ' "A,B" gives "A" and "B". This call happens even when the filter is empty
                        ' and the IN clause is absent.
                        sqlcmd.AddArrayParameters("@ARCLA", Me(configurationIndex, "CLASS_FILTER", "").Split(",".ToCharArray))

                        resultTable = Main.SqlHandler.FillDataTable(sqlcmd)

                    End Using
                End Using

                ' When the query returns no rows, no file is written and LASTWRITE is not
                ' advanced, so the next run uses the same cutoff.
                If Not resultTable Is Nothing AndAlso resultTable.Rows.Count > 0 Then
                    'create the tmp folder
                    If Not Directory.Exists(Path.Combine(Me(configurationIndex, "PATH_DEST", ""), "tmp")) Then
                        Directory.CreateDirectory(Path.Combine(Me(configurationIndex, "PATH_DEST", ""), "tmp"))
                    End If

                    For Each row As DataRow In resultTable.Rows

                        line = ""

                        ' Rows with a blank code are skipped and not counted. Text fields are
                        ' truncated with Left before escaping, so an escaped field can exceed its
                        ' limit; for example, with ";" and "\" the code "A;B" becomes "A\;B".
                        ' Descriptions also lose CR LF pairs so that each row stays on one line.
                        ' Unit, dimension and numeric fields are written as stored, without
                        ' escaping.
                        If row("CDART").ToString().Trim() <> "" Then
                            'A) part number or reference
                            line = String.Concat(row("CDART").ToString().Left(50).Replace(csvSeparator, escapeChar & csvSeparator), csvSeparator)
                            'B) description 1
                            line = String.Concat(line, row("ARDES").ToString().Left(255).Trim().Replace(csvSeparator, escapeChar & csvSeparator).Replace(vbCrLf, ""), csvSeparator)
                            'C) description 2
                            line = String.Concat(line, row("ARDE2").ToString().Left(255).Trim().Replace(csvSeparator, escapeChar & csvSeparator).Replace(vbCrLf, ""), csvSeparator)
                            'D) description 3
                            line &= csvSeparator

                            'E) unit measure
                            line = String.Concat(line, row("ARUMS").ToString().Left(5).Trim(), csvSeparator)
                            'F) um bancale
                            line = String.Concat(line, "MM", csvSeparator)
                            'G) um collo
                            line = String.Concat(line, "KG", csvSeparator)
                            'H) length
                            line = String.Concat(line, row("ARDMZ").ToString(), csvSeparator)
                            'I) Width 
                            line = String.Concat(line, row("ARDMX").ToString(), csvSeparator)
                            'L) height 
                            line = String.Concat(line, row("ARDMY").ToString(), csvSeparator)
                            'M) weight
                            line &= csvSeparator

                            'N) package label code
                            line = String.Concat(line, row("ARPSL").ToString(), csvSeparator)
                            'O) Pieces by collo
                            line = String.Concat(line, row("ARPSN").ToString(), csvSeparator)
                            'P) Volume
                            line = String.Concat(line, row("ARVOL").ToString(), csvSeparator)
                            'Q) Minimum order
                            line = String.Concat(line, row("ARSMN").ToString(), csvSeparator)
                            'R) Maximum Order
                            line = String.Concat(line, row("ARSMX").ToString(), csvSeparator)
                            'S) Barcode Matricola
                            line = String.Concat(line, row("ARBAR").ToString().Left(50).Trim(), csvSeparator)
                            'T) barcode lotto
                            line &= csvSeparator
                            'U) Codice Lavorazione
                            line &= csvSeparator
                            'V) Proprietà Acquisizione
                            line &= csvSeparator
                            'W) ciclo lavorazione
                            line &= csvSeparator
                            'X) Codice Aggregazione 1
                            line &= csvSeparator
                            'Y) Codice Aggregazione 2
                            line &= csvSeparator
                            'Z) Verifica Consumo Lotti
                            line &= csvSeparator
                            'AA) Contoterzi 
                            line &= csvSeparator
                            'AB) Gestione Scadenze
                            line &= csvSeparator
                            'AC) Minimo da comprare
                            line &= csvSeparator
                            'AD) MRO
                            line &= csvSeparator
                            'AE) Lotti Automatici
                            line &= csvSeparator
                            'AF) Multiplo
                            line &= csvSeparator
                            'AG) Obsoleto
                            line &= csvSeparator
                            ' These three empty fields fill the positions between the AG and AK
                            ' columns so that the note lands in its expected column.
                            line &= csvSeparator
                            line &= csvSeparator
                            line &= csvSeparator

                            'AK) note
                            line = String.Concat(line, row("ARNOT").ToString().Left(255).Trim().Replace(csvSeparator, escapeChar & csvSeparator), csvSeparator)
                            'AL) corsia speciale (no/si)
                            line = String.Concat(line, "0", csvSeparator)
                            'AM) locked giacency
                            line = String.Concat(line, "0", csvSeparator)
                            'AN) locked entrata
                            line = String.Concat(line, "0", csvSeparator)
                            'AO) locked uscita
                            line = String.Concat(line, "0", csvSeparator)
                            'AP) max quantity buffer
                            line = String.Concat(line, "0", csvSeparator)
                            'AQ) Busta Bolle Spedizione 
                            line = String.Concat(line, "0", csvSeparator)
                            'AR) Entrata Materiale
                            line = String.Concat(line, "0", csvSeparator)
                            'AS) Etichette di Spedizione 
                            line = String.Concat(line, "0", csvSeparator)
                            'AT) Stampa in Multiplo di
                            line = String.Concat(line, "0", csvSeparator)
                            'AU) Altezza da pallet
                            line = String.Concat(line, "0", csvSeparator)
                            ' One more constant "0" field sits between AU and AW to keep the final
                            ' column in its position.
                            line = String.Concat(line, "0", csvSeparator)
                            'AW) Note di Verniciatura
                            line = String.Concat(line, "1", csvSeparator)

                            'next line
                            line &= vbCrLf

                            ' AppendAllText creates the file on the first row and appends every
                            ' later row to it, writing each row as soon as it is built.
                            File.AppendAllText(articlesFilePath, line)

                            writingCount += 1
                        End If

                    Next

                    'move to destination folder
                    If writingCount > 0 Then
                        ' The file is moved out of tmp only after every row is written, so
                        ' PATH_DEST receives complete files. The move throws if a file with the
                        ' same name already exists there; the Catch then returns False and
                        ' LASTWRITE is left unchanged.
                        File.Move(articlesFilePath, Path.Combine(Me(configurationIndex, "PATH_DEST", ""), Path.GetFileName(articlesFilePath)))
                    End If

                    'update lastwrite in config
                    UpdateConfig(configurationIndex, "LASTWRITE", syncTime.Ticks.ToString)

                End If

                ' The row count is logged at information level only when something was written;
                ' otherwise the message is logged at debug level.
                If writingCount > 0 Then
                    Log.Information(New Message("WriteToAutomatedWarehouse executed").
                        Append("art updated", writingCount.ToString))
                Else
                    Log.Debug(New Message("WriteToAutomatedWarehouse executed"))
                End If

                Return True
            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on writing to automated warehouse", WarehouseName)), ex)

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Zero-based field positions in a line of a stock file, used directly as array indices in
        ''' ReadFile. For example, ARTI is 7 and QT_PEZZI is 13.
        ''' </summary>
        Private Enum Stock
            MAGA
            PROG
            MAGA_VERT
            CASSETTO
            POSI
            CELL
            SLOT
            ARTI
            MATRICOLA
            LOTTO
            DT_LOTTO
            DT_SCAD
            TIPO_CELL
            QT_PEZZI
            RIDO
            ACL_LOCK
            SOTTOSCORTA
            DATA
        End Enum

        ''' <summary>
        ''' Processes every source file that matches the filter. Returns False only when an
        ''' exception escapes, such as a missing PATH_SRC folder, and True even if some files could
        ''' not be copied.
        ''' </summary>
        Private Function ReadFromAutomatedWarehouse(configurationIndex As Integer) As Boolean
            Try
                Dim pathSrc As String = Me(configurationIndex, "PATH_SRC", "")
                Dim lineCount As Integer = 0
                Dim fileName As String
                ' Only the top folder is searched, so the archived copies under _processed are
                ' never picked up again.
                For Each sourceFile As String In Directory.GetFiles(pathSrc, Me(configurationIndex, "FILE_FILTER", "*.txt"), SearchOption.TopDirectoryOnly)
                    'copy automata file to _processed destination folder
                    fileName = Path.Combine(Path.Combine(Path.Combine(pathSrc, "_processed"), DateTime.Now.ToString("yyyy")), DateTime.Now.ToString("yyyyMMdd"))
                    ' Archive folders are per year and per day, for example
                    ' PATH_SRC\_processed\yyyy\yyyyMMdd. CreateDirectory does nothing if the
                    ' folder already exists.
                    Directory.CreateDirectory(fileName)
                    ' A timestamp suffix is added to the name, so "stock.txt" is archived as
                    ' "stock_yyyyMMdd_HHmmss.txt".
                    fileName = Path.Combine(fileName, String.Concat(Path.GetFileNameWithoutExtension(sourceFile), "_", DateTime.Now.ToString("yyyyMMdd_HHmmss"), Path.GetExtension(sourceFile)))
                    ' The source file is deleted and processed only after a successful copy, and
                    ' ReadFile reads the archived copy. A failed copy therefore leaves the source
                    ' in place for the next run.
                    If Lorvidor.Core.IO.File.Copy(Log, sourceFile, fileName, 5) Then
                        'delete automata file from source folder
                        File.Delete(sourceFile)

                        lineCount += ReadFile(configurationIndex, fileName)
                    Else
                        Log.Warning(New Message("Problems copying the file to be processed at the destination").Append("source file", sourceFile).Append("destination", fileName))
                    End If
                Next

                Return True

            Catch ex As Exception
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on reading from automated warehouse", WarehouseName)), ex)

                Return False

            End Try
        End Function

        ''' <summary>
        ''' Applies one stock file to the database: first the optional clearing, then, for each data
        ''' line, it makes sure the location exists and sets the article's quantity there. Returns 1
        ''' once any line has been applied, otherwise 0, including after an error.
        ''' </summary>
        Private Function ReadFile(configurationIndex As Integer, inputFile As String) As Integer
            Dim lineCount As Integer = 0
            ' UBI_SEPARATOR joins the parts of the location code built below and defaults to "_".
            Dim separator As String = Me(configurationIndex, "UBI_SEPARATOR", "_")

            Try

                Dim arrStock As String()

                ' When CLEARSAU is set, this deletes the store's stock rows on automated locations
                ' before loading, so the file's quantities replace what was there. It runs once
                ' for every file processed.
                If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "CLEARSAU", "0"))) Then
                    Dim query As New Query(Main.SqlHandler)
                    query.Sql.
                    AppendLine("DELETE SAU ").
                    AppendLine("FROM   A01_ART_SAU SAU").
                    AppendLine("INNER JOIN A01_UBI_MAG UBI ON SAU.CDUBI = UBI.CDUBI").
                    AppendLine("WHERE  SAU.CDMAG = @CDMAG").
                    AppendLine("AND    SAU.TPMAG = @TPMAG").
                    AppendLine("AND    UBI.UBAUT = @UBAUT")
                    query.Parameters.Add("@TPMAG", "M")
                    query.Parameters.Add("@CDMAG", Me(configurationIndex, "MAG", ""))
                    query.Parameters.Add("@UBAUT", True)
                    query.Execute(Me(configurationIndex, "AZI", ""))
                End If

                ' When CLEARUBI is set, this deletes the automated locations that have stock rows
                ' for this store. It runs after the stock clear.
                If Convert.ToBoolean(Convert.ToInt32(Me(configurationIndex, "CLEARUBI", "0"))) Then
                    Dim query As New Query(Main.SqlHandler)
                    query.Sql.
                    AppendLine("DELETE UBI ").
                    AppendLine("FROM   A01_ART_SAU SAU").
                    AppendLine("INNER JOIN A01_UBI_MAG UBI ON SAU.CDUBI = UBI.CDUBI").
                    AppendLine("WHERE  SAU.CDMAG = @CDMAG").
                    AppendLine("AND    SAU.TPMAG = @TPMAG").
                    AppendLine("AND    UBI.UBAUT = @UBAUT")
                    query.Parameters.Add("@TPMAG", "M")
                    query.Parameters.Add("@CDMAG", Me(configurationIndex, "MAG", ""))
                    query.Parameters.Add("@UBAUT", True)
                    query.Execute(Me(configurationIndex, "AZI", ""))
                End If

                ' ReadLines streams the file, so the whole file is never held in memory at once.
                For Each line As String In File.ReadLines(inputFile)

                    ' Only the first character of CSV_SEP is used; a value of ";;" splits on ";".
                    arrStock = line.Trim().Split(Me(configurationIndex, "CSV_SEP", ";").ToCharArray()(0))

                    ' A blank or short line (fewer fields than QT_PEZZI needs) is skipped, and the
                    ' rest of the file is still read. The header row is recognised by its first
                    ' field being the literal "MAGA".
                    If arrStock.Length <= Stock.QT_PEZZI OrElse arrStock(Stock.MAGA) = "MAGA" OrElse arrStock(Stock.ARTI).Trim() = "" Then
                        ' OrElse short-circuits, so the MAGA and ARTI indices are only read after
                        ' the length check has proved there are at least 14 fields.
                        Continue For
                    Else
                        'check if ubi exist
                        Dim resultTable As DataTable
                        ' The location code is built from the raw, untrimmed fields. For example,
                        ' CASSETTO "3", POSI "12", CELL "1" and SLOT "2" with "_" give
                        ' "C3_P12_C1_S2".
                        Dim UBI As String = String.Concat("C", arrStock(Stock.CASSETTO), separator, "P", arrStock(Stock.POSI), separator, "C", arrStock(Stock.CELL), separator, "S", arrStock(Stock.SLOT))
                        Using connection As New SqlConnection(Main.ConnectionString)
                            connection.Open()

                            Dim sql As String = Helper.ReplaceFirm("SELECT CDUBI FROM A01_UBI_MAG WHERE CDUBI = @CDUBI", Me(configurationIndex, "AZI", ""), "A01")

                            Using sqlcmd As New SqlCommand(sql, connection)
                                sqlcmd.Parameters.AddWithValue("@CDUBI", UBI)

                                resultTable = Main.SqlHandler.FillDataTable(sqlcmd)
                            End Using
                            ' A missing location is created with UBAUT True, which is the flag the
                            ' clearing queries above filter on.
                            If resultTable Is Nothing OrElse resultTable.Rows.Count <= 0 Then
                                'insert
                                Dim iquery As New Insert("A01_UBI_MAG", Main.SqlHandler, Me(configurationIndex, "AZI", ""), "A01", "_")
                                iquery.Columns.Add("CDUBI", UBI)
                                iquery.Columns.Add("UBDES", UBI)
                                iquery.Columns.Add("CDMAG", Me(configurationIndex, "MAG", ""))
                                iquery.Columns.Add("UBAUT", True)
                                iquery.Columns.Add("USINS", Name)
                                iquery.Columns.Add("DTINS", DateTime.Now)

                                iquery.Execute()
                            End If
                        End Using

                        Using connection As New SqlConnection(Main.ConnectionString)
                            connection.Open()

                            'insert sau
                            Dim squery As New Query(Main.SqlHandler)
                            ' Looks up an existing stock row by store, article, location and SQLAV
                            ' -1, the same values the insert below writes.
                            squery.Sql.AppendLine("SELECT RECORD_ID")
                            squery.Sql.AppendLine("FROM   A01_ART_SAU")
                            squery.Sql.AppendLine("WHERE  CDMAG = @CDMAG")
                            squery.Sql.AppendLine("AND    CDART = @CDART")
                            squery.Sql.AppendLine("AND    TPMAG = @TPMAG")
                            squery.Sql.AppendLine("AND    CDUBI = @CDUBI")
                            squery.Sql.AppendLine("AND    SQLAV = @SQLAV")

                            squery.Parameters.Add("@CDMAG", Me(configurationIndex, "MAG", ""))
                            squery.Parameters.Add("@CDART", arrStock(Stock.ARTI))
                            squery.Parameters.Add("@TPMAG", "M")
                            squery.Parameters.Add("@CDUBI", UBI)
                            squery.Parameters.Add("@SQLAV", -1)

                            Dim val As Object = squery.ExecuteScalar(Me(configurationIndex, "AZI", ""))
                            ' DirectCast needs RECORD_ID to come back as an Integer. A missing or
                            ' null result becomes 0, which sends the line to the insert branch.
                            Dim linkId As Integer = DirectCast(If(val IsNot Nothing AndAlso val IsNot System.DBNull.Value, val, 0), Integer)
                            If linkId > 0 Then
                                'update
                                Dim uquery As New Update("A01_ART_SAU", Main.SqlHandler, Me(configurationIndex, "AZI", ""), "A01", "_")
                                ' QT_PEZZI is parsed as a Double here, as on the insert path below.
                                uquery.Columns.Add("SUGIA", Convert.ToDouble(arrStock(Stock.QT_PEZZI)))
                                uquery.Execute("WHERE RECORD_ID = {0}", linkId)
                            Else
                                ' The new row carries the same key values the lookup uses, so a
                                ' later file with the same article and location updates this row.
                                Dim iquery As New Insert("A01_ART_SAU", Main.SqlHandler, Me(configurationIndex, "AZI", ""), "A01", "_")
                                iquery.Columns.Add("TPMAG", "M")
                                iquery.Columns.Add("CDMAG", Me(configurationIndex, "MAG", ""))
                                iquery.Columns.Add("CDART", arrStock(Stock.ARTI))
                                iquery.Columns.Add("CDFMT", "")
                                iquery.Columns.Add("SQLAV", -1)
                                iquery.Columns.Add("CDLAV", "")
                                iquery.Columns.Add("TPDET", "")
                                iquery.Columns.Add("CDDET", "")
                                iquery.Columns.Add("CDUBI", UBI)
                                iquery.Columns.Add("SUGIA", Convert.ToDouble(arrStock(Stock.QT_PEZZI)))
                                iquery.Execute()
                            End If
                        End Using

                        ' Set rather than incremented, so the result says whether any line was
                        ' applied, not how many.
                        lineCount = 1

                    End If
                Next

                Return lineCount

            Catch ex As Exception
                ' Each statement is executed separately, so lines before the failing one stay
                ' applied, and the lines after it are not read.
                Log.Error(New Message(String.Format("{0} warehouse plugin - Error on reading stock file from automated warehouse", WarehouseName)), ex)

                Return lineCount

            End Try
        End Function

    End Class
End Namespace
