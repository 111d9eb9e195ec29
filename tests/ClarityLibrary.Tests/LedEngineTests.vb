Imports L3021 = ClarityLibrary.LEDdisplay3021

''' <summary>Each job group on an LED wall of each kind: Clarity cube 03 and Zenrazo cube 3.</summary>
<Collection("Cubes")>
Public Class LedEngineTests
    ''' <summary>
    ''' xUnit passes the same fixture instance to every test class in the "Cubes" collection, so
    ''' anything written to a cube here is seen by the other classes in that collection.
    ''' </summary>
    Private ReadOnly cubes As Cubes

    Public Sub New(ByVal fixture As Cubes)
        cubes = fixture
    End Sub

    ''' <summary>
    ''' Readies one simulated cube so that it reports as an LED product, then opens a wall on it.
    ''' For "clarity", cube 03's PRODUCT.TYPE is set to "14" and the wall uses OpenWallNetTCP. For
    ''' any other kind, Zenrazo cube 3 is given the alive text "multicrop_led" and the wall uses the
    ''' integrated link. The cube's engine is returned ByRef so tests can check directly what the
    ''' LED calls changed on it.
    ''' </summary>
    Private Function OpenLedWall(ByVal kind As String, ByRef engine As LedEngine) As Wall
        Dim w As New Wall
        ' Only the exact string "clarity" takes this branch; every other kind takes the Zenrazo
        ' path.
        If kind = "clarity" Then
            cubes.Clarity("03").Fields("PRODUCT.TYPE") = "14"
            engine = cubes.Clarity("03").Engine
            Assert.True(w.OpenWallNetTCP("127.0.0.1"))
            w.SetIDsFromText("03")
        Else
            cubes.Zenrazo("3").AliveText = "multicrop_led"
            engine = cubes.Zenrazo("3").Engine
            Assert.True(w.OpenIntegratedTCP("127.0.0"))
            w.SetIDsFromText("3")
        End If
        ' Set before the product check, so the check and all later traffic in the test run with
        ' this delay.
        w.Display.IODelayMs = 100
        ' The cube setup above must be done before this call. After it succeeds, the wall's
        ' Display3021 is filled in, and the tests below depend on it.
        Assert.True(w.CheckForLEDproductType())
        Return w
    End Function

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub TakenOverCubeStillDoesDisplayJobs(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim w As Wall = OpenLedWall(kind, engine)
        ' After the product check, the generic Display and the 3021 view are one object, so wall
        ' jobs and LED-specific calls share one connection.
        Assert.Same(w.Display, w.Display3021)
        Dim none As String = ""
        ' The ByRef string collects unconfirmed IDs. Compare ZenrazoTests, where it receives "9".
        ' With the single cube answering, every ID is confirmed.
        Assert.Equal(Wall.ConnectionState.kAllConfirmed, w.ConfirmDisplayConnections(none))
        w.Pattern(w.FirstID, Display.ePatterns.patBlue)
        ' Each kind stores the pattern under a different field name. The reply is upper-cased
        ' because a Zenrazo cube reports the pattern in lower case, for example "blue".
        Assert.Equal("BLUE", w.Display.GetField(If(kind = "clarity", "PATTERN", "/output/1/pattern")).ToUpperInvariant())
        w.DisplayConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub StatusAndVersions(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        Dim updates As Integer
        ' The lambda counts raisings of UpdatedSystemStatus. The final assertion expects exactly
        ' four, one for each of the four device queries below.
        AddHandler led.UpdatedSystemStatus, Sub() updates += 1
        Assert.True(led.ReadSystemStatus())
        ' SystemStatus and DSPstatus test single flags of the last status that was read, so each
        ' must follow its Read or Get call.
        Assert.True(led.SystemStatus(L3021.SysStat.rdy))
        Assert.False(led.CalUnlocked)
        Assert.True(led.GetDSPstatus())
        Assert.True(led.DSPstatusOK)
        Assert.False(led.DSPstatus(L3021.DSPstat.cal_en))
        Assert.True(led.GetDSPSoftwareVersion())
        ' Versions are compared as packed UInteger values read back from the engine.
        Assert.Equal(&H30201UI, led.VersionDSP)
        Assert.True(led.GetARMSoftwareVersions())
        Assert.Equal(&H2010007UI, led.VersionARM)
        Assert.Equal(9UI, led.VersionOEM)
        Assert.Equal(4, updates)
        led.ConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub CcaTable(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        Dim sx As String = "", sy As String = "", sg As String = ""
        ' Desired coordinates and gain are passed and returned as strings. The read-back is parsed
        ' with CDbl and compared to four decimal places, and the cached CCA entry holds the gain
        ' as a number.
        Assert.True(led.SetCCAdesired(L3021.CCAindex.Cyan, "0.17", "0.315", "0.9", True))
        Assert.True(led.GetCCAdesired(L3021.CCAindex.Cyan, sx, sy, sg))
        Assert.Equal(0.315, CDbl(sy), 4)
        Assert.Equal(0.9, led.CCA(L3021.CCAindex.Cyan).gain, 4)
        ' An x of 1.5 is refused, and the call returns False rather than throwing.
        Assert.False(led.SetCCAdesired(L3021.CCAindex.Cyan, "1.5", "0.3", "1", True))
        ' Offsets, unlike desired targets, may be negative.
        Assert.True(led.SetCCAoffset(L3021.CCAindex.Red, "-0.01", "0.02", "1.1", True))
        Assert.True(led.GetCCAoffset(L3021.CCAindex.Red, sx, sy, sg))
        Assert.Equal(-0.01, CDbl(sx), 4)
        Assert.Equal(1.1, CDbl(sg), 4)
        ' The function number reaches the engine's CcaFunction. A value of 3 is refused.
        Assert.True(led.SetCCAfunction(2))
        Assert.Equal(2, engine.CcaFunction)
        Assert.False(led.SetCCAfunction(3))
        Dim x, y As Double
        ' GetProfileTarget is Shared and needs no connection. The studio-monitor green target is
        ' (0.3, 0.6). Assert.Throws(Of Exception) matches only the exact type, so the custom
        ' profile must throw a plain Exception.
        L3021.GetProfileTarget(eDISPLAYPROFILE.dpSTUDIO_MONITOR, L3021.CCAindex.Green, x, y)
        Assert.Equal({0.3, 0.6}, {x, y})
        Assert.Throws(Of Exception)(Sub() L3021.GetProfileTarget(eDISPLAYPROFILE.dpCUSTOM, L3021.CCAindex.Red, x, y))
        led.ConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub LedDrive(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        Dim v As UShort
        ' A DAC override written to green Sample1 reads back unchanged as 777.
        Assert.True(led.SetDACOverride(L3021.ReqColor.GREEN, L3021.DACChannel.Sample1, 777))
        Assert.True(led.GetDACSetting(L3021.ReqColor.GREEN, L3021.DACChannel.Sample1, v))
        Assert.Equal(777US, v)
        Assert.True(led.GetDACReading(L3021.ReqColor.BLUE))
        ' GetDACReading stores its result in led.DAC. For blue, that value must equal the engine's
        ' Dac(2, 2) entry.
        Assert.Equal(CUShort(engine.Dac(2, 2)), led.DAC)
        Assert.True(led.GetLEDTemp(L3021.ReqColor.RED))
        Assert.Equal(100US, led.TEMP)
        Assert.True(led.SetLEDGain(0.75))
        Assert.True(led.GetLEDGain())
        ' Exact equality works here because 0.75 is exactly representable as a Double.
        Assert.Equal(0.75, led.LEDGain)
        Assert.True(led.GetSequenceDutyCycles())
        ' One GetSequenceDutyCycles call fills both the desired and the actual duty properties.
        Assert.Equal(33.0, led.DutyDesiredRed)
        Assert.Equal(30.0, led.DutyActualBlue)
        led.ConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub Sensor(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        Assert.True(led.GetXYZ(L3021.CCAindex.White))
        ' The white XYZ reading is checked to three places for Y and two places for X.
        Assert.Equal(1.0, led.Y, 3)
        Assert.Equal(0.95, led.X, 2)
        Dim u As New ColorSpace.u16Color With {.red = 100, .green = 2000, .blue = 30000}
        Assert.True(led.SetInternalMeasuredColor(L3021.ReqColor.BLUE, u))
        ' Averaging is switched on before the read. After one read, AverageCount is 1 and the
        ' measured values equal what was set.
        led.AverageMeasurements = True
        Assert.True(led.GetInternalMeasuredColor(L3021.ReqColor.BLUE))
        Assert.Equal({100US, 2000US, 30000US}, {led.MeasuredRed, led.MeasuredGreen, led.MeasuredBlue})
        Assert.Equal(1, led.AverageCount)
        Dim c As New ColorSpace.TypeYxy(0.64, 0.33)
        c.Y1 = 20
        Assert.True(led.SetExternalMeasuredColor(L3021.ReqColor.RED, c))
        ' A red Yxy of (0.64, 0.33) with Y1 = 20 shows up on the engine as 1000 in its
        ' ExternalMeasured(0, 2) slot.
        Assert.Equal(1000, engine.ExternalMeasured(0, 2))
        Assert.True(led.SetInternalSensorDuration(5, 6, 7, 8))
        Dim d, r, g, b As Byte
        Assert.True(led.GetInternalSensorDuration(d, r, g, b))
        ' The CInt makes the array literal infer Integer, to which the other Bytes widen. Without
        ' it, the array would be Byte() and would not equal the Integer array {5, 6, 7, 8}.
        Assert.Equal({5, 6, 7, 8}, {CInt(d), r, g, b})
        led.ConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub EepromAndProjection(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        Dim b1, b2, b3, b4 As Byte
        Assert.True(led.ReadEEPROMdata(b1, b2, b3, b4))
        ' The four EEPROM bytes are joined by BytesToDWord. One SetLEDGain made while recording is
        ' on raises that value by exactly one, and the ee status flag is set during recording.
        Dim before As UInteger = led.BytesToDWord(b1, b2, b3, b4)
        Assert.True(led.SetEEPROMrecording(True))
        Assert.True(led.SystemStatus(L3021.SysStat.ee))
        Assert.True(led.SetLEDGain(0.5))
        Assert.True(led.SetEEPROMrecording(False))
        Assert.True(led.ReadEEPROMdata(b1, b2, b3, b4))
        Assert.Equal(before + 1UI, led.BytesToDWord(b1, b2, b3, b4))
        Dim mode As L3021.ProjectionMode
        Assert.True(led.SetProjectionMode(L3021.ProjectionMode.Freeze))
        Assert.True(led.GetProjectionMode(mode))
        Assert.Equal(L3021.ProjectionMode.Freeze, mode)
        ' ShowCurtain switches the mode to Curtain and sets the engine's ForeColor bytes.
        ' ShowPattern with NONE brings the mode back to Normal.
        Assert.True(led.ShowCurtain(L3021.Pattern3021.RED))
        Assert.True(led.GetProjectionMode(mode))
        Assert.Equal(L3021.ProjectionMode.Curtain, mode)
        Assert.Equal(New Byte() {0, 0, 255, 0}, engine.ForeColor)
        Assert.True(led.ShowPattern(L3021.Pattern3021.Ramp_V))
        ' Ramp_V appears on the engine as pattern 2.
        Assert.Equal(2, CInt(engine.Pattern))
        Assert.True(led.ShowPattern(L3021.Pattern3021.NONE))
        Assert.True(led.GetProjectionMode(mode))
        Assert.Equal(L3021.ProjectionMode.Normal, mode)
        Assert.True(led.SetForeColor(1, 300, 2))
        Assert.True(led.SetFlip(3))
        ' Flip 3 is accepted and 4 is refused. The engine keeps 3.
        Assert.False(led.SetFlip(4))
        Assert.True(led.SetDynamicBlack(True, 9))
        Assert.True(led.SetBrilliantColorLook(True, 5))
        Assert.True(led.GetBrilliantColorLook())
        Assert.True(led.bcEnable)
        Assert.Equal(5, CInt(led.bcLook))
        ' After SetDynamicBlack(True, 9), the engine's DynamicBlack reads &H80.
        Assert.Equal({3, &H80}, {CInt(engine.Flip), CInt(engine.DynamicBlack)})
        led.ConnectionClose()
    End Sub

    <Theory, InlineData("clarity"), InlineData("zenrazo")>
    Public Sub CalibrationLockAndModes(ByVal kind As String)
        Dim engine As LedEngine = Nothing
        Dim led As L3021 = OpenLedWall(kind, engine).Display3021
        ' While calibration is locked, SetCalibrationMode fails and raises the cmderr status flag.
        ' After an unlock, the same call succeeds.
        Assert.True(led.LockCalibration())
        Assert.False(led.SetCalibrationMode(True))
        Assert.True(led.SystemStatus(L3021.SysStat.cmderr))
        Assert.True(led.UnlockCalibration())
        Assert.True(led.CalUnlocked)
        Assert.True(led.SetCalibrationMode(True))
        Assert.True(led.GetDSPstatus())
        Assert.True(led.CalibrationMode)
        Assert.True(led.SetWhiteProcessingMode(True))
        Assert.True(led.GetDSPstatus())
        ' Turning on white processing clears CalibrationMode. Both operands are plain Booleans, so
        ' And gives the same result as AndAlso.
        Assert.True(led.WhiteProcessingMode And Not led.CalibrationMode)
        Assert.True(led.UndocumentedToggleReset())
        ' This reset locks calibration again.
        Assert.False(led.CalUnlocked)
        led.ConnectionClose()
    End Sub
End Class
