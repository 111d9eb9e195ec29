''' <summary>
''' Checks CSVDataStore file naming in a fresh temp folder, the log that OpenDataStoreAndLog starts,
''' and the setup and measurement files built on the store. Names are made of fields joined by ##: a
''' prefix, the store's UserName, and then a date, time or two-digit sequence as each method needs.
''' The setup and measurement tests write through the store and then reopen the same FileInfo, so
''' they check what reaches disk as well as what stays in memory.
''' </summary>
Public Class DataStoreTests
    Shared Sub New()
        ErrorReport.ShowMsgBox = False
    End Sub

    <Fact>
    Public Sub StoreNamesItsFiles()
        Dim dir As String = Path.Combine(CsvFileTests.TempDir(), "sub")
        Dim ds As New CSVDataStore(dir)
        Assert.True(Directory.Exists(dir))
        Assert.Throws(Of DirectoryNotFoundException)(Function() New CSVDataStore(Path.Combine(dir, "no"), False))
        Dim today As String = Format(Now, "yyyy-MM-dd")
        Dim daily As FileInfo = ds.GetDailyFileInfo("Run")
        ' The daily name is prefix##user##date.csv, and the file is created on disk when it is
        ' asked for.
        Assert.Equal("Run##" & ds.UserName & "##" & today & ".csv", daily.Name)
        Assert.True(daily.Exists)
        ' Each call for a new daily sequential file counts up from 01, so a second call gives 02.
        Assert.EndsWith("##01.csv", ds.GetNewDailySequentialFileInfo("Run").Name)
        Assert.EndsWith("##02.csv", ds.GetNewDailySequentialFileInfo("Run").Name)
        Assert.Matches("^Shot##.+##\d{4}-\d\d-\d\d \d\d\.\d\d\.\d\d\.csv$", ds.GetFileInfo("Shot").Name)
        Assert.Equal("Cal##" & ds.UserName & ".csv", ds.GetFileInfo_NoDate("Cal").Name)
        ' The plain name replaces the colon with an underscore, and GetExistingFileExact finds
        ' that file but returns Nothing for a missing name.
        Assert.Equal("a_b.csv", ds.GetFileInfo_Plain("a:b").Name)
        Assert.NotNull(ds.GetExistingFileExact("a_b.csv", True))
        Assert.Null(ds.GetExistingFileExact("none.csv", False))
        ' The three Run files are the daily one and the two sequential ones.
        Assert.Equal(3, ds.GetFiles("Run").Length)
        File.SetLastWriteTime(Path.Combine(ds.DirectoryPath, "Cal##" & ds.UserName & ".csv"), Now.AddDays(1))
        ' Cal's write time is moved a day ahead, so with an empty prefix FindLatestFileInfo picks
        ' it. A prefix with no match gives Nothing.
        Assert.StartsWith("Cal", ds.FindLatestFileInfo("").Name)
        Assert.Null(ds.FindLatestFileInfo("zz"))
        ' GetFileNameParts splits the name on ## and then splits off the extension.
        Assert.Equal({"Run", ds.UserName, today, "csv"}, CSVDataStore.GetFileNameParts(daily))
    End Sub

    <Fact>
    Public Sub DataStoreAndLog()
        Dim ds As CSVDataStore = Nothing
        Dim log As New Log
        Assert.True(CSVDataStore.OpenDataStoreAndLog(ds, log, CsvFileTests.TempDir()))
        Dim text As String = File.ReadAllText(log.FileInformation.FullName)
        Assert.StartsWith("Log##", log.FileInformation.Name)
        Assert.Contains("Program Startup:", text)
        Assert.Contains("Library:,ClarityLibrary", text)
        Assert.Contains("Locale:", text)
        Assert.True(log.CheckApplicationVersion(log.FileInformation.FullName))
        Dim versions As String = Path.Combine(ds.DirectoryPath, "versions.csv")
        ' The version file repeats the program name from the log's first line but expects a
        ' different version, so the check fails and logs a warning.
        File.WriteAllText(versions, "Program Startup:," & log(0).items(1) & ",0.0.0.1" & vbCrLf)
        Using boxes As New MessageBoxes
            Assert.False(log.CheckApplicationVersion(versions))
            Assert.False(log.CheckApplicationVersion(Path.Combine(ds.DirectoryPath, "none.csv")))
            log.Warn("careful", "really")
            log.Warn("bare", Nothing)
            ' The two version checks and the two warnings together leave four closed message
            ' boxes.
            Assert.Equal(4, boxes.Closed.Count)
        End Using
        Assert.Contains("WARNING:,bare", File.ReadAllText(log.FileInformation.FullName))
        Assert.Contains("WARNING:,careful,really", File.ReadAllText(log.FileInformation.FullName))
        Assert.Contains("WARNING:,This program version does NOT match expected version:,0.0.0.1", File.ReadAllText(log.FileInformation.FullName))
    End Sub

    <Fact>
    Public Sub WallSetupRoundTrip()
        Dim ds As New CSVDataStore(CsvFileTests.TempDir())
        Dim setup As New WallSetupFile(ds, "Acme", "Lab 1")
        setup.Add("Customer Name:", "Acme Corp")
        setup.Add("Display IDs:", "01", "02")
        setup.Add("Display IDs:", "03")
        setup.Add("NOTE:", "hello")
        setup.Add("Colour:", "blue")
        ' An empty customer name throws, and so does opening an existing file whose name is not a
        ' wall setup name.
        Assert.Throws(Of ArgumentException)(Function() New WallSetupFile(ds, "", "x", False))
        Assert.Throws(Of ArgumentException)(Function() New WallSetupFile(ds.GetFileInfo_Plain("Other")))
        Dim back As New WallSetupFile(setup.FileInformation)
        Assert.Equal("Acme", back.CustomerName)
        Assert.True(back.SiteNameMatches("Lab 1"))
        Dim notes As New List(Of String)
        AddHandler back.Scan_Note, Sub(l) notes.Add(l(1))
        AddHandler back.Scan_Other, Sub(l) notes.Add(l(0))
        Dim w As New Wall
        w.SetDisplayTypeClarity()
        ' ScanData gathers every Display IDs: line into the wall's ID list, passes NOTE: lines to
        ' Scan_Note and unrecognised keys to Scan_Other, and reads the Customer Name: line that
        ' CustomerNameMatches then compares against.
        back.ScanData(w)
        Assert.Equal("01,02,03", w.IDList)
        Assert.True(back.CustomerNameMatches("Acme Corp"))
        Assert.Equal({"hello", "Colour:"}, notes)
        Dim plain As New WallSetupFile(ds, "A/B", "S", False)
        ' The slash in the customer name becomes an underscore in the file name, yet the original
        ' text still matches when the file is read back.
        Assert.Equal("WallSetup##A_B##S##" & ds.UserName & ".csv", plain.FileInformation.Name)
        Assert.True(New WallSetupFile(plain.FileInformation).CustomerNameMatches("A/B"))
    End Sub

    <Fact>
    Public Sub WallMeasurementRecordsAndStatistics()
        Dim ds As New CSVDataStore(CsvFileTests.TempDir())
        Dim f As New WallMeasurementFile(ds)
        f.Add("01", "WHITE", "Yxy=", "300", "0.31", "0.33")
        f.Add("02", "WHITE", "Yxy=", "200", "0.29", "0.35")
        f.Add("03", "WHITE", "Yxy=", "250", "0.9", "0.9")
        f.Add("01", "RED", "Yxy=", "60", "0.64", "0.33")
        f.Add("garbage")
        Dim recs() As WallMeasurementRecord = f.GetColorRecords(Display.ePatterns.patWhite)
        Assert.Equal(3, recs.Length)
        Assert.False(recs(2).ColorIsValid)
        Dim mn, mx As MinOrMaxWithIds, avg, plus, minus As ColorSpace.TypeYxy
        ' All three white records are counted, the invalid one included: Y averages
        ' (300+200+250)/3 = 250, with the minimum on 02 and the maximum on 01.
        Assert.Equal(3, f.MinMaxAverage(recs, mn, mx, avg, plus, minus))
        Assert.Equal(250.0, avg.Y1)
        Assert.Equal("02", mn.Y1ID)
        Assert.Equal("01", mx.Y1ID)
        ' The maximum sits (300−250)/250 = 20% above the average.
        Assert.Equal(20.0, plus.Y1, 6)
        ' The x values of the maximum and minimum records are 0.31 and 0.29, a difference of 0.02.
        Assert.Equal(0.02, mx.Yxy.x - mn.Yxy.x, 6)
        Dim item As New WallMeasurementListItem(f.FileInformation)
        Assert.StartsWith(ds.UserName & " ", item.ToString())
        ' The reread file holds five lines, the garbage line included.
        Assert.Equal(5, item.DataFile.LineCount)
        Dim cca As New EverestCCAResultsFile(ds, "123", "X1")
        ' The second constructor argument comes after the third in the name, and an empty second
        ' argument throws.
        Assert.StartsWith("CCAResults##X1##123##", cca.FileInformation.Name)
        Assert.Throws(Of ArgumentException)(Function() New EverestCCAResultsFile(ds, "", "X1"))
        Dim wm As New WallMeasurement
        Dim yxy As New ColorSpace.FullYxySet
        yxy.White.Y1 = 5
        wm.Add("01", yxy)
        Assert.Equal(5.0, wm.GetColors("01").White.Y1)
        ' Adding the same ID twice throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() wm.Add("01", yxy))
    End Sub
End Class
