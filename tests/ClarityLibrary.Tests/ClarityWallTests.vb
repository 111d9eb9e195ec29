''' <summary>
''' Runs the Clarity wall's connection, confirmation, pattern, field and measurement calls against
''' the shared Cubes fixture. The fixture answers as cubes 01-03 over TCP and UDP and on COM57, and
''' as a Mosaic cube on COM58. Each assertion then reads the field dictionaries the fixture keeps
''' for each cube, so a test sees what actually reached a unit. Every test opens its own Wall and
''' closes it at the end. The fixture's cube state is shared, so fields set by one test remain
''' visible to the others.
''' </summary>
<Collection("Cubes")>
Public Class ClarityWallTests
    Private ReadOnly cubes As Cubes

    Public Sub New(ByVal fixture As Cubes)
        cubes = fixture
    End Sub

    ''' <summary>
    ''' ConfirmDisplayConnections only adds to the noResponse text it is given, so the helper clears
    ''' it first; otherwise an ID left over from an earlier call would show up in the next result.
    ''' </summary>
    Private Function Confirm(ByVal w As Wall, ByRef noResponse As String) As Wall.ConnectionState
        noResponse = ""
        Return w.ConfirmDisplayConnections(noResponse)
    End Function

    <Fact>
    Public Sub TcpWallConfirmsPatternsAndCloses()
        Dim w As New Wall
        Assert.True(w.OpenWallNetTCP("127.0.0.1"))
        Assert.True(w.DisplayConnectionIsOpen)
        Dim none As String = ""
        w.SetIDsFromText("01 02 07")
        ' Only 01-03 answer, so 07 is listed as silent and the state is kSomeConfirmed; an ID list
        ' with no answering cube gives kNoneConfirmed, and one where every cube answers gives
        ' kAllConfirmed.
        Assert.Equal(Wall.ConnectionState.kSomeConfirmed, Confirm(w, none))
        Assert.Equal("07", none)
        w.SetIDsFromText("08")
        Assert.Equal(Wall.ConnectionState.kNoneConfirmed, Confirm(w, none))
        w.SetIDsFromText("01,02,03")
        Assert.Equal(Wall.ConnectionState.kAllConfirmed, Confirm(w, none))
        ' The address ** reaches every cube, and a later single-address pattern changes only cube
        ' 02.
        w.Pattern("**", Display.ePatterns.patRed)
        Assert.All(cubes.Clarity.Cubes, Sub(c) Assert.Equal("RED", c.Fields("PATTERN")))
        w.Pattern("02", Display.ePatterns.patGreen)
        Assert.Equal("GREEN", cubes.Clarity("02").Fields("PATTERN"))
        Assert.Equal("RED", cubes.Clarity("01").Fields("PATTERN"))
        ' The command is sent in lower case, but the cube stores it under INDEX.DELAY, so field
        ' names are matched without regard to case.
        w.SendTo("03", "index.delay = 4")
        Assert.Equal("4", cubes.Clarity("03").Fields("INDEX.DELAY"))
        w.DisplayConnectionClose()
        Assert.False(w.DisplayConnectionIsOpen)
    End Sub

    <Fact>
    Public Sub UdpAndSerialWallsAnswer()
        Dim none As String = ""
        Dim udp As New Wall
        Assert.True(udp.OpenWallNetUDP("127.0.0.1"))
        udp.SetIDsFromText("01,07,02")
        Assert.Equal(Wall.ConnectionState.kSomeConfirmed, Confirm(udp, none))
        Assert.Equal("07", none)
        udp.SetIDsFromText("01,02")
        Assert.Equal(Wall.ConnectionState.kAllConfirmed, Confirm(udp, none))
        ' Single-cube reads and writes go through Display and use whatever Address was set last,
        ' here cube 01.
        udp.Display.Address = "01"
        udp.Display.SetField("WHITE.PEAKING", "3")
        Assert.Equal("3", udp.Display.GetField("White.Peaking"))
        udp.DisplayConnectionClose()

        Dim serial As New Wall
        ' Port number 57 opens COM57, one of the fixture's serial lines; 09 does not answer there,
        ' just as 07 does not over UDP.
        Assert.True(serial.OpenSerialPort(57, 9600))
        serial.SetIDsFromText("02,09")
        Assert.Equal(Wall.ConnectionState.kSomeConfirmed, Confirm(serial, none))
        Assert.Equal("09", none)
        serial.SendTo("02", "White.Peaking = 6")
        Assert.Equal("6", cubes.Clarity("02").Fields("WHITE.PEAKING"))
        serial.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub MosaicOverSerial()
        Dim w As New Wall
        ' The Mosaic line on COM58 answers only at 115200 baud, so the 9600 attempt fails to open.
        Assert.False(w.OpenSerialPort(58, 9600, bMosaic:=True))
        Assert.True(w.OpenSerialPort(58, 115200, bMosaic:=True))
        Dim d As Display = w.Display
        d.IODelayMs = 50
        d.Pattern(Display.ePatterns.patBlue)
        Assert.Equal("BLUE", d.GetField("PATTERN"))
        d.RGBPattern(0, 128, 255)
        Assert.Equal({0, 128, 255}, cubes.Clarity("01").Custom)
        Assert.Equal("200", d.SetField("BACKLIGHT.INTENSITY", "200"))
        ' In Mosaic mode, writing BACKLIGHT.INTENSITY lands in the cube's BACKLIGHT.LEVEL field,
        ' and reading it back goes through the same mapping.
        Assert.Equal("200", cubes.Clarity("01").Fields("BACKLIGHT.LEVEL"))
        Assert.Equal("200", d.GetField("backlight.intensity"))
        CType(d, MosaicDisplay).BacklightIntensity = 120
        Assert.Equal("120", d.GetField("backlight.intensity"))
        Assert.Equal("ERR", d.Send("NOSUCH?"))
    End Sub

    <Fact>
    Public Sub GlobalSettingsAndConfirmation()
        Dim w As Wall = Cubes.OpenTcp("01,02,03")
        Assert.True(w.GlobalSetAndConfirm("WHITE.BOOST", "1"))
        Assert.All(cubes.Clarity.Cubes, Sub(c) Assert.Equal("1", c.Fields("WHITE.BOOST")))
        w.Display.Address = "02"
        w.Display.SetField("WHITE.BOOST", "0")
        ' Cube 02 was reset to 0 behind the global set, so the confirm fails and UnconfirmedIDs
        ' names only that cube.
        Assert.False(w.ConfirmField("WHITE.BOOST", "1"))
        Assert.Equal({"02"}, w.UnconfirmedIDs)
        Assert.True(w.AllOnAndWarmedUp(100))
        Assert.False(w.AllOnAndWarmedUp(500))
        Assert.True(w.CheckForMargay2productType())
        w.Display.Address = "03"
        w.BacklightIntensity = 77
        Assert.Equal(77, w.BacklightIntensity)
        Assert.True(w.DisableCCAandCSC())
        Assert.All(cubes.Clarity.Cubes, Sub(c) Assert.Equal("0", c.Fields("CSC.ENABLE")))
        Assert.True(w.EnableCSC())
        Assert.True(w.EnableCCA())
        Assert.True(w.DisableCSC())
        w.EnableCCAandCSC()
        ' The concatenation equals "1" only when CCA.ENABLE is "1" and CSC.ENABLE is a single
        ' character.
        Assert.All(cubes.Clarity.Cubes, Sub(c) Assert.Equal("1", c.Fields("CCA.ENABLE") & c.Fields("CSC.ENABLE").Substring(1)))
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub WallMeasuresTheColoursOnShow()
        Dim w As Wall = Cubes.OpenTcp("01")
        Dim colours() As Display.ePatterns = {Display.ePatterns.patWhite, Display.ePatterns.patRed, Display.ePatterns.patCyan}
        ' Measures white, red and cyan on cube 01. The fixture's white reads back as Y 100 at x
        ' 0.3127, y 0.329, its cyan as Y 78.7, and red as zero.
        Dim m As WallMeasurement = w.MeasureWallWRGBRefColors(False, colours, {0, 2})
        Dim yxy As ColorSpace.FullYxySet = m.GetColors("01")
        Assert.Equal(100.0, yxy.White.Y1, 1)
        Assert.Equal(0.3127, yxy.White.x, 3)
        Assert.Equal(0.329, yxy.White.y2, 3)
        Assert.Equal(78.7, yxy.Cyan.Y1, 1)
        Assert.Equal(0.0, yxy.Red.Y1)
        ' An ID that was not measured gives Nothing rather than an empty colour set.
        Assert.Equal(Nothing, m.GetColors("99"))
        Assert.Equal("0", cubes.Clarity("01").Fields("UNIFORMITY.CORRECTION"))
        w.DisplayConnectionClose()
    End Sub

    <Fact>
    Public Sub NoCubeAtTheAddress()
        Dim w As New Wall
        Assert.False(w.OpenWallNetTCP("127.0.0.3"))
        Assert.False(w.DisplayConnectionIsOpen)
        Assert.False(w.OpenWallNetUDP("not an address"))
        Assert.False(w.OpenSerialPort(59, 9600))
    End Sub
End Class
