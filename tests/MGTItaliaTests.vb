Imports Xunit

Public Class MGTItaliaTests
    Implements IDisposable

    Private ReadOnly _db As New StandIn()

    Public Sub New()
        ' The customer code in SYS_LIC gates the plugin. The last test changes it to show that
        ' neither database is touched otherwise.
        _db.Execute("CONCEPT", "INSERT INTO SYS_LIC (LICOD, LIAZE) VALUES ('CPT', '000885')")
        ' PRE (CASEG -1) takes stock out and VER (CASEG 1) puts it in. The firm settings below
        ' name them as the fallback for a configuration without CAU_GET and CAU_LET.
        _db.Execute("CONCEPT", "INSERT INTO A01_CAU_MAG (CDCAU, CADES, CASEG) VALUES ('PRE', 'Get', -1), ('VER', 'Let', 1)")
        _db.Setting("STORE_ARTIC_CAU_MAG_PRELIEVO", "A01", "PRE")
        _db.Setting("STORE_ARTIC_CAU_MAG_VERSAMENTO", "A01", "VER")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _db.Dispose()
    End Sub

    Private Sub Configure(index As Integer, ParamArray settings As String())
        ' SERVERNAME uses the StandIn port, so the plugin reaches the MGT database through the
        ' same server as CONCEPT. MAC is M followed by the index, so configuration 1 uses machine
        ' M1.
        _db.Configure("MGTItalia", index, {"AZI", "A01", "MAC", $"M{index}", "MAG", "01", "SERVERNAME", $"127.0.0.1,{_db.Port}", "DATABASENAME", "MGT", "USERNAME", "sa", "PASSWORD", "sa"}.Concat(settings).ToArray())
    End Sub

    Private Sub Article(code As String, barcode As String, description As String, cost As Double, price As Double)
        ' The code row's CODES carries the description that the export sends as the article name;
        ' ARDES is just the code. DTMDF is fixed so tests can move it before LASTWRITE.
        _db.Execute("CONCEPT", "INSERT INTO A01_ART_ICO (CDART, ARDES, ARMAA, ARCOS, ARPRZ, DTMDF) VALUES ($code, $code, 'S', $cost, $price, '2025-07-01 00:00:00')", code, cost, price)
        _db.Execute("CONCEPT", "INSERT INTO A01_ART_COD (CDART, CDCOD, COTIP, COTPC, CODES) VALUES ($code, $barcode, 'I', 'PER', $description)", code, barcode, description)
    End Sub

    Private Sub Report(code As String, quantity As Double, Optional supplier As String = "")
        ' The report row gets 'Desc ' plus the code as its description and 'B' plus the code as
        ' its barcode; the supplier is empty unless one is given.
        _db.Execute("MGT", "INSERT INTO ['All_locations_report'] VALUES ($code, 'Desc ' || $code, $supplier, 'B' || $code, $quantity)", code, supplier, quantity)
    End Sub

    Private Sub Balance(code As String, quantity As Double)
        ' Sets the book balance of store 01 that alignment compares with the report quantity.
        _db.Execute("CONCEPT", "INSERT INTO A01_ART_SAL (CDART, TPMAG, CDMAG, SQLAV, SAGIA) VALUES ($code, 'M', '01', -1, $quantity)", code, quantity)
    End Sub

    Private Function Movements() As List(Of String)
        Return _db.Rows("CONCEPT", "SELECT MRART, MRCAM, MRQTA FROM A01_MOV_MAG ORDER BY MMID")
    End Function

    Private Function Balances() As List(Of String)
        Return _db.Rows("CONCEPT", "SELECT CDART, SAGIA FROM A01_ART_SAL ORDER BY CDART")
    End Function

    ''' <summary>
    ''' TMP_CPT_SYN in the MGT database holds, per article, the quantity last aligned.
    ''' </summary>
    Private Function Tracked() As List(Of String)
        Return _db.Rows("MGT", "SELECT MAART, MAGIA FROM TMP_CPT_SYN ORDER BY MAART")
    End Function

    <Fact>
    Public Sub ConfigurationCheckFallsBackToTheFirmsCausesAndSkipsAConfigurationWithout()
        Configure(1)
        ' Firm A02 has neither configuration causes nor firm settings, so configuration 2 is
        ' blocked. Configuration 1 falls back to the causes of A01.
        Configure(2, "AZI", "A02")
        Dim output = _db.Run().Output
        Assert.Contains("[stock movement cause get (CAU_GET): PRE] [stock movement cause let (CAU_LET): VER]", output)
        Assert.Contains("Stock movement cause get not configured. [parameter: CAU_GET] [parameter: STORE_ARTIC_CAU_MAG_PRELIEVO]", output)
        Assert.Contains("Stock movement cause let not configured.", output)
        Assert.Contains("MGT Italia warehouse plugin execution is not allowed for configuration issues. [warehouse plugin prefix: AUTOSTOREREADER_MGTItalia] [configuration index: 02]", output)
        Assert.StartsWith(Date.Now.ToString("dd/MM/yyyy"), _db.Setting("MACHINELINK_LASTSYNC_M1", "A01"))
        Assert.Null(_db.Setting("MACHINELINK_LASTSYNC_M2", "A02"))
    End Sub

    <Fact>
    Public Sub ExportSendsTheChangedArticlesCodesWithTheirPrices()
        ' LASTWRITE is set before the articles' DTMDF. ART3 and OLD are then pushed back before
        ' it, so only ART1 and ART2 are sent.
        Configure(1, "WRITE", "1", "LASTWRITE", New Date(2025, 6, 1).Ticks.ToString())
        Article("ART1", "801", "First", 1.5, 3)
        Article("ART2", "802", "Second", 2, 4)
        Article("ART3", "803", "Variazione codice articolo ART0", 9, 9)
        _db.Execute("CONCEPT", "UPDATE A01_ART_ICO SET DTMDF = '2025-01-01 00:00:00' WHERE CDART = 'ART3'")
        Article("OLD", "804", "Old", 9, 9)
        _db.Execute("CONCEPT", "UPDATE A01_ART_ICO SET DTMDF = '2025-01-01 00:00:00' WHERE CDART = 'OLD'")
        _db.Run()
        ' Each sent row carries code, name, barcode, cost as Price and sale price as SellPrice,
        ' with bSync 0.
        Assert.Equal({"ART1|First|801|1.5|3|0", "ART2|Second|802|2|4|0"}, _db.Rows("MGT", "SELECT [Art Info Supplier], [Art Name Title], Barcode, Price, SellPrice, bSync FROM GOODS_ITEM ORDER BY 1"))
        Assert.True(CLng(_db.Setting("AUTOSTOREREADER_MGTItalia_01_LASTWRITE", "")) > New Date(2025, 7, 1).Ticks)
    End Sub

    <Fact>
    Public Sub ExportUpdatesAnUnsyncedRowAndAddsToASyncedOne()
        Configure(1, "WRITE", "1")
        Article("ART1", "801", "First", 1.5, 3)
        Article("ART2", "802", "Second", 2, 4)
        ' The ART1 row is unsynced (bSync 0), so it is overwritten in place. The ART2 row is
        ' already synced (bSync 1), so it is kept and a new unsynced row is added.
        _db.Execute("MGT", "INSERT INTO GOODS_ITEM ([Art Info Supplier], Barcode, Price, SellPrice, bSync) VALUES ('ART1', '801', 1, 1, 0), ('ART2', '802', 1, 1, 1)")
        _db.Run()
        Assert.Equal({"ART1|1.5|3|0", "ART2|1|1|1", "ART2|2|4|0"}, _db.Rows("MGT", "SELECT [Art Info Supplier], Price, SellPrice, bSync FROM GOODS_ITEM ORDER BY 1, 4 DESC"))
    End Sub

    <Fact>
    Public Sub AlignmentCreatesArticlesPostsDifferencesAndZeroesDroppedArticles()
        Configure(1, "READ", "1")
        ' The new article gets linked to supplier F1, the record matched from the report's
        ' supplier column.
        _db.Execute("CONCEPT", "INSERT INTO A01_CON_TRO (CDCON, CORAS) VALUES ('F1', 'Acme Spa')")
        Article("ART1", "801", "First", 1, 1)
        Balance("ART1", 10)
        Report("ART1", 7)
        Report("NEW1", 4, "Acme")
        _db.Run()
        Assert.Equal({"NEW1|NEW1 - Desc NEW1|Desc NEW1|S"}, _db.Rows("CONCEPT", "SELECT CDART, ARCDR, ARDES, ARMAA FROM A01_ART_ICO WHERE CDART = 'NEW1'"))
        Assert.Equal({"NEW1|BNEW1|I|PER"}, _db.Rows("CONCEPT", "SELECT CDART, CDCOD, COTIP, COTPC FROM A01_ART_COD WHERE CDART = 'NEW1'"))
        Assert.Equal({"NEW1|F1"}, _db.Rows("CONCEPT", "SELECT CDART, CDCON FROM A01_ART_FOR"))
        Assert.Equal({"ARDEC|Desc NEW1", "ARDES|Desc NEW1"}, _db.Rows("CONCEPT", "SELECT FDNAM, LNTXT FROM SYS_LNG WHERE TBKEY = 'NEW1' ORDER BY FDNAM"))
        ' ART1 has a book balance of 10 against a report of 7, which posts a PRE of 3. NEW1 has no
        ' balance against a report of 4, which posts a VER of 4.
        Assert.Equal({"ART1|PRE|3", "NEW1|VER|4"}, Movements())
        Assert.Equal({"ART1|7", "NEW1|4"}, Balances())
        Assert.Equal({"ART1|7", "NEW1|4"}, Tracked())

        ' Second pass: an article gone from the report ends at balance 0 and untracked.
        _db.Execute("MGT", "DELETE FROM ['All_locations_report'] WHERE [Customer Product] = 'ART1'")
        _db.Run()
        ' ART1 is now absent from the report, so its book balance of 7 is taken out with a PRE of
        ' 7.
        Assert.Equal({"ART1|PRE|3", "NEW1|VER|4", "ART1|PRE|7"}, Movements())
        Assert.Equal({"ART1|0", "NEW1|4"}, Balances())
        Assert.Equal({"NEW1|4"}, Tracked())
    End Sub

    <Fact>
    Public Sub AlignmentRules()
        Configure(1, "READ", "1")
        ' Equal quantities post no movement, but the article is tracked.
        Article("ART1", "801", "First", 1, 1)
        Balance("ART1", 5)
        Report("ART1", 5)
        ' A negative book balance of an article dropped from the report is brought up to zero.
        Article("ART2", "802", "Second", 1, 1)
        Balance("ART2", -2)
        _db.Execute("MGT", "INSERT INTO TMP_CPT_SYN (MAART, MAGIA) VALUES ('ART2', 3)")
        _db.Run()
        ' ART1 matches the report at 5, so it gets no movement. ART2 was tracked but is not
        ' reported, so its balance of -2 gets a VER of 2 that brings it to 0.
        Assert.Equal({"ART2|VER|2"}, Movements())
        Assert.Equal({"ART1|5", "ART2|0"}, Balances())
        Assert.Equal({"ART1|5"}, Tracked())
    End Sub

    <Fact>
    Public Sub AnotherCustomerCodeLeavesBothDatabasesUntouched()
        ' A different customer code turns off both export and alignment, although the
        ' configuration asks for both.
        _db.Execute("CONCEPT", "UPDATE SYS_LIC SET LIAZE = '000001'")
        Configure(1, "READ", "1", "WRITE", "1")
        Article("ART1", "801", "First", 1, 1)
        Balance("ART1", 10)
        Report("ART1", 7)
        Report("NEW1", 4)
        _db.Run()
        Assert.Empty(_db.Rows("MGT", "SELECT * FROM GOODS_ITEM"))
        Assert.Empty(Tracked())
        Assert.Empty(Movements())
        Assert.Equal({"ART1|10"}, Balances())
        Assert.Equal(1, _db.Rows("CONCEPT", "SELECT * FROM A01_ART_ICO").Count)
    End Sub
End Class
