Imports System.Windows.Forms

Public Class HelpersTests
    Shared Sub New()
        ErrorReport.ShowMsgBox = False
    End Sub

    <Fact>
    Public Sub NumberAndTextHelpers()
        ' str2dbl and str2sng depend on the locale separators this call sets up.
        Utilities.InitLocaleSeparators()
        ' A comma or a dot is read as the thousands separator according to which one comes first,
        ' so both strings give 1234.5.
        Assert.Equal(1234.5, Utilities.str2dbl("1,234.5"))
        Assert.Equal(1234.5, Utilities.str2dbl("1.234,5"))
        Assert.Equal(0.25F, Utilities.str2sng("0,25"))
        ' Text that is not a number gives 0 rather than an exception.
        Assert.Equal(0.0, Utilities.str2dbl("abc"))
        Dim d As Date, s As Single, x As Double, i As Integer
        Assert.True(Utilities.String2Date("2026-12-15 10:11:12", d))
        Assert.Equal(New Date(2026, 12, 15, 10, 11, 12), d)
        Assert.False(Utilities.String2Date("not a date", d))
        ' The String2 converters return True and write their out argument on success, and return
        ' False on bad input.
        Assert.True(Utilities.String2Single("1.5", s) And Utilities.String2Double("2.5", x) And Utilities.String2Integer("7", i))
        Assert.False(Utilities.String2Integer("seven", i))
        ' F0 to F6 format with that many decimals.
        Assert.Equal("3|3.1|3.14|3.142|3.1416|3.14159|3.141593", String.Join("|", {Utilities.F0(Math.PI), Utilities.F1(Math.PI), Utilities.F2(Math.PI), Utilities.F3(Math.PI), Utilities.F4(Math.PI), Utilities.F5(Math.PI), Utilities.F6(Math.PI)}))
        ' Illegal characters become - by default, and choosing ? as the replacement is refused
        ' with ArgumentException.
        Assert.Equal("a-b-c", Utilities.ReplaceIllegalFilenameChars("a:b*c"))
        Assert.Throws(Of ArgumentException)(Function() Utilities.ReplaceIllegalFilenameChars("a", "?"c))
        ' ab2str stops at the first zero byte, so the 67 after it is dropped.
        Assert.Equal("AB", Utilities.ab2str(New Byte() {65, 66, 0, 67}))
        Assert.Equal(Drawing.Color.Gold, Utilities.TriStateResult2Color(TriStateResult.Marginal))
        Assert.Equal("FAIL", Utilities.TriStateResult2Name(TriStateResult.Fail))
        ' A TriStateResult value outside the enum has the name "".
        Assert.Equal("", Utilities.TriStateResult2Name(CType(9, TriStateResult)))
        Utilities.SaveAppSetting("Colour", "blue")
        Assert.Equal("blue", Utilities.GetAppSetting("Colour"))
        ' GetAppSetting returns the given default for a key that was never saved.
        Assert.Equal("none", Utilities.GetAppSetting("Missing", "none"))
    End Sub

    <Fact>
    Public Sub FormIsBroughtOnScreen()
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(-5000, -5000)}
        f.Show()
        ' EnsureFormInWorkingArea returns True when it had to move the form onto the primary
        ' working area, and False once the form is already inside it.
        Assert.True(Utilities.EnsureFormInWorkingArea(f))
        Assert.True(Screen.PrimaryScreen.WorkingArea.Contains(f.Location))
        Assert.False(Utilities.EnsureFormInWorkingArea(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub ProtocolHelpers()
        ' Hex items are read as 32-bit integers, so 0xFFFFFFFF gives −1; empty braces give a
        ' single 0, and bad hex throws FormatException.
        Assert.Equal({1, -1, &H3F800000}, ClarityList.Parse("{0x1,0xFFFFFFFF,0x3F800000}"))
        Assert.Equal({0}, ClarityList.Parse("{}"))
        Assert.Throws(Of FormatException)(Function() ClarityList.Parse("{0xZZ,0x1}"))
        ' ParseBytes reads hex digits without a 0x prefix.
        Assert.Equal(New Byte() {1, &HAB}, ClarityList.ParseBytes("{1,AB}"))
        Assert.Equal(New UShort() {65535}, ClarityList.ParseWORDs("{0xFFFF}"))
        Assert.Equal(New Short() {-1, 2}, ClarityList.ParseInt16s("{0xFFFF,0x2}"))
        ' The width pads to at least four digits, but −1 still prints all eight.
        Assert.Equal("{0x0001,0xFFFFFFFF}", ClarityList.FormatHex({1, -1}, 4))
        Assert.Equal("{0x00FF}", ClarityList.FormatHexWORD(New UShort() {255}, 4))
        Assert.Equal("{0xFFFE}", ClarityList.FormatHexInt16(New Short() {-2}, 4))
        Dim rest As String = Nothing
        ' ParseItem takes a word and then a bracket whose first three numbers form the route and
        ' whose remainder is the data, and it hands back the text after the bracket through rest.
        Dim item As ZenrazoProtocol.Item = ZenrazoProtocol.ParseItem("FieldIs[1,2,3,{/a},5] Alive[4,5,6]", rest)
        Assert.Equal("FieldIs", item.Word)
        Assert.Equal({1, 2, 3}, item.Route)
        Assert.Equal("{/a},5", item.Data)
        Assert.Equal("Alive[4,5,6]", rest)
        Assert.Equal("", ZenrazoProtocol.ParseItem(rest, rest).Data)
        ' A non-numeric route entry, or text with no bracket, gives Nothing.
        Assert.Null(ZenrazoProtocol.ParseItem("Bad[1,x,3]", rest))
        Assert.Null(ZenrazoProtocol.ParseItem("nothing", rest))
        ' Byte lists are little-endian groups of four per integer, so 78 56 34 12 gives
        ' 0x12345678, and formatting reverses that.
        Assert.Equal({&H12345678}, ZenrazoList.ParseByteListToIntArray("(0x78;0x56;0x34;0x12)"))
        Assert.Equal("(0x78;0x56;0x34;0x12;0x01;0x00;0x00;0x00)", ZenrazoList.FormatHexByteListFromInts({&H12345678, 1}))
        ' CCA byte pairs read high byte first, and the True flag swaps the pair.
        Assert.Equal({&H1234}, ZenrazoList.ParseCCAByteListToIntArray("(0x12;0x34)"))
        Assert.Equal({&H3412}, ZenrazoList.ParseCCAByteListToIntArray("(0x12;0x34)", True))
        Assert.Equal("(0x12;0x34)", ZenrazoList.FormatHexDualByteListFromUInt16s(New UShort() {&H1234}))
        Assert.Equal("(0xFF;0xFE)", ZenrazoList.FormatHexDualByteListFromInt16s(New Short() {-2}))
        Assert.Equal(New UShort() {&H1234}, ZenrazoList.ParseWORDsUINT16("(0x12;0x34)"))
        Assert.Equal(New Short() {-2}, ZenrazoList.ParseWORDsINT16("(0xFF;0xFE)"))
        ' ParseToAnswer returns the value after the comma, with the space trimmed.
        Assert.Equal("42", ZenrazoList.ParseToAnswer("{/output/1/pattern}, 42"))
        ' ToInt and ToSingle reinterpret bits, and 1.0F is 0x3F800000. Asking for more values than
        ' the array holds gives Nothing.
        Assert.Equal({&H3F800000}, Cast.ToInt(New Single() {1.0F}, 1))
        Assert.Equal(New Single() {1.0F}, Cast.ToSingle({&H3F800000}, 1))
        Assert.Null(Cast.ToSingle({1}, 2))
        ' Conversions on two threads at once each get their own values back.
        Dim wrong As Integer = 0
        ' Each iteration converts k and k+1 both ways and counts any result that does not return
        ' k+1.
        Threading.Tasks.Parallel.For(0, 20000, Sub(k) If Cast.ToSingle(Cast.ToInt(New Single() {k, k + 1}, 2), 2)(1) <> k + 1 Then Threading.Interlocked.Increment(wrong))
        Assert.Equal(0, wrong)
        Assert.Equal(CUShort(&HA12B), CRC.CCITT_CRC16(New UShort() {&H3132, &H3334, &H3536, &H3738}))
        ' An empty input returns 0xFFFF unchanged.
        Assert.Equal(CUShort(&HFFFF), CRC.CCITT_CRC16(New UShort() {}))
        Assert.Equal(5L, MathFunctions.RShiftLong(5, 0))
        Assert.True(IP.ValidIPAddress("10.1.2.3"))
        Assert.False(IP.ValidIPAddress("10.1"))
        Assert.False(IP.ValidIPAddress(""))
        ' A cube address is two characters, each a hex digit or the same wildcard repeated, with *
        ' allowed as the first character; a mixed 0-, three characters or Nothing are rejected.
        Assert.True(ClarityASCII.ValidCubeAddress("*1") And ClarityASCII.ValidCubeAddress("--") And ClarityASCII.ValidCubeAddress("0a"))
        Assert.False(ClarityASCII.ValidCubeAddress("0-") Or ClarityASCII.ValidCubeAddress("012") Or ClarityASCII.ValidCubeAddress(Nothing))
        Assert.True(ClarityASCII.ValidPosition("mid.center"))
        Assert.False(ClarityASCII.ValidPosition("middle"))
        ' *2 is a valid matrix address but not a matrix ID, A5 is not a valid address, and quad
        ' IDs accept lower case.
        Assert.True(MatrixDisplay.ValidMatrixAddress("*2") And MatrixDisplay.ValidMatrixID("b3") And MatrixDisplay.ValidQuadID("p"))
        Assert.False(MatrixDisplay.ValidMatrixID("*2") Or MatrixDisplay.ValidMatrixAddress("A5") Or MatrixDisplay.ValidQuadID("Q"))
    End Sub

    <Fact>
    Public Sub PatternNames()
        Assert.Equal("CYAN2", Display.Pattern2Name(Display.ePatterns.patCyan2))
        ' Patterns without a name map to UNKNOWN.
        Assert.Equal("UNKNOWN", Display.Pattern2Name(Display.ePatterns.patGrid))
        For Each p As Display.ePatterns In {Display.ePatterns.patGreen, Display.ePatterns.patMagenta, Display.ePatterns.patNone, Display.ePatterns.patUnknown}
            ' Converting to a colour and back returns the same pattern, and a colour with no
            ' pattern gives patUnknown.
            Assert.Equal(p, Display.Color2Pattern(Display.Pattern2Color(p)))
        Next
        Assert.Equal(Display.ePatterns.patUnknown, Display.Color2Pattern(Drawing.Color.Pink))
        Assert.Equal("RED", Display.ColorTarget2String(eCOLORTARGET.ctRED))
        Assert.Null(Display.ColorTarget2String(eCOLORTARGET.INVALID_TARGET))
        ' Profile 6 is accepted and 7 is not.
        Assert.True(Display.IsValidProfile(6))
        Assert.False(Display.IsValidProfile(7))
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndReported()
        ErrorReport.ReportErr(12, "here", "bad thing")
        ' ReportErr appends the code, the place and the message as one ErrorLog line;
        ' ReportException does the same with code 0.
        Assert.Equal({"12", "here", "bad thing"}, ErrorReport.ErrorLog(ErrorReport.ErrorLog.LineCount - 1).items)
        ErrorReport.ReportException(New InvalidOperationException("worse"), "there")
        Assert.Equal({"0", "there", "worse"}, ErrorReport.ErrorLog(ErrorReport.ErrorLog.LineCount - 1).items)
        Dim reporter As New Reporter
        Util.SetExceptionReporter(reporter)
        ' The registered reporter receives the context, then " EXCEPTION: ", then the inner
        ' message. After the reporter is cleared with Nothing, later reports do not reach it.
        Util.ReportException("boom", New Exception("inner"))
        Assert.Equal("boom EXCEPTION: inner", reporter.Last)
        Util.SetExceptionReporter(Nothing)
        Util.ReportException("quiet", New Exception("x"))
        Assert.Equal("boom EXCEPTION: inner", reporter.Last)
    End Sub

    ''' <summary>
    ''' Keeps only the last text passed to Message, so the test can read what Util forwarded.
    ''' </summary>
    Public Class Reporter
        Public Last As String
        Public Sub Message(ByVal s As String)
            Last = s
        End Sub
    End Class

    <Fact>
    Public Sub SortingPortsAndGeometry()
        Dim dir As String = CsvFileTests.TempDir()
        Dim files As New List(Of FileInfo)
        For Each n As String In {"b.csv", "a.csv", "c.csv"}
            File.WriteAllText(Path.Combine(dir, n), "")
            files.Add(New FileInfo(Path.Combine(dir, n)))
        Next
        ' c.csv is made the oldest file, so sorting by write time and by full name checks which
        ' way the True flag turns the order.
        File.SetLastWriteTime(files(2).FullName, Now.AddDays(-1))
        Dim arr() As FileInfo = files.Select(Function(f) New FileInfo(f.FullName)).ToArray()
        Array.Sort(arr, New FileInfoComparer(FileInfoComparer.HowToCompare.byName))
        Assert.Equal({"a.csv", "b.csv", "c.csv"}, arr.Select(Function(f) f.Name))
        ' With True, the oldest file sorts last and full names sort in descending order.
        Array.Sort(arr, New FileInfoComparer(FileInfoComparer.HowToCompare.byLastWriteTime, True))
        Assert.Equal("c.csv", arr.Last().Name)
        Array.Sort(arr, New FileInfoComparer(FileInfoComparer.HowToCompare.byFullName, True))
        Assert.Equal("c.csv", arr.First().Name)
        Assert.Equal(0, New FileInfoComparer(FileInfoComparer.HowToCompare.byName).Compare("a", arr(0)))

        Dim combo As New ComboBox
        combo.Items.Add("stale")
        ' InitCombo clears any stale items before filling the box, and InitList puts one entry per
        ' port that SerialPort reports.
        ComPort.InitCombo(combo)
        Assert.False(combo.Items.Contains("stale"))
        Dim list As New ListBox
        ComPort.InitList(list)
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length, list.Items.Count)

        Dim p As New fPoint
        ' The two diagonals of the 2×2 square cross at (1,1); parallel lines do not intersect.
        Assert.True(Line.Intersect(New fLine2Pts(0, 0, 2, 2), New fLine2Pts(0, 2, 2, 0), p))
        Assert.Equal(1.0, p.x, 9)
        Assert.Equal(1.0, p.y, 9)
        Assert.False(Line.Intersect(New fLine2Pts(0, 0, 1, 1), New fLine2Pts(0, 1, 1, 2), p))
        ' The vertical line x = 3 meets y = x at y = 3, beyond the end of the second segment, so
        ' the lines are treated as unbounded. Two vertical lines do not meet.
        Assert.True(Line.Intersect(New fLine2Pts(3, 0, 3, 9), New fLine2Pts(0, 0, 2, 2), p))
        Assert.Equal(3.0, p.y, 9)
        Assert.False(Line.Intersect(New fLine2Pts(3, 0, 3, 9), New fLine2Pts(4, 0, 4, 1), p))
        Assert.True(New fLine2Pts(1, 0, 1, 5).IsVertical)
        ' From the point (1,1) and slope 4, the y-intercept is 1 − 4·1 = −3.
        Assert.Equal(-3.0, New fLinePtSlope(1, 1, 4).yint)
        ' A quarter of the way from (0,0) to (10,20) is (2.5, 5); on the vertical line from (1,0)
        ' to (1,10), halfway gives y = 5.
        Assert.True(Line.GetPoint(0, 0, 10, 20, 0.25, p))
        Assert.Equal(2.5, p.x)
        Assert.Equal(5.0, p.y)
        Assert.True(Line.GetPoint(1, 0, 1, 10, 0.5, p))
        Assert.Equal(5.0, p.y)
    End Sub
End Class
