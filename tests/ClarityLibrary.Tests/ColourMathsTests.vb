Imports ClarityLibrary.ColorSpace

Public Class ColourMathsTests
    ''' <summary>
    ''' TypeYxy's constructor takes only the chromaticity, so this helper sets luminance Y
    ''' separately.
    ''' </summary>
    Private Shared Function Yxy(ByVal Y As Double, ByVal x As Double, ByVal y2 As Double) As TypeYxy
        Dim c As New TypeYxy(x, y2)
        c.Y1 = Y
        Return c
    End Function

    <Fact>
    Public Sub EverestChecks()
        Dim d As New EverestColorData With {.TCSBdxdy = 0.005, .TDY = 5}
        ' The one-element loop fills all fourteen initial (I) and current (C) colours with the
        ' same value, so only the colours the test changes differ later.
        For Each c As TypeYxy In {Yxy(100, 0.3, 0.3)}
            d.IRed = c : d.IGreen = c : d.IBlue = c : d.IWhite = c : d.ICyan = c : d.IYellow = c : d.IMag = c
            d.CRed = c : d.CGreen = c : d.CBlue = c : d.CWhite = c : d.CCyan = c : d.CYellow = c : d.CMag = c
        Next
        ' Against an initial Y of 100 at x 0.3, blue moves by 0.004 in x and 4 in Y. Both are
        ' inside the 0.005 and 5 limits, so the check passes and BDBY records the 4.
        d.CBlue = Yxy(104, 0.304, 0.3)
        Assert.True(d.CheckPassCSB())
        Assert.Equal(4.0, d.BDBY)
        ' A white x shift of 0.006 is above the 0.005 limit, which fails the check and sets
        ' WhitePassCSB to Fail.
        d.CWhite = Yxy(100, 0.306, 0.3)
        Assert.False(d.CheckPassCSB())
        Assert.Equal("Fail", d.WhitePassCSB)
        ' Magenta is moved far off, yet the check still passes once white is restored, so these
        ' assertions show magenta does not decide CheckPassCSB.
        d.CMag = Yxy(50, 0.5, 0.5)
        d.CWhite = d.IWhite
        Assert.True(d.CheckPassCSB())

        d.TUPlus = 10 : d.TUminus = 10 : d.T9U = 80 : d.T13U = 70 : d.TCU = 0.01 : d.TContrast = 1000 : d.TAnsiB = 200
        d.ANSI13_UPlus = 5 : d.ANSI13_Uminus = -12 : d.ANSI9_Uniform = 85 : d.ANSI13_Uniform = 75
        ' With limits of 10, a U-minus of -12 fails while a U-plus of 5 passes; 85 clears the 80
        ' limit for U9 and 75 clears the 70 limit for U13.
        Assert.True(d.CheckUminus() = False And d.CheckUplus() And d.CheckU9() And d.CheckU13())
        ' CheckUniform passes here even though CheckUminus failed, and it turns to Fail once
        ' ANSI9_Uniform drops to 50, under its 80 limit.
        Assert.True(d.CheckUniform())
        d.ANSI9_Uniform = 50
        Assert.False(d.CheckUniform())
        Assert.Equal("Fail", d.UniformPass)
        d.AnsiB = 0
        ' A four-point ANSI_U array is replaced by one of 13 points during CheckUniformity, which
        ' fails with AnsiB at 0.
        d.ANSI_U = New TypeYxy(3) {}
        Assert.False(d.CheckUniformity())
        Assert.Equal(13, d.ANSI_U.Length)
        ' With limits of 0.01 for colour uniformity, 1000 for contrast and 200 for ANSI
        ' brightness, the values 0.005, 1500 and 300 pass. U-minus is set to 2 so that the whole
        ' FQC roll-up can pass; a contrast of 900 alone then fails it.
        d.ColorUniform = 0.005 : d.Contrast = 1500 : d.AnsiB = 300 : d.ANSI13_Uminus = 2
        Assert.True(d.CheckColor_Uniformity() And d.CheckContrast() And d.CheckAnsiB())
        Assert.True(d.CheckPassFQC())
        d.Contrast = 900
        Assert.False(d.CheckPassFQC())
        Assert.Equal("Fail", d.ContrastPass)
        ' ClearData zeroes the measured colours and numbers and empties the serial-number text.
        d.ClearData()
        Assert.Equal(0.0, d.IWhite.Y1)
        Assert.Equal("", d.UnitSN)
        Assert.Equal(0.0, d.Contrast)
    End Sub

    <Fact>
    Public Sub ColourSpaceConversions()
        Dim white As TypeYxy = Yxy(100, 0.3127, 0.329)
        Dim xyz As TypeXYZ = YxytoXYZ(white)
        ' X = x·Y/y = 0.3127·100/0.329 ≈ 95.05 and Z = (1−x−y)·Y/y = 0.3583·100/0.329 ≈ 108.9.
        Assert.Equal(95.05, xyz.X, 2)
        Assert.Equal(108.9, xyz.Z, 1)
        Dim back As TypeYxy = XYZtoYxy(xyz)
        Assert.Equal(0.3127, back.x, 6)
        ' XYZtoYxy also takes a plain three-element Single array in X, Y, Z order.
        Assert.Equal(0.329, XYZtoYxy(New Single() {95.05F, 100, 108.9F}).y2, 3)
        Dim uv As New uvPrime
        uv.SetFrom(0.3127, 0.329)
        ' u′ = 4x/(−2x + 12y + 3) = 1.2508/6.3226 ≈ 0.1978, and a uvPrime set from the matching
        ' XYZ lies at distance 0 from it.
        Assert.Equal(0.1978, uv.u, 4)
        Dim uv2 As New uvPrime
        uv2.SetFrom(xyz)
        Assert.Equal(0.0, uv.DistanceTo(uv2), 6)
        uv2.SetFrom(Yxy(1, 0.64, 0.33))
        Assert.Equal(0.3127, uv.ToYxy().x, 4)
        Assert.True(uv.DistanceTo(uv2) > 0.2)
        Dim outC As TypeYxy
        ' A diagonal matrix of 2s doubles each tristimulus value, so Y goes from 100 to 200; a
        ' matrix without nine entries is rejected with False.
        Assert.True(TransformColor(white, New Single() {2, 0, 0, 0, 2, 0, 0, 0, 2}, outC))
        Assert.Equal(200.0, outC.Y1, 6)
        Assert.False(TransformColor(white, New Single() {1, 2}, outC))
        ' IsColor accepts a pattern or a colour name, and white counts as GRAY. The extra True
        ' argument lets white pass as PURPLE.
        Assert.True(white.IsValid() And white.IsColor(Display.ePatterns.patWhite) And white.IsColor("GRAY"))
        Assert.False(white.IsColor(Display.ePatterns.patRed))
        Assert.True(Yxy(1, 0.15, 0.06).IsColor("BLUE"))
        Assert.True(Yxy(1, 0.2, 0.35).IsColor(Display.ePatterns.patCyan2))
        Assert.True(white.IsColor("PURPLE", True))
        ' A chromaticity whose Y is left at its default is not valid.
        Assert.False(New TypeYxy(0.3, 0.3).IsValid())
        Dim full As New FullYxySet
        full.White = white
        ' x + y is above 1 for this red, and it converts to an X of 0 while the valid white
        ' converts normally.
        full.Red = Yxy(10, 0.9, 0.3)
        Dim xyzSet As New FullXYZSet
        xyzSet.SetFrom(full)
        Assert.Equal(95.05, xyzSet.White.X, 2)
        Assert.Equal(0.0, xyzSet.Red.X)
    End Sub

    <Fact>
    Public Sub TristateRollUps()
        Dim p As New ColorProfileTristateSet
        ' CheckAllPass gives NoResult while any profile is still NoResult, and gives Fail only
        ' once all are set and one has failed.
        Assert.Equal(TriStateResult.NoResult, p.CheckAllPass())
        p.ControlRoomPass = TriStateResult.Pass
        p.SecurityPass = TriStateResult.Pass
        ' Production roll-up depends on the control room and security results, and a Marginal
        ' security result turns it into Fail.
        Assert.Equal(TriStateResult.Pass, p.CheckProductionPass())
        p.SimulationPass = TriStateResult.Fail
        Assert.Equal(TriStateResult.NoResult, p.CheckAllPass())
        p.LowAmbientPass = TriStateResult.Pass : p.OnCameraPass = TriStateResult.Pass : p.StudioMonPass = TriStateResult.Pass : p.EcoPass = TriStateResult.Pass
        Assert.Equal(TriStateResult.Fail, p.CheckAllPass())
        p.SecurityPass = TriStateResult.Marginal
        Assert.Equal(TriStateResult.Fail, p.CheckProductionPass())
        Dim d As New ColorDeltasTristateSet
        d.WhitePass = TriStateResult.Pass : d.RedPass = TriStateResult.Pass : d.GreenPass = TriStateResult.Pass : d.BluePass = TriStateResult.Pass
        d.CyanPass = TriStateResult.Pass : d.YellowPass = TriStateResult.Pass
        ' With magenta still unset the roll-up is NoResult; it becomes Pass only when all seven
        ' colours pass.
        Assert.Equal(TriStateResult.NoResult, d.CheckAllPass())
        d.MagentaPass = TriStateResult.Pass
        Assert.Equal(TriStateResult.Pass, d.CheckAllPass())
        d.ResetToNoResult()
        Assert.Equal(TriStateResult.NoResult, d.CheckAllPass())
    End Sub

    <Fact>
    Public Sub MatrixArithmetic()
        Dim a As New s33Matrix(2, 0, 0, 0, 4, 0, 1, 0, 1)
        ' Read row by row as (2,0,0),(0,4,0),(1,0,1), the determinant is 2·(4·1−0·0) = 8.
        Assert.Equal(8.0F, a.Determinant())
        Dim inv As New s33Matrix
        Assert.True(inv.Invert(a))
        Dim prod As New s33Matrix
        prod.Multiply(a, inv)
        prod.Round(5)
        Dim v(8) As Single
        prod.GetArray1D(v)
        Assert.Equal(New Single() {1, 0, 0, 0, 1, 0, 0, 0, 1}, v)
        ' Row by row, the product is 2·1 = 2, 4·2 = 8 and 1·1 + 1·3 = 4. A vector with two entries
        ' gives all zeros.
        Assert.Equal(New Single() {2, 8, 4}, a.MultiplyVector(New Single() {1, 2, 3}))
        Assert.Equal(New Double() {2, 8, 4}, a.MultiplyVector(New Double() {1, 2, 3}))
        Assert.Equal(New Single() {0, 0, 0}, a.MultiplyVector(New Single() {1, 2}))
        Dim avg As New s33Matrix
        avg.Average(a, New s33Matrix(0, 0, 0, 0, 0, 0, 0, 0, 0))
        ' Averaging with the zero matrix halves every element, so the first column (2,0,1) becomes
        ' (1,0,0.5).
        Assert.Equal(New Single() {1, 0, 0.5F}, avg.MultiplyVector(New Single() {1, 0, 0}))
        ' The second row is twice the first, so the determinant is 0. Invert then returns False
        ' and leaves the target as the zero matrix.
        Dim singular As New s33Matrix(1, 2, 3, 2, 4, 6, 0, 0, 1)
        Assert.False(inv.Invert(singular))
        Assert.True(inv.IsZero)
        Assert.True(a(0, 4))
        Assert.False(a(1, 4))
    End Sub

    <Fact>
    Public Sub NumbersAndBytes()
        ' Fixed15 scales by 32768: 0.5 becomes 16384, 1.0 becomes 32768 and 24576 becomes 0.75.
        Assert.Equal(CShort(16384), dblToFixed15signed(0.5))
        Assert.Equal(CUShort(32768), dblToFixed15(1.0))
        Assert.Equal(0.75, fixed15ToDbl(24576))
        Assert.Equal(0.5F, fixed15ToSng(CShort(-16384)))
        Assert.Equal(-0.5F, fixed15signedToSng(CShort(-16384)))
        ' 1.5·32768 = 49152, which as a signed 16-bit value is −16384. sngToFixed15signed instead
        ' throws OverflowException, because 49152 is above 32767.
        Assert.Equal(CShort(-16384), sngToFixed15gain(1.5F))
        ' 0.3127·32768 = 10246.55, which rounds to 10247. A chromaticity of 1.0 is outside the
        ' accepted range and throws.
        Assert.Equal(CUShort(10247), xyToFixed15(0.3127))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() xyToFixed15(1.0))
        Assert.Throws(Of OverflowException)(Function() sngToFixed15signed(1.5F))
        Assert.Equal(CByte(&H34), LSB(&H1234))
        Assert.Equal(CByte(&H12), MSB(&H1234))
        Assert.Equal(CUShort(&HABCD), BytesToUInt16(&HAB, &HCD))
        ' −2 is 0xFFFE as 16 bits, giving an MSB of 0xFF and an LSB of 0xFE.
        Assert.Equal(CByte(&HFF), MSBsigned(-2))
        Assert.Equal(CByte(&HFE), LSBsigned(-2))
        Assert.Equal(CByte(4), LSnib(CByte(&H34)))
        Assert.Equal(CByte(3), MSnib(CByte(&H34)))
        Assert.Equal(2.0, MathFunctions.Average(New Double() {1, 2, 3}))
        Assert.Equal(3.0, MathFunctions.Max(New Integer() {1, 3, 2}))
        Assert.Equal(1.0, MathFunctions.Min(New Integer() {1, 3, 2}))
        ' A non-numeric array averages to 0 instead of throwing.
        Assert.Equal(0.0, MathFunctions.Average(New String() {"a"}))
        Assert.Equal(7.0, d3Max(New Double() {5, 7, 6}))
        ' Each ADC-to-temperature conversion is fed an input that comes out at 25 within three
        ' decimals.
        Assert.Equal(25.0, CDbl(LEDdriverADCtoTEMP(255 / (1 / 0.2127659574468085 + 1))), 3)
        Assert.Equal(25.0, CDbl(LEDADCtoTEMP_LUMINOUS(255 / (1 / 0.33 + 1))), 3)
        Assert.Equal(25.0, CDbl(LEDADCtoTEMP_P3W(306 / 2.33)), 3)
        Assert.True(MathSupport.NearZero(0.0000001F))
        Assert.False(MathSupport.NearZero(0.01))
    End Sub
End Class
