<Collection("Cubes")>
Public Class ClarityDisplayTests
    Private ReadOnly cubes As Cubes
    Private ReadOnly wall As Wall
    Private ReadOnly d As ClarityDisplay

    Public Sub New(ByVal fixture As Cubes)
        cubes = fixture
        wall = Cubes.OpenTcp("01,02,03")
        d = CType(wall.Display, ClarityDisplay)
        d.Address = "02"
    End Sub

    <Fact>
    Public Sub FieldsListsAndStrings()
        Assert.True(d.Ping())
        ' SetField is expected to return the value the cube now holds. The lower-case read on the
        ' next line shows that symbols are matched without regard to case.
        Assert.Equal("9", d.SetField("WHITE.PEAKING", "9"))
        Assert.Equal(9, d.GetFieldAsInteger("white.peaking"))
        Assert.True(d.ConfirmField("INDEX.DELAY", "2"))
        ' An unknown symbol comes back as the text "NAK", which IsValidFieldValue rejects and
        ' GetFieldAsInteger replaces with the given default.
        Assert.Equal("NAK", d.GetField("NO.SUCH.FIELD"))
        Assert.False(d.IsValidFieldValue(d.GetField("NO.SUCH.FIELD")))
        Assert.Equal(-5, d.GetFieldAsInteger("NO.SUCH.FIELD", -5))
        d.ListSet("GAINS", "", "{0x10,0x20}")
        ' The list is sent in hex and parsed back as decimal, so 0x10 and 0x20 give 16 and 32.
        Assert.Equal({16, 32}, ClarityList.Parse(d.ListGet("GAINS")))
        d.ListSetWORD("WORDS", New UShort() {1, 65535}, "A")
        ' 65535 checks that the top of the UShort range survives the round trip. The Int16 case
        ' below does the same for a negative value.
        Assert.Equal(New UShort() {1, 65535}, d.ListGetWORD("WORDS", "A"))
        d.ListSetInt16("SHORTS", New Short() {-2, 300})
        Assert.Equal(New Short() {-2, 300}, d.ListGetInt16("SHORTS"))
        d.SetPropertyString("NAME", "say ""hi""")
        ' Double quotes inside a property string are expected to come back as single quotes.
        Assert.Equal("say 'hi'", d.GetPropertyString("NAME"))
        ' The test expects the cube's product text to name type 12, that type to map to
        ' pdMARG_V6R_6SEG, and the cube not to count as an LED product.
        Assert.Equal("Cube type 12", d.GetProductTypeString())
        d.RemoteKEYsend("MENU")
        Assert.Contains("MENU", cubes.Clarity("02").KeysPressed)
        Assert.Equal(ePRODUCTTYPE.pdMARG_V6R_6SEG, d.GetProductType())
        Assert.Equal(Answer.NO, d.IsLEDproduct)
        Assert.Equal(7, d.GetCSBFirmwareRevision())
    End Sub

    <Fact>
    Public Sub BulkOperations()
        ' Setting takes arguments in threes (symbol, index, value) and getting takes them in pairs
        ' (symbol, index). The index is empty for WP and RED for GAIN.
        Assert.True(d.BulkSet("WP", "", "5", "GAIN", "RED", "7"))
        Assert.Equal({"5", "7"}, d.BulkGet("WP", "", "GAIN", "RED"))
        ' A lone symbol without its index is expected to give Nothing instead of a partial result.
        Assert.Null(d.BulkGet("WP"))
        ' WP is changed on the cube behind the display's back. After BulkConfirm it holds 5 again,
        ' so confirming must leave the requested value in place and not only compare.
        cubes.Clarity("02").Fields("WP") = "1"
        Assert.True(d.BulkConfirm("WP", "", "5", "GAIN", "RED", "7"))
        Assert.Equal("5", cubes.Clarity("02").Fields("WP"))
        Assert.True(d.BulkSetAndConfirm("WP", "", "6"))
        ' Addressed to "**", the same value that just confirmed on cube 02 is expected to fail.
        d.Address = "**"
        Assert.False(d.BulkConfirm("WP", "", "6"))
    End Sub

    <Fact>
    Public Sub Slots()
        Assert.Equal(8, d.GetMaxSlotCount())
        ' The "[2]" prefix puts the item in slot 2. GetSlotItem(2, 1) below is expected to give
        ' LEVEL, the second item set, so items are indexed from 0 in the order they were added.
        d.SetSlotItem("[2]GAIN", "4")
        d.SetSlotItem("[2]LEVEL", "9")
        Assert.Equal("9", d.GetSlotField(2, "LEVEL"))
        Dim symbol As String = "", value As String = ""
        Assert.True(d.GetSlotItem(2, 1, symbol, value))
        Assert.Equal("LEVEL=9", symbol & "=" & value)
        ' Slot 2 holds only two items, so index 5 gives False.
        Assert.False(d.GetSlotItem(2, 5, symbol, value))
        d.SetSlotItem("ONE", "1")
        ' The test expects a count of 1 after the item with no slot prefix, even though slot 2
        ' already holds two items.
        Assert.Equal(1, d.GetSlotItemCount())
        ' SendSlotCmd is expected to return the line it built: SL, the address, the bracketed slot
        ' and then the command.
        Assert.Equal("SL 02 [2]RECALL", d.SendSlotCmd(2, "RECALL"))
        d.DeleteSlot(2)
        ' After DeleteSlot, a field of that slot reads as "NAK", just like an unknown field.
        Assert.Equal("NAK", d.GetSlotField(2, "LEVEL"))
    End Sub

    <Fact>
    Public Sub ColourTargetsOffsetsAndCCA()
        Dim target() As Single = {0.5F, 0.25F, 0.75F}
        Assert.True(d.SetColorTarget(eCOLORTARGET.ctRED, target))
        Dim back() As Single = Nothing
        Assert.True(d.GetColorTarget(eCOLORTARGET.ctRED, back))
        ' The target comes back exactly. Blue, which this test never sets, is expected to fail.
        Assert.Equal(target, back)
        Assert.False(d.GetColorTarget(eCOLORTARGET.ctBLUE, back))
        Dim offset() As Single = {1.0F, -0.5F, 0.25F}
        Assert.True(d.SetColorOffset(eCOLORTARGET.ctWHITE, offset))
        Assert.True(d.GetColorOffset(eCOLORTARGET.ctWHITE, back))
        ' Offsets are signed, and -0.5 is checked only to three decimal places.
        Assert.Equal(offset(1), back(1), 3)
        Dim cca() As Single = Nothing
        ' The values run 0, 1024 and so on up to 32768. Entry 16 is 16 × 1024 = 16384, which is
        ' expected back as 0.5, that is 16384 / 32768.
        d.CCADownload(Enumerable.Range(0, 33).Select(Function(i) i * 1024).ToArray())
        Assert.True(d.GetCCA(cca))
        Assert.Equal(33, cca.Length)
        Assert.Equal(0.5F, cca(16))
        d.CCADownload3021(Enumerable.Repeat(32768, 39).ToArray())
        ' Called with 1, GetCCA reads back the 39-entry table loaded by CCADownload3021 instead of
        ' the 33-entry one.
        Assert.True(d.GetCCA(cca, 1))
        Assert.Equal(39, cca.Length)
    End Sub

    <Fact>
    Public Sub ProfilesAndCalibration()
        Assert.True(d.SetDisplayProfile(eDISPLAYPROFILE.dpON_CAMERA))
        Dim s As String = ""
        Assert.Equal(eDISPLAYPROFILE.dpON_CAMERA, d.GetDisplayProfile(s))
        Assert.True(d.DisplayProfileAction(eDISPLAYPROFILEACTION.dpaRESTORE_FACTORY))
        Dim cms As New CalMatrixSet
        ' Filling a new set from the cube is expected to report Margay2 before anything is saved.
        Assert.Equal(CalibrationType.Margay2, d.GetCalData(cms))
        cms.MatrixRGB.SetTo(0.02F, 0, 0, 0, 0.02F, 0, 0, 0, 0.02F)
        cms.Type = CalibrationType.Rainier
        Assert.True(d.SaveCalData(cms))
        ' Saving the Rainier set changes the type the cube reports, and QueryAndSetCalibrationType
        ' reads that change back.
        Assert.Equal(CalibrationType.Rainier, d.QueryAndSetCalibrationType())
        d.Pattern(Display.ePatterns.patGreen)
        Dim yxy As ColorSpace.TypeYxy, f As ColorSpace.TypeFrequency
        Assert.True(d.CSBMeasure(yxy, f, Display.ePatterns.patGreen))
        Assert.Equal(71.5, yxy.Y1, 1)
        Assert.Equal(0.3, yxy.x, 2)
        ' Replacing the cube's calibration list with a single entry is expected to make the next
        ' measure fail.
        cubes.Clarity("02").Lists("CSB.CALIBRATION") = "{0x1}"
        Assert.False(d.CSBMeasure(yxy, f, Display.ePatterns.patGreen))
        ' Actuating the mirror is expected to set the cube's CSB.MOTOR.POSITION(1) field to 1.
        Assert.True(d.CSBMirrorActuate(True))
        Assert.Equal("1", cubes.Clarity("02").Fields("CSB.MOTOR.POSITION(1)"))
        ' A measure that has been started can be cancelled; the test doesn't wait for it to end.
        d.CSBMeasureBegin()
        Assert.True(d.CSBMeasureCancel())
    End Sub

    <Fact>
    Public Sub IOLogRecordsBothWays()
        d.Log = New IOLog(4)
        d.GetField("PATTERN")
        ' A single GetField is expected to add two log entries, the first being the request line:
        ' OP, the address, and the symbol with a question mark.
        Assert.Equal(2, d.Log.Length)
        Assert.Equal("OP 02 PATTERN?", d.Log.GetItemAt(0).Data)
        Dim path As String = IO.Path.GetTempFileName()
        Dim csv As New CSVFile(New IO.FileInfo(path))
        ' The log is dumped to a temporary CSV file, and the request text must appear in that
        ' file.
        d.Log.Dump(csv, "t")
        Assert.Contains("OP 02 PATTERN?", IO.File.ReadAllText(path))
    End Sub
End Class
