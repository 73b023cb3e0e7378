Imports Xunit

Public Class SchedulerTests
    <Fact>
    Public Sub LoadsSwitchedOnPluginsWithTheirSettingsAndReadsSavedSettingsBack()
        Using db As New StandIn()
            ' With nothing configured the run still exits with 0, but it reports that starting was
            ' aborted.
            Dim run = db.Run()
            Assert.Equal(0, run.ExitCode)
            Assert.Contains("LorvidorConceptToolsAutoStoreRea starting aborted", run.Output)

            Dim destination = IO.Path.Combine(db.Folder, "out")
            ' No LASTWRITE is set, so the article inserted below is exported on the first
            ' configured run.
            db.Configure("Kardex", 1, "AZI", "A01", "MAC", "K1", "MAG", "01", "WRITE", "1", "PATH_DEST", destination, "FILENAME_PREFIX", "ART")
            db.Execute("CONCEPT", "INSERT INTO A01_ART_ICO (CDART, ARDES, ARMAA, ARANN, AROBS, DTINS) VALUES ('ART1', 'First', 'S', 0, 0, '2025-01-01 10:00:00')")
            run = db.Run()
            Assert.Equal(0, run.ExitCode)
            Assert.Contains("Warehouse plugin added [name: Kardex]", run.Output)
            Assert.Contains("[machine (MAC): K1]", run.Output)
            ' The exported file is deleted, so an empty folder after the next run shows that
            ' nothing new was written.
            IO.File.Delete(Assert.Single(IO.Directory.GetFiles(destination)))

            ' LASTWRITE, saved by the plugin, is read back: nothing changed since, so nothing is
            ' exported.
            Assert.Equal(0, db.Run().ExitCode)
            Assert.Empty(IO.Directory.GetFiles(destination))
        End Using
    End Sub
End Class
