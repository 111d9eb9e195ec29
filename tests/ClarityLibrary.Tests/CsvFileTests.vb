''' <summary>
''' Checks CSVLine, CSVArray and CSVFile, the library's comma-separated text types. CSVLine quotes
''' items that hold the separator or a quote and doubles the inner quotes. CSVArray reads an
''' optional leading timestamp and raises AddLine with each new index. CSVFile writes Add, Insert,
''' Update and RemoveAt through to disk, except AddNoCommit, which waits for Commit. TempDir creates
''' a fresh, uniquely named folder under the system temp path, and DataStoreTests reuses it, so no
''' test sees another test's files.
''' </summary>
Public Class CsvFileTests
    Shared Sub New()
        ErrorReport.ShowMsgBox = False
    End Sub

    Friend Shared Function TempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "clarity-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub LinesFormatAndFind()
        Dim line As New CSVLine({"a", "b,c", "say ""x"""})
        line.timestamp = New DateTime(2026, 1, 2, 3, 4, 5)
        Assert.Equal("a;b,c;say ""x""", line.ItemsString(";"))
        ' With the timestamp flag set, the time is written first; items holding the separator or a
        ' quote are wrapped in quotes, with inner quotes doubled.
        Assert.Equal("2026-01-02 03:04:05,a,""b,c"",""say """"x""""""", line.AsString(",", True))
        Assert.Equal("""q""""""", CSVLine.Enquote("q"""))
        Assert.Equal("", CSVLine.Enquote(Nothing))
        Assert.Equal(1, line.IndexOf("b,c"))
        Assert.Equal(-1, line.IndexOf("z"))
        Assert.Equal("a", line.ItemAt(0))
        ' A quote character cannot serve as the separator, and asking for one throws.
        Assert.Throws(Of Exception)(Function() line.ItemsString("""", True))
    End Sub

    <Fact>
    Public Sub ArrayReadsQuotedItemsAndTimestamps()
        Dim arr As New CSVArray
        Dim added As Integer = -1
        AddHandler arr.AddLine, Sub(i, l) added = i
        Dim fallback As New DateTime(2000, 1, 1)
        ' The text has no leading date, so the fallback becomes the timestamp. A doubled quote
        ' inside a quoted item reads back as one quote.
        Assert.True(arr.AddLineFromText("a,""b,""""c"""""",d", fallback))
        Assert.Equal({"a", "b,""c""", "d"}, arr(0).items)
        Assert.Equal(fallback, arr(0).timestamp)
        ' A leading field that parses as a date becomes the timestamp rather than an item, and the
        ' trailing comma yields an empty last item.
        Assert.True(arr.AddLineFromText("2026-03-04 05:06:07,x,", fallback))
        Assert.Equal({"x", ""}, arr(1).items)
        Assert.Equal(New DateTime(2026, 3, 4, 5, 6, 7), arr(1).timestamp)
        Assert.False(arr.AddLineFromText("", fallback))
        arr.Add("new")
        Assert.Equal(2, added)
        arr.Insert(0, "first")
        Assert.Equal(0, added)
        Assert.True(arr.RemoveAt(1))
        Assert.Equal({"first", "x", "new"}, Enumerable.Range(0, arr.LineCount).Select(Function(i) arr(i).items(0)))
        ' An index past the end returns a line whose items are Nothing rather than throwing.
        Assert.Null(arr(7).items)
        Assert.Throws(Of FileNotFoundException)(Function() New CSVArray(Path.Combine(TempDir(), "none.csv"), fallback))
    End Sub

    <Fact>
    Public Sub FileKeepsDiskAndMemoryInStep()
        Dim fi As New FileInfo(Path.Combine(TempDir(), "f.csv"))
        Dim csv As New CSVFile(fi)
        Dim events As New List(Of Integer)
        AddHandler csv.AddLine, Sub(i, l) events.Add(i)
        csv.Add("01", "one")
        csv.Add("02", "two")
        Assert.Equal(2, File.ReadAllLines(fi.FullName).Length)
        ' AddNoCommit leaves the disk file at two lines and sets UpdatesPending until Commit.
        csv.AddNoCommit("03", "three")
        Assert.True(csv.UpdatesPending)
        Assert.Equal(2, File.ReadAllLines(fi.FullName).Length)
        csv.Insert(0, "00", "zero")
        Assert.True(csv.Update("02", "deux"))
        Assert.False(csv.Update("09", "neuf"))
        ' UpdateOrAdd returns True when it updated an existing key and False when it appended one.
        Assert.True(csv.UpdateOrAdd("01", "un"))
        Assert.False(csv.UpdateOrAdd("04", "quatre"))
        Assert.True(csv.RemoveAt(0))
        Assert.False(csv.RemoveAt(10))
        csv.Commit()
        ' The events are 0 and 1 for the two Adds, 0 for the Insert, and 4 for the appended 04.
        ' AddNoCommit raises none.
        Assert.Equal({0, 1, 0, 4}, events)
        Assert.Equal(1, csv.Find("02"))
        ' Update replaced the second item, so the old pair 02,two no longer matches.
        Assert.Equal(-1, csv.Find("02", "two"))
        Dim reread As New CSVFile(New FileInfo(fi.FullName))
        Assert.Equal({"01,un", "02,deux", "03,three", "04,quatre"}, Enumerable.Range(0, reread.LineCount).Select(Function(i) reread(i).ItemsString()))
        File.AppendAllText(fi.FullName, "05,five" & vbCrLf)
        csv.ForceRead()
        Assert.Equal(5, csv.LineCount)
        ' A shorter line before the match does not end the search.
        csv.Add("06")
        csv.Add("06", "six")
        Assert.Equal(6, csv.Find("06", "six"))
        Assert.Equal(fi.FullName, csv.FileInformation.FullName)
    End Sub
End Class
