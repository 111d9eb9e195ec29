''' <summary>
''' Drives Zenrazo cubes from the shared fixture, both through a Wall on the integrated link and
''' through a ZenrazoDisplay directly. Address picks the cube that a Display call goes to, while
''' Wall jobs act on the listed IDs. Each cube's Paths dictionary is read to see what a call wrote
''' and written to change what the cube reports. The tests cover fields, wall-wide jobs, CCA and CSC
''' switches, calibration data, the color sensor, I2C, reset, the Extensity path set, missing cubes
''' and replies that cannot be parsed.
''' </summary>
<Collection("Cubes")>
Public Class ZenrazoTests
    Private ReadOnly cubes As Cubes

    Public Sub New(ByVal fixture As Cubes)
        cubes = fixture
    End Sub

    ''' <summary>
    ''' Returns the fixture's field store for one cube, keyed by path.
    ''' </summary>
    Private Function Paths(ByVal id As String) As Dictionary(Of String, String)
        Return cubes.Zenrazo(id).Paths
    End Function

    <Fact>
    Public Sub IntegratedWallJobs()
        Dim w As New Wall
        Assert.True(w.OpenIntegratedTCP("127.0.0"))
        ' Leading zeros are dropped, so "01" becomes "1". Cube 9 does not answer, so confirmation
        ' is partial and its ID comes back in none.
        w.SetIDsFromText("01 2 9")
        Assert.Equal("1,2,9", w.IDList)
        Dim none As String = ""
        Assert.Equal(Wall.ConnectionState.kSomeConfirmed, w.ConfirmDisplayConnections(none))
        Assert.Equal("9", none)
        w.SetIDsFromText("1,2")
        ' With "**" as the ID, the red pattern also reaches cube 2.
        w.Pattern("**", Display.ePatterns.patRed)
        w.Display.Address = "2"
        Assert.Equal("red", w.Display.GetField("/output/1/pattern"))
        w.Display.Address = "1"
        w.Display.RGBPattern(0, 255, 128)
        ' The three channel values come back as one hex color: 0, 255, 128 gives "0x00FF80".
        Assert.Equal("0x00FF80", w.Display.GetField("/cpu/1/output_pattern_color"))
        Assert.True(w.GlobalSetAndConfirm("/output/1/white_peaking", "4"))
        Assert.Equal("4", Paths("2")("/output/1/white_peaking"))
        Paths("2")("/output/1/white_peaking") = "1"
        ' Changing cube 2's store behind the wall makes ConfirmField fail, and UnconfirmedIDs then
        ' lists only that cube.
        Assert.False(w.ConfirmField("/output/1/white_peaking", "4"))
        Assert.Equal({"2"}, w.UnconfirmedIDs)
        Assert.True(w.AllOnAndWarmedUp())
        ' A single cube with its lamp off makes AllOnAndWarmedUp return False.
        Paths("2")("/output/1/lamp_state") = "off"
        Assert.False(w.AllOnAndWarmedUp())
        Paths("2")("/output/1/lamp_state") = "on"
        w.BacklightIntensity = 90
        Assert.Equal(90, w.BacklightIntensity)
        Assert.True(w.EnableCCA())
        Assert.True(w.DisableCCAandCSC())
        ' CCA enable is kept under a "<cpu>" key as "0", and CSC enable under an output path as
        ' "no". The two values concatenate to "0no".
        Assert.All({"1", "2"}, Sub(id) Assert.Equal("0no", Paths(id)("<cpu>prj_cca_enable") & Paths(id)("/output/1/csc/enable")))
        ' The operator is And, not AndAlso, so EnableCSC runs even if EnableCCA fails.
        Assert.True(w.EnableCCA() And w.EnableCSC())
        w.Display.Address = "2"
        Assert.True(w.Display.GetCCAEnabled() And w.Display.GetCSCEnabled())
        Assert.True(w.DisableCSC())
        Assert.False(w.Display.GetCSCEnabled())
        w.EnableCCAandCSC()
        w.Display.Address = "1"
        Assert.True(w.Display.GetCSCEnabled())
        Dim m As WallMeasurement = w.MeasureWallWRGBRefColors(False, {Display.ePatterns.patGreen, Display.ePatterns.patYellow}, {0, 1})
        Assert.Equal(71.5, m.GetColors("2").Green.Y1, 1)
        Assert.Equal(0.3, m.GetColors("2").Green.x, 2)
        Assert.Equal(92.8, m.GetColors("1").Yellow.Y1, 1)
        ' After measuring, cube 1's CCA enable reads "0", although EnableCCAandCSC turned it on
        ' just before.
        Assert.Equal("0", Paths("1")("<cpu>prj_cca_enable"))
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub ExtensityLinkUsesItsOwnPaths()
        Dim w As New Wall
        ' With the Extensity flag set, CCA enable is written under the /hardware/i2c_project path.
        ' The I2C write is the second-to-last entry in the 10-item log, so one more item is logged
        ' after it.
        Assert.True(w.OpenIntegratedTCP("127.0.0", bIsExtensityUIH:=True))
        w.SetIDsFromText("3")
        Dim d As ZenrazoDisplay = CType(w.Display, ZenrazoDisplay)
        d.Address = "3"
        d.Log = New IOLog(10)
        d.SetCCAEnable(True)
        Assert.True(d.GetCCAEnabled())
        Assert.Contains("{/hardware/i2c_project/prj_cca_enable},1", d.Log.GetItemAt(0).Data)
        Assert.True(d.i2cWrite(&H214, 2, New Byte() {&H20, &HFF}))
        Assert.Contains("{19},0x1A,0,0x20,0xFF", d.Log.GetItemAt(d.Log.Length - 2).Data)
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub OneCube()
        Dim w As New Wall
        Assert.True(w.OpenIntegratedTCP("127.0.0"))
        w.SetIDsFromText("2,4")
        Dim d As ZenrazoDisplay = CType(w.Display, ZenrazoDisplay)
        d.Address = "4"
        Assert.True(d.Ping())
        ' SetField returns a comma-separated reply whose last item is the value.
        Assert.Equal("7", d.SetField("/custom/value", "7").Split(","c).Last())
        Assert.Equal("7", d.GetField("/custom/value"))
        Assert.Equal(7, d.GetFieldAsInteger("/custom/value"))
        ' A missing path gives the supplied default instead of an error.
        Assert.Equal(-3, d.GetFieldAsInteger("/no/such", -3))
        d.SetWhitePeakingLevel(3)
        ' The second level replaces the first.
        d.SetWhitePeakingLevel(6)
        Assert.Equal("6", d.GetField("/output/1/white_peaking"))
        d.SetWhiteBoostEnable(True)
        Assert.True(d.GetWhiteBoostEnabled())
        d.SetCSCEnable(False)
        Assert.False(d.GetCSCEnabled())
        d.SetCCAEnable(False)
        Assert.False(d.GetCCAEnabled())
        d.IndexSet(12)
        d.SecondaryColorBoost(True)
        Assert.Equal("12", d.GetField("/output/1/delay_calibration"))
        d.CCADownload(Enumerable.Range(0, 33).ToArray())
        Assert.StartsWith("(0x00;0x00;0x00;0x01;", d.GetField("/cpu/1/prj_board_cca_mailbox"))
        d.CCADownload3021(Enumerable.Repeat(&H1234, 39).ToArray())
        ' Each of the 39 values takes ten characters, plus one more character: 39 × 10 + 1 = 391.
        ' The download also marks the used CCA as "factory".
        Assert.Equal(39 * 10 + 1, d.GetField("/cpu/1/prj_board_cca_mailbox").Length)
        Assert.Equal("factory", d.GetField("/output/1/cca_used"))

        Assert.True(d.SetColorTarget(eCOLORTARGET.ctGREEN, New Single() {0.5F, 0.25F, 0.75F}))
        Dim back() As Single = Nothing
        Assert.True(d.GetColorTarget(eCOLORTARGET.ctGREEN, back))
        ' The returned array is longer than the one set. Green's three values sit at indexes 3 to
        ' 5, and blue's second offset sits at index 7.
        Assert.Equal(New Single() {0.5F, 0.25F, 0.75F}, back.Skip(3).Take(3).ToArray())
        Assert.True(d.SetColorOffset(eCOLORTARGET.ctBLUE, New Single() {1.0F, -0.5F, 0.25F}))
        Assert.True(d.GetColorOffset(eCOLORTARGET.ctBLUE, back))
        Assert.Equal(-0.5F, back(7))
        Assert.True(d.SetDisplayProfile(eDISPLAYPROFILE.dpSTUDIO_MONITOR))
        Dim s As String = ""
        Assert.Equal(eDISPLAYPROFILE.dpSTUDIO_MONITOR, d.GetDisplayProfile(s))

        Dim cms As New CalMatrixSet
        Assert.Equal(CalibrationType.Margay2, d.GetCalData(cms))
        ' SaveCalData refuses the Margay2 type that GetCalData reported and accepts Rainier.
        ' QueryAndSetCalibrationType then reports Rainier.
        Assert.False(d.SaveCalData(cms))
        cms.Type = CalibrationType.Rainier
        Assert.True(d.SaveCalData(cms))
        Assert.Equal(CalibrationType.Rainier, d.QueryAndSetCalibrationType())
        Assert.True(d.CSBMirrorActuate(True))
        Assert.Equal("on", Paths("4")("/color_sensor/1/mirror"))
        d.Pattern(Display.ePatterns.patWhite)
        Dim yxy As ColorSpace.TypeYxy, f As ColorSpace.TypeFrequency
        ' With the mirror on and a white pattern, the sensor gives Y1 100 and x 0.313.
        Assert.True(d.CSBMeasure(yxy, f, Display.ePatterns.patWhite))
        Assert.Equal(100.0, yxy.Y1, 1)
        Assert.Equal(0.313, yxy.x, 3)
        Assert.Equal(7, d.GetCSBFirmwareRevision())

        Assert.True(d.i2cWrite(&H214, 3, New Byte() {1, 2, 3}))
        ' A two-byte read returns 0 and the engine's Ready and CmdErr flags. A zero-length read
        ' returns Nothing.
        Assert.Equal(New Byte() {0, LedEngine.Ready Or LedEngine.CmdErr}, d.i2cRead(&H214, 2))
        Assert.Null(d.i2cRead(&H214, 0))
        Dim reboots As Integer = cubes.Zenrazo("4").Reboots
        ' Reset reboots the cube once, and the cube answers a ping afterwards.
        d.Reset()
        Assert.True(d.Ping())
        Assert.Equal(reboots + 1, cubes.Zenrazo("4").Reboots)
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub MulticropCubeMakesAnLedWall()
        ' This alive text makes cube 3 pass the LED product check, which fills in Display3021.
        cubes.Zenrazo("3").AliveText = "multicrop_led"
        Dim w As New Wall
        Assert.True(w.OpenIntegratedTCP("127.0.0"))
        w.SetIDsFromText("3")
        Assert.True(w.CheckForLEDproductType())
        Assert.NotNull(w.Display3021)
        w.Pattern("3", Display.ePatterns.patBlue)
        Assert.Equal("blue", w.Display.GetField("/output/1/pattern"))
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub MissingCubeAndUnparsableReply()
        ' Errors are logged without showing a message box, so the test does not block.
        ErrorReport.ShowMsgBox = False
        Dim w As New Wall
        Assert.True(w.OpenIntegratedTCP("127.0.0"))
        w.SetIDsFromText("1,8")
        Dim d As Display = w.Display
        d.Address = "8"
        ' Cube 8 does not answer: Ping fails and GetField returns an empty string.
        Assert.False(d.Ping())
        Assert.Equal("", d.GetField("/output/1/pattern"))
        d.Address = "1"
        Dim before As Integer = ErrorReport.ErrorLog.LineCount
        ' A value containing "]" reads back cut off at that character and adds "Unable to parse
        ' protocol item" as the last error log line.
        d.SetField("/custom/odd", "a]b")
        Assert.Equal("a", d.GetField("/custom/odd"))
        Assert.Contains("Unable to parse protocol item", ErrorReport.ErrorLog(ErrorReport.ErrorLog.LineCount - 1).items)
        w.DisplayConnectionClose()
    End Sub
End Class
