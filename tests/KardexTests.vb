Imports System.IO
Imports Xunit

Public Class KardexTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own StandIn, because xUnit builds a new class instance for every Fact and
    ''' calls Dispose after it. The databases, the temp folder and the server therefore never carry
    ''' over between tests.
    ''' </summary>
    Private ReadOnly _db As New StandIn()
    ''' <summary>
    ''' Both plugin folders sit under the StandIn folder, so Dispose removes them along with the
    ''' databases.
    ''' </summary>
    Private ReadOnly _out As String = Path.Combine(_db.Folder, "out")
    Private ReadOnly _in As String = Path.Combine(_db.Folder, "in")

    Public Sub Dispose() Implements IDisposable.Dispose
        _db.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a write-only configuration at index 01 for firm A01, machine K1 and store 01. Any
    ''' extra name/value pairs are appended after these defaults.
    ''' </summary>
    Private Sub Writer(ParamArray settings As String())
        _db.Configure("Kardex", 1, {"AZI", "A01", "MAC", "K1", "MAG", "01", "WRITE", "1", "PATH_DEST", _out, "FILENAME_PREFIX", "ART"}.Concat(settings).ToArray())
    End Sub

    ''' <summary>
    ''' Builds a read-only configuration at index 01 that picks up *.txt files. The source folder is
    ''' created here because the tests write their stock files into it before running.
    ''' </summary>
    Private Sub Reader(ParamArray settings As String())
        _db.Configure("Kardex", 1, {"AZI", "A01", "MAC", "K1", "MAG", "01", "READ", "1", "PATH_SRC", _in, "FILE_FILTER", "*.txt"}.Concat(settings).ToArray())
        Directory.CreateDirectory(_in)
    End Sub

    ''' <summary>
    ''' The description is built in SQL as 'Desc ' followed by the code, so ART1 becomes "Desc
    ''' ART1". DTINS is the insert time that the tests place before or after LASTWRITE.
    ''' </summary>
    Private Sub Article(code As String, articleClass As String, inserted As String)
        _db.Execute("CONCEPT", "INSERT INTO A01_ART_ICO (CDART, ARDES, ARCLA, ARMAA, ARANN, AROBS, DTINS) VALUES ($code, 'Desc ' || $code, $class, 'S', 0, 0, $inserted)", code, articleClass, inserted)
    End Sub

    ''' <summary>
    ''' Assert.Single fails the test unless the output folder holds exactly one file.
    ''' </summary>
    Private Function ExportedLines() As String()
        Return File.ReadAllLines(Assert.Single(Directory.GetFiles(_out)))
    End Function

    <Fact>
    Public Sub ConfigurationCheckAlertsOnEachMissingSetting()
        ' Only AZI, WRITE and READ are set. Both directions are therefore on, and every setting
        ' either direction needs is missing.
        _db.Configure("Kardex", 1, "AZI", "A01", "WRITE", "1", "READ", "1")
        Dim output = _db.Run().Output
        ' Each missing setting must be reported on its own, not just the first one found.
        For Each parameter In {"MAC", "MAG", "PATH_DEST", "FILENAME_PREFIX", "PATH_SRC", "FILE_FILTER"}
            Assert.Contains($"[parameter: {parameter}]", output)
        Next
        Assert.Contains("No valid configuration found!", output)
        Assert.Contains("Kardex warehouse plugin execution is not allowed for configuration issues. [warehouse plugin prefix: AUTOSTOREREADER_Kardex] [configuration index: 01]", output)
    End Sub

    <Fact>
    Public Sub InvalidConfigurationIsSkippedAndTheNextRunsAndSavesItsLastSync()
        ' Configuration 1 lacks MAG. Configuration 2 is complete but has neither direction
        ' switched on, yet it must still run after the invalid one is skipped.
        _db.Configure("Kardex", 1, "AZI", "A01", "MAC", "K1")
        _db.Configure("Kardex", 2, "AZI", "A01", "MAC", "K2", "MAG", "01")
        Dim output = _db.Run().Output
        Assert.Contains("[parameter: MAG]", output)
        Assert.Contains("Kardex warehouse plugin executed. [configuration index: 02]", output)
        ' The last-sync setting is keyed by the MAC value under the firm. Only the configuration
        ' that ran gets one, and it starts with today's date in dd/MM/yyyy form.
        Assert.Null(_db.Setting("MACHINELINK_LASTSYNC_K1", "A01"))
        Assert.StartsWith(Date.Now.ToString("dd/MM/yyyy"), _db.Setting("MACHINELINK_LASTSYNC_K2", "A01"))
    End Sub

    <Fact>
    Public Sub ExportWritesTheChangedArticlesWithTheConfiguredSeparator()
        ' LASTWRITE holds DateTime ticks. ART1 and ART2 are inserted after it and OLD before it,
        ' so only the first two are exported.
        Writer("CSV_SEP", "|", "LASTWRITE", New Date(2025, 6, 1).Ticks.ToString())
        Article("OLD", "A", "2025-01-01 00:00:00")
        Article("ART1", "A", "2025-07-01 00:00:00")
        Article("ART2", "A", "2025-07-02 00:00:00")
        ' This description contains the configured separator, which the export writes escaped with
        ' a backslash.
        _db.Execute("CONCEPT", "UPDATE A01_ART_ICO SET ARDES = 'Two|parts' WHERE CDART = 'ART2'")
        _db.Run()

        Dim lines = ExportedLines()
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("ART1|Desc ART1|", lines(0))
        Assert.StartsWith("ART2|Two\|parts|", lines(1))
        Assert.Equal("ART", Path.GetFileName(Directory.GetFiles(_out)(0)).Substring(0, 3))
        ' The export file is written into a tmp subfolder first and then moved out, so tmp must
        ' end up empty.
        Assert.Empty(Directory.GetFiles(Path.Combine(_out, "tmp")))
        ' After a write, LASTWRITE is advanced past the newest exported insert time.
        Assert.True(CLng(_db.Setting("AUTOSTOREREADER_Kardex_01_LASTWRITE", "")) > New Date(2025, 7, 2).Ticks)
    End Sub

    <Fact>
    Public Sub ExportRules()
        ' CLASS_FILTER "A,B" takes two classes.
        Writer("CLASS_FILTER", "A,B")
        Article("ART1", "A", "2025-07-01 00:00:00")
        Article("ART2", "B", "2025-07-01 00:00:00")
        Article("ART3", "C", "2025-07-01 00:00:00")
        _db.Run()
        ' With no CSV_SEP set the fields are split on a semicolon. The codes are sorted before
        ' comparing, so the line order of the file does not matter.
        Assert.Equal({"ART1", "ART2"}, ExportedLines().Select(Function(line) line.Split(";"c)(0)).OrderBy(Function(code) code))

        ' With no article changed since, LASTWRITE stays as it was and no file is written.
        File.Delete(Directory.GetFiles(_out)(0))
        ' A tick count later than every article's insert time, so no article counts as changed.
        Dim lastWrite As String = New Date(2026, 1, 1).Ticks.ToString()
        _db.Setting("AUTOSTOREREADER_Kardex_01_LASTWRITE", "", lastWrite)
        _db.Run()
        Assert.Equal(lastWrite, _db.Setting("AUTOSTOREREADER_Kardex_01_LASTWRITE", ""))
        Assert.Empty(Directory.GetFiles(_out))

        ' A query that fails (a firm with no article table) is an error, not an export that found
        ' nothing.
        _db.Setting("AUTOSTOREREADER_Kardex_01_AZI", "", "B01")
        Dim output = _db.Run().Output
        Assert.Contains("Kardex warehouse plugin - Error on writing to automated warehouse", output)
        Assert.DoesNotContain("Kardex warehouse plugin executed.", output)
    End Sub

    <Fact>
    Public Sub ImportCreatesLocationsAndStockRowsAndUpdatesThemNextTime()
        Reader()
        Dim stock = Path.Combine(_in, "stock.txt")
        File.WriteAllLines(stock, {"MAGA;PROG;MAGA_VERT;CASSETTO;POSI;CELL;SLOT;ARTI;MATRICOLA;LOTTO;DT_LOTTO;DT_SCAD;TIPO_CELL;QT_PEZZI",
                                   "1;1;1;3;12;1;2;ART1;;;;;;5", "1;2;1;4;1;1;1;ART2;;;;;;7", "1;3;1;5;1;1;1;;;;;;;9"})
        _db.Run()
        ' The import creates each location in store 01 with UBAUT 1. The location code comes from
        ' CASSETTO, POSI, CELL and SLOT: the values 3, 12, 1, 2 give C3_P12_C1_S2. Neither the
        ' header nor the record with an empty article code yields a row.
        Assert.Equal({"C3_P12_C1_S2|01|1", "C4_P1_C1_S1|01|1"}, _db.Rows("CONCEPT", "SELECT CDUBI, CDMAG, UBAUT FROM A01_UBI_MAG ORDER BY CDUBI"))
        ' Each stock row gets TPMAG M and SQLAV -1, and its SUGIA carries the file's QT_PEZZI.
        Assert.Equal({"ART1|C3_P12_C1_S2|M|-1|5", "ART2|C4_P1_C1_S1|M|-1|7"}, _db.Rows("CONCEPT", "SELECT CDART, CDUBI, TPMAG, SQLAV, SUGIA FROM A01_ART_SAU ORDER BY CDART"))
        Assert.False(File.Exists(stock))
        ' A processed file leaves the source folder and is kept under _processed, then a year
        ' folder, then a day folder, with its name prefixed by stock_.
        Assert.Single(Directory.GetFiles(Path.Combine(_in, "_processed", Date.Now.ToString("yyyy"), Date.Now.ToString("yyyyMMdd")), "stock_*.txt"))

        ' The same locations again: the rows are updated, not doubled.
        File.WriteAllLines(stock, {"1;1;1;3;12;1;2;ART1;;;;;;2.5", "1;2;1;4;1;1;1;ART2;;;;;;8"})
        _db.Run()
        Assert.Equal({"ART1|2.5", "ART2|8"}, _db.Rows("CONCEPT", "SELECT CDART, SUGIA FROM A01_ART_SAU ORDER BY CDART"))
        ' The location count stays at two because both locations already exist.
        Assert.Equal(2, _db.Rows("CONCEPT", "SELECT * FROM A01_UBI_MAG").Count)
    End Sub

    <Fact>
    Public Sub ImportClearsTheStoresAutomatedStockFirstWhenAsked()
        ' CLEARSAU deletes stock rows at automated locations of the configured store before
        ' importing. The SHELF row (UBAUT 0) and the AUTO row of store 02 therefore survive.
        Reader("CLEARSAU", "1")
        _db.Execute("CONCEPT", "INSERT INTO A01_UBI_MAG (CDUBI, CDMAG, UBAUT) VALUES ('AUTO', '01', 1), ('SHELF', '01', 0)")
        _db.Execute("CONCEPT", "INSERT INTO A01_ART_SAU (TPMAG, CDMAG, CDART, SQLAV, CDUBI, SUGIA) VALUES ('M', '01', 'OLD', -1, 'AUTO', 1), ('M', '01', 'OLD', -1, 'SHELF', 1), ('M', '02', 'OLD', -1, 'AUTO', 1)")
        File.WriteAllLines(Path.Combine(_in, "stock.txt"), {"1;1;1;3;12;1;2;ART1;;;;;;5"})
        _db.Run()
        Assert.Equal({"02|AUTO", "01|C3_P12_C1_S2", "01|SHELF"}, _db.Rows("CONCEPT", "SELECT CDMAG, CDUBI FROM A01_ART_SAU ORDER BY CDUBI"))
    End Sub

    <Fact>
    Public Sub FileThatCannotBeCopiedStaysInTheSourceFolder()
        Reader()
        Dim stock = Path.Combine(_in, "stock.txt")
        File.WriteAllLines(stock, {"1;1;1;3;12;1;2;ART1;;;;;;5"})
        Dim output As String
        ' FileShare.None keeps the file locked during the run, so copying it for processing fails.
        ' The file stays in place and nothing is imported.
        Using New FileStream(stock, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            output = _db.Run().Output
        End Using
        Assert.Contains("Problems copying the file to be processed at the destination", output)
        Assert.True(File.Exists(stock))
        Assert.Empty(_db.Rows("CONCEPT", "SELECT * FROM A01_ART_SAU"))
    End Sub
End Class
