''' <summary>
''' Holds the value types for color measurement and converts between CIE Yxy, XYZ and u'v'. It also
''' sorts a chromaticity into coarse named-color boxes. TypeYxy stores one reading and checks its
''' x,y against per-color rectangles, and YxytoXYZ, XYZtoYxy and TransformColor take a color into
''' XYZ, optionally through a 3x3 matrix, and back again. The set types hold one value per pattern
''' color and pass Clear, DivideBy, SetInvalidMax and conversion calls on to each member.
''' SetInvalidMax writes x and y of 1.0, which IsValid and xyIsValid reject, so later SetFrom
''' conversions skip those members and keep their earlier XYZ or u'v' values. The tristate sets
''' merge per-item pass results into one verdict in which any NoResult outranks a Fail.
''' </summary>
Public Module ColorSpace
    Public Structure TypeYxy
        ''' <summary>
        ''' Y1 is the luminance that YxytoXYZ uses as Y, and y2 is the chromaticity y paired with x.
        ''' </summary>
        Public Y1 As Double
        Public x As Double
        Public y2 As Double
        ''' <summary>
        ''' z is cleared and copied but never set by the conversions or changed by Add, Subtract or
        ''' DivideBy, so it keeps whatever was last copied into it.
        ''' </summary>
        Public z As Double

        ''' <summary>
        ''' Only the chromaticity is set, so Y1 stays 0 and IsValid returns False until a luminance
        ''' is assigned; xyIsValid can still pass.
        ''' </summary>
        Public Sub New(ByVal init_x As Double, ByVal init_y As Double)
            x = init_x
            y2 = init_y
        End Sub

        Public Sub Clear()
            Y1 = 0
            x = 0
            y2 = 0
            z = 0
        End Sub

        ''' <summary>
        ''' Copies all four fields, including z, which the arithmetic methods do not touch.
        ''' </summary>
        Public Sub Copy(ByVal Yxy As TypeYxy)
            Y1 = Yxy.Y1
            x = Yxy.x
            y2 = Yxy.y2
            z = Yxy.z
        End Sub

        Public Sub Set_xy(ByVal new_x As Double, ByVal new_y2 As Double)
            x = new_x
            y2 = new_y2
        End Sub

        ''' <summary>
        ''' Subtract, Add and DivideBy work on Y1, x and y2 only; z is left as it was.
        ''' </summary>
        Public Sub Subtract(ByVal Yxy As TypeYxy)
            Y1 -= Yxy.Y1
            x -= Yxy.x
            y2 -= Yxy.y2
        End Sub

        Public Sub Add(ByVal Yxy As TypeYxy)
            Y1 += Yxy.Y1
            x += Yxy.x
            y2 += Yxy.y2
        End Sub

        ''' <summary>
        ''' Division is on Doubles, so d = 0 gives infinity or NaN rather than an exception, and
        ''' that result then fails IsValid.
        ''' </summary>
        Public Sub DivideBy(ByVal d As Double)
            Y1 /= d
            x /= d
            y2 /= d
        End Sub

        ''' <summary>
        ''' Needs a positive luminance and x in (0, 0.8), y in (0, 0.9); for example Y1=50, x=0.31,
        ''' y=0.33 passes, while Y1=0 fails whatever x and y are.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return (Y1 > 0) AndAlso (x > 0 And x < 0.8) AndAlso (y2 > 0 And y2 < 0.9)
        End Function

        Public Function xyIsValid() As Boolean
            Return (x > 0 And x < 0.8) AndAlso (y2 > 0 And y2 < 0.9)
        End Function

        ''' <summary>
        ''' x = 1.0 is outside the x &lt; 0.8 bound, so both IsValid and xyIsValid reject this
        ''' marker, and the set conversions skip any member holding it.
        ''' </summary>
        Public Sub SetInvalidMax()
            Y1 = 10000.0
            x = 1.0
            y2 = 1.0
        End Sub

        ''' <summary>
        ''' For x=0.3, y=0.3 the sum 0.6 is below 1, and 0.3 is above 0.465*0.3 - 0.77 = -0.6305, so
        ''' the result is True.
        ''' </summary>
        Public Function IsRealColor() As Boolean
            Return (x + y2) < 1 And y2 > (0.465 * x - 0.77)
        End Function

        ''' <summary>
        ''' The boxes are open intervals and overlap, so one point can match several colors: x=0.45,
        ''' y=0.45 passes both IsWhite and IsYellow.
        ''' </summary>
        Public Function IsWhite() As Boolean
            Return x > 0.199 And x < 0.501 And y2 > 0.224 And y2 < 0.481
        End Function

        ''' <summary>
        ''' Besides the box, red also needs x + y &lt;= 1, which cuts off the top-right corner of
        ''' the rectangle.
        ''' </summary>
        Public Function IsRed() As Boolean
            'Could also be 'redorange' or 'orangered'
            Return x > 0.499 And x < 0.731 And y2 > 0.219 And y2 < 0.401 And (x + y2) <= 1
        End Function

        Public Function IsGreen() As Boolean
            Return x > 0.139 And x < 0.401 And y2 > 0.479 And y2 < 0.761
        End Function

        Public Function IsBlue() As Boolean
            Return x > 0.049 And x < 0.251 And y2 > 0.009 And y2 < 0.221
        End Function

        Public Function IsCyan() As Boolean
            Return x > 0.099 And x < 0.276 And y2 > 0.199 And y2 < 0.521
        End Function

        Public Function IsMagenta() As Boolean
            Return x > 0.244 And x < 0.591 And y2 > 0.079 And y2 < 0.286
        End Function

        Public Function IsYellow() As Boolean
            Return x > 0.349 And x < 0.551 And y2 > 0.399 And y2 < 0.606
        End Function

        ''' <summary>
        ''' Gray is tested with the white box and the second cyan and yellow patterns reuse the cyan
        ''' and yellow boxes; any other pattern returns bDefaultAnswer without looking at x or y.
        ''' </summary>
        Public Function IsColor(ByVal color As Display.ePatterns, Optional ByVal bDefaultAnswer As Boolean = False) As Boolean

            Select Case color
                Case Display.ePatterns.patRed
                    Return IsRed()
                Case Display.ePatterns.patGreen
                    Return IsGreen()
                Case Display.ePatterns.patBlue
                    Return IsBlue()
                Case Display.ePatterns.patCyan
                    Return IsCyan()
                Case Display.ePatterns.patMagenta
                    Return IsMagenta()
                Case Display.ePatterns.patYellow
                    Return IsYellow()
                Case Display.ePatterns.patWhite
                    Return IsWhite()
                Case Display.ePatterns.patGray
                    Return IsWhite()
                Case Display.ePatterns.patCyan2
                    Return IsCyan()
                Case Display.ePatterns.patYellow2
                    Return IsYellow()
                Case Else
                    Return bDefaultAnswer
            End Select

        End Function

        ''' <summary>
        ''' Mirrors the pattern overload by name; any name not listed returns bDefaultAnswer, so a
        ''' caller can choose whether unknown colors count as matches.
        ''' </summary>
        Public Function IsColor(ByVal colorname As String, Optional ByVal bDefaultAnswer As Boolean = False) As Boolean

            Select Case colorname
                Case "RED"
                    Return IsRed()
                Case "GREEN"
                    Return IsGreen()
                Case "BLUE"
                    Return IsBlue()
                Case "CYAN"
                    Return IsCyan()
                Case "MAGENTA"
                    Return IsMagenta()
                Case "YELLOW"
                    Return IsYellow()
                Case "WHITE"
                    Return IsWhite()
                Case "GRAY"
                    Return IsWhite()
                Case "CYAN2"
                    Return IsCyan()
                Case "YELLOW2"
                    Return IsYellow()
                Case Else
                    Return bDefaultAnswer
            End Select

        End Function

        ''' <summary>
        ''' Y1 goes through F2 and both chromaticity values through F4, with the labels Y, x and y.
        ''' </summary>
        Public Function Fmt() As String
            Return "Y=" & F2(Y1) & " x=" & F4(x) & " y=" & F4(y2)
        End Function

    End Structure

    ''' <summary>
    ''' Uses X = x/y*Y and Z = (1-x-y)/y*Y; for Y=100, x=0.3127, y=0.3290 this gives X ≈ 95.05 and Z
    ''' ≈ 108.91.
    ''' </summary>
    Public Function YxytoXYZ(ByVal Color As TypeYxy) As TypeXYZ

        Dim x1, x2, X, y, y2, z As Double

        ' VB names are case-insensitive, so Y here is the local y declared above, not a separate
        ' variable.
        Y = Color.Y1
        y2 = Color.y2
        x1 = Color.x
        x2 = (1 - x1 - y2)

        ' A y2 of zero makes both divisions yield infinity or NaN in Double arithmetic instead of
        ' raising an error.
        X = x1 / y2 * Y
        z = x2 / y2 * Y

        YxytoXYZ.X = X
        YxytoXYZ.Z = z
        YxytoXYZ.Y = Y
    End Function

    ''' <summary>
    ''' Normalizes by X+Y+Z; for X=95.05, Y=100, Z=108.91 the sum 303.96 gives x ≈ 0.3127 and y ≈
    ''' 0.3290. An all-zero input gives NaN for x and y, and z is left at 0.
    ''' </summary>
    Public Function XYZtoYxy(ByVal Color As TypeXYZ) As TypeYxy
        XYZtoYxy.x = Color.X / (Color.X + Color.Y + Color.Z)
        XYZtoYxy.y2 = Color.Y / (Color.X + Color.Y + Color.Z)
        XYZtoYxy.Y1 = Color.Y
    End Function

    ''' <summary>
    ''' Same formula for a Single array taken as X, Y, Z in elements 0 to 2; an array shorter than
    ''' three throws an index error.
    ''' </summary>
    Public Function XYZtoYxy(ByVal XYZ As Single()) As TypeYxy
        XYZtoYxy.x = XYZ(0) / (XYZ(0) + XYZ(1) + XYZ(2))
        XYZtoYxy.y2 = XYZ(1) / (XYZ(0) + XYZ(1) + XYZ(2))
        XYZtoYxy.Y1 = XYZ(1)
    End Function

    ''' <summary>
    ''' Converts the Yxy input to XYZ, multiplies that vector by the 3x3 matrix built from the nine
    ''' values, and converts the product back to Yxy in outColor.
    ''' </summary>
    Public Function TransformColor(ByVal inColor As TypeYxy, ByVal transformVector As Single(), ByRef outColor As TypeYxy) As Boolean
        Dim XYZ As TypeXYZ
        Dim outXYZ As TypeXYZ
        Dim scVector(2) As Double
        Dim scoutVector(2) As Double
        Dim xf As s33Matrix

        ' A missing or wrongly sized vector returns the default False and leaves outColor
        ' untouched, so callers must check the result before using outColor.
        If (transformVector Is Nothing) OrElse transformVector.Length <> 9 Then Exit Function
        xf = New s33Matrix
        xf.Copy1D(transformVector)
        XYZ = YxytoXYZ(inColor)
        scVector(0) = XYZ.X
        scVector(1) = XYZ.Y
        scVector(2) = XYZ.Z

        ' The XYZ triple is passed as a three-element Double vector, and the three returned
        ' elements are read back in X, Y, Z order.
        scoutVector = xf.MultiplyVector(scVector)

        outXYZ.X = scoutVector(0)
        outXYZ.Y = scoutVector(1)
        outXYZ.Z = scoutVector(2)

        outColor = XYZtoYxy(outXYZ)
        Return True
    End Function

    Public Structure TypeXYZ
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public Sub Clear()
            X = 0
            Y = 0
            Z = 0
        End Sub
        ''' <summary>
        ''' Reads elements 0, 1 and 2 as X, Y, Z; a shorter array throws.
        ''' </summary>
        Public Sub SetFromArray(ByVal aSngXYZ As Single())
            X = aSngXYZ(0)
            Y = aSngXYZ(1)
            Z = aSngXYZ(2)
        End Sub
    End Structure

    Public Structure TypeFrequency
        Public Fx1 As Integer
        Public Fx2 As Integer
        Private _X As Integer
        ''' <summary>
        ''' Computed lazily and cached in _X: it is recalculated only while the cached value is zero
        ''' or negative, so later changes to Fx1 or Fx2 have no effect until Clear resets _X.
        ''' </summary>
        Public ReadOnly Property X() As Integer
            Get

                If (_X <= 0) Then
                    ' For Fx1=100 and Fx2=30, 100 + 1.666*30 = 149.98, which rounds to 150;
                    ' Math.Round rounds exact halves to the even neighbor.
                    _X = CInt(Math.Round(Fx1 + 1.666 * Fx2))
                End If
                Return _X
            End Get
        End Property
        Public Fy As Integer
        Public Fz As Integer
        Public Sub Clear()
            Fx1 = 0
            Fx2 = 0
            ' Resetting _X here is what forces X to be recomputed from new Fx1 and Fx2 values.
            _X = 0
            Fy = 0
            Fz = 0
        End Sub
    End Structure

    Public Structure PrimaryFreqSet
        Public White, Red, Green, Blue As TypeFrequency
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
        End Sub
    End Structure

    Public Structure CalFreqSet
        Public White, Red, Green, Blue As TypeFrequency
        Public Cyanseg As TypeFrequency
        Public Yellowseg As TypeFrequency
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyanseg.Clear()
            Yellowseg.Clear()
        End Sub
    End Structure

    ''' <summary>
    ''' A class, unlike the structure sets, so passing an instance shares it with the caller instead
    ''' of copying it; its structure fields are still changed in place by Clear.
    ''' </summary>
    Public Class M2FreqSet
        Public White, Red, Green, Blue, Cyan, Yellow, Magenta As TypeFrequency
        Public segCyan As TypeFrequency
        Public segYellow As TypeFrequency

        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            segCyan.Clear()
            segYellow.Clear()
        End Sub

    End Class

    Public Structure PrimaryYxySet
        Public White, Red, Green, Blue As TypeYxy

        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
        End Sub
    End Structure

    Public Structure SecondaryYxySet
        Public Cyan, Yellow, Magenta As TypeYxy
        Public Sub Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
        End Sub
    End Structure

    ''' <summary>
    ''' Holds one Yxy reading for every pattern, including gray and black, so that it can be
    ''' averaged or marked invalid as a whole.
    ''' </summary>
    Public Structure FullYxySet
        Public White, Red, Green, Blue As TypeYxy
        Public Cyan, Yellow, Magenta As TypeYxy
        Public Gray, Black As TypeYxy
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            Gray.Clear()
            Black.Clear()
        End Sub
        ''' <summary>
        ''' Meant for averaging sums; black is divided as well, so a d of zero makes every member
        ''' infinite or NaN.
        ''' </summary>
        Public Sub DivideBy(ByVal d As Double)
            White.DivideBy(d)
            Red.DivideBy(d)
            Green.DivideBy(d)
            Blue.DivideBy(d)

            Cyan.DivideBy(d)
            Yellow.DivideBy(d)
            Magenta.DivideBy(d)

            Gray.DivideBy(d)
            Black.DivideBy(d)
        End Sub
        Public Sub SetInvalidMax()
            White.SetInvalidMax()
            Red.SetInvalidMax()
            Green.SetInvalidMax()
            Blue.SetInvalidMax()

            Cyan.SetInvalidMax()
            Yellow.SetInvalidMax()
            Magenta.SetInvalidMax()

            Gray.SetInvalidMax()
            Black.SetInvalidMax()
        End Sub

        ''' <summary>
        ''' Only the secondaries are converted, and without an IsValid check, so an all-zero XYZ
        ''' entry gives NaN chromaticity.
        ''' </summary>
        Public Sub SetCYMFrom(ByVal xyzSet As FullXYZSet)
            Cyan = XYZtoYxy(xyzSet.Cyan)
            Yellow = XYZtoYxy(xyzSet.Yellow)
            Magenta = XYZtoYxy(xyzSet.Magenta)
        End Sub
    End Structure

    ''' <summary>
    ''' Same role as FullYxySet but for the M2 pattern list, with two segment colors in place of
    ''' gray and black; as a class it is shared by reference.
    ''' </summary>
    Public Class M2YxySet
        Public White, Red, Green, Blue As TypeYxy
        Public Cyan, Yellow, Magenta As TypeYxy
        Public segCyan As TypeYxy
        Public segYellow As TypeYxy
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            segCyan.Clear()
            segYellow.Clear()
        End Sub
        ''' <summary>
        ''' Copies member by member into this instance instead of replacing the reference, so every
        ''' other holder of this object sees the new values.
        ''' </summary>
        Public Sub Copy(ByVal m2set As M2YxySet)
            With m2set
                White.Copy(.White)
                Red.Copy(.Red)
                Green.Copy(.Green)
                Blue.Copy(.Blue)

                Cyan.Copy(.Cyan)
                Yellow.Copy(.Yellow)
                Magenta.Copy(.Magenta)

                segCyan.Copy(.segCyan)
                segYellow.Copy(.segYellow)
            End With
        End Sub
        ''' <summary>
        ''' Applied member by member to Y1, x and y2, for example to take a reference reading away
        ''' from a measurement.
        ''' </summary>
        Public Sub Subtract(ByVal m2set As M2YxySet)
            With m2set
                White.Subtract(.White)
                Red.Subtract(.Red)
                Green.Subtract(.Green)
                Blue.Subtract(.Blue)

                Cyan.Subtract(.Cyan)
                Yellow.Subtract(.Yellow)
                Magenta.Subtract(.Magenta)

                segCyan.Subtract(.segCyan)
                segYellow.Subtract(.segYellow)
            End With
        End Sub
        Public Sub DivideBy(ByVal d As Double)
            White.DivideBy(d)
            Red.DivideBy(d)
            Green.DivideBy(d)
            Blue.DivideBy(d)

            Cyan.DivideBy(d)
            Yellow.DivideBy(d)
            Magenta.DivideBy(d)

            segCyan.DivideBy(d)
            segYellow.DivideBy(d)
        End Sub
        Public Sub SetInvalidMax()
            White.SetInvalidMax()
            Red.SetInvalidMax()
            Green.SetInvalidMax()
            Blue.SetInvalidMax()

            Cyan.SetInvalidMax()
            Yellow.SetInvalidMax()
            Magenta.SetInvalidMax()

            segCyan.SetInvalidMax()
            segYellow.SetInvalidMax()
        End Sub

        Public Sub SetCYMFrom(ByVal xyzSet As M2XYZSet)
            Cyan = XYZtoYxy(xyzSet.Cyan)
            Yellow = XYZtoYxy(xyzSet.Yellow)
            Magenta = XYZtoYxy(xyzSet.Magenta)
        End Sub
    End Class
    ''' <summary>
    ''' The four-member set that WrgbXYZSet.SetFrom and SetRGBFrom accept as input.
    ''' </summary>
    Public Structure WrgbYxySet
        Public White, Red, Green, Blue As TypeYxy
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
        End Sub
        Public Sub DivideBy(ByVal d As Double)
            White.DivideBy(d)
            Red.DivideBy(d)
            Green.DivideBy(d)
            Blue.DivideBy(d)
        End Sub
        Public Sub SetInvalidMax()
            White.SetInvalidMax()
            Red.SetInvalidMax()
            Green.SetInvalidMax()
            Blue.SetInvalidMax()
        End Sub
    End Structure
    ''' <summary>
    ''' XYZ counterpart of FullYxySet, filled from it through SetFrom or SetRGBFrom.
    ''' </summary>
    Public Structure FullXYZSet
        Public White, Red, Green, Blue As TypeXYZ
        Public Cyan, Yellow, Magenta As TypeXYZ
        Public Gray, Black As TypeXYZ
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            Gray.Clear()
            Black.Clear()
        End Sub
        Public Sub SetFrom(ByVal YxySet As FullYxySet)
            'make sure we don't set the invalid count values
            If YxySet.White.IsValid() Then
                White = YxytoXYZ(YxySet.White)
            End If
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If

            If YxySet.Cyan.IsValid() Then
                Cyan = YxytoXYZ(YxySet.Cyan)
            End If
            If YxySet.Yellow.IsValid() Then
                Yellow = YxytoXYZ(YxySet.Yellow)
            End If
            If YxySet.Magenta.IsValid() Then
                Magenta = YxytoXYZ(YxySet.Magenta)
            End If

            If YxySet.Gray.IsValid() Then
                Gray = YxytoXYZ(YxySet.Gray)
            End If
            If YxySet.Black.IsValid() Then
                Black = YxytoXYZ(YxySet.Black)
            End If
        End Sub
        ''' <summary>
        ''' Updates only the primaries; white, the secondaries, gray and black are left unchanged.
        ''' </summary>
        Public Sub SetRGBFrom(ByVal YxySet As FullYxySet)
            'make sure we don't set the invalid count values
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If
        End Sub

    End Structure

    ''' <summary>
    ''' Each field holds one profile's result; they start as NoResult so that unchecked profiles do
    ''' not count as passed.
    ''' </summary>
    Public Class ColorProfileTristateSet
        Public SimulationPass As TriStateResult
        Public ControlRoomPass As TriStateResult
        Public LowAmbientPass As TriStateResult
        Public OnCameraPass As TriStateResult
        Public SecurityPass As TriStateResult
        Public StudioMonPass As TriStateResult
        Public EcoPass As TriStateResult
        ''' <summary>
        ''' Pass needs all seven to pass; otherwise one NoResult gives NoResult, so {Pass, Fail,
        ''' NoResult, ...} reports NoResult and Fail is returned only when every field is decided
        ''' and at least one failed.
        ''' </summary>
        Public Function CheckAllPass() As TriStateResult
            If SimulationPass = TriStateResult.Pass And
               ControlRoomPass = TriStateResult.Pass And
               LowAmbientPass = TriStateResult.Pass And
               OnCameraPass = TriStateResult.Pass And
               SecurityPass = TriStateResult.Pass And
               StudioMonPass = TriStateResult.Pass And
               EcoPass = TriStateResult.Pass Then
                Return TriStateResult.Pass
            ElseIf SimulationPass = TriStateResult.NoResult Or ControlRoomPass = TriStateResult.NoResult Or LowAmbientPass = TriStateResult.NoResult Or OnCameraPass = TriStateResult.NoResult Or SecurityPass = TriStateResult.NoResult Or StudioMonPass = TriStateResult.NoResult Or EcoPass = TriStateResult.NoResult Then
                Return TriStateResult.NoResult
            Else
                Return TriStateResult.Fail
            End If
        End Function
        ''' <summary>
        ''' Only ControlRoomPass and SecurityPass count here, with the same order of precedence as
        ''' CheckAllPass.
        ''' </summary>
        Public Function CheckProductionPass() As TriStateResult
            If ControlRoomPass = TriStateResult.Pass And
               SecurityPass = TriStateResult.Pass Then
                Return TriStateResult.Pass
            ElseIf ControlRoomPass = TriStateResult.NoResult Or SecurityPass = TriStateResult.NoResult Then
                Return TriStateResult.NoResult
            Else
                Return TriStateResult.Fail
            End If
        End Function
        ''' <summary>
        ''' The reset is needed because a new instance would otherwise hold the enum's default value
        ''' rather than NoResult.
        ''' </summary>
        Public Sub New()
            ResetToNoResult()
        End Sub
        Public Sub ResetToNoResult()
            SimulationPass = TriStateResult.NoResult
            ControlRoomPass = TriStateResult.NoResult
            LowAmbientPass = TriStateResult.NoResult
            OnCameraPass = TriStateResult.NoResult
            SecurityPass = TriStateResult.NoResult
            StudioMonPass = TriStateResult.NoResult
            EcoPass = TriStateResult.NoResult
        End Sub
    End Class
    ''' <summary>
    ''' Per-color results, merged with the same Pass, then NoResult, then Fail precedence as the
    ''' profile set.
    ''' </summary>
    Public Class ColorDeltasTristateSet
        Public WhitePass As TriStateResult
        Public RedPass As TriStateResult
        Public GreenPass As TriStateResult
        Public BluePass As TriStateResult
        Public CyanPass As TriStateResult
        Public YellowPass As TriStateResult
        Public MagentaPass As TriStateResult
        Public Function CheckAllPass() As TriStateResult
            If WhitePass = TriStateResult.Pass And
               RedPass = TriStateResult.Pass And
               GreenPass = TriStateResult.Pass And
               BluePass = TriStateResult.Pass And
               CyanPass = TriStateResult.Pass And
               YellowPass = TriStateResult.Pass And
               MagentaPass = TriStateResult.Pass Then
                Return TriStateResult.Pass
            ElseIf WhitePass = TriStateResult.NoResult Or RedPass = TriStateResult.NoResult Or GreenPass = TriStateResult.NoResult Or BluePass = TriStateResult.NoResult Or CyanPass = TriStateResult.NoResult Or YellowPass = TriStateResult.NoResult Or MagentaPass = TriStateResult.NoResult Then
                Return TriStateResult.NoResult
            Else
                Return TriStateResult.Fail
            End If
        End Function
        Public Sub New()
            ResetToNoResult()
        End Sub
        Public Sub ResetToNoResult()
            WhitePass = TriStateResult.NoResult
            RedPass = TriStateResult.NoResult
            GreenPass = TriStateResult.NoResult
            BluePass = TriStateResult.NoResult
            CyanPass = TriStateResult.NoResult
            YellowPass = TriStateResult.NoResult
            MagentaPass = TriStateResult.NoResult
        End Sub
    End Class

    ''' <summary>
    ''' XYZ counterpart of M2YxySet; as a class it is changed in place by SetFrom and shared with
    ''' every holder.
    ''' </summary>
    Public Class M2XYZSet
        Public White, Red, Green, Blue As TypeXYZ
        Public Cyan, Yellow, Magenta As TypeXYZ
        Public segCyan As TypeXYZ
        Public segYellow As TypeXYZ
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            segCyan.Clear()
            segYellow.Clear()
        End Sub
        ''' <summary>
        ''' Each member is converted only if its Yxy source passes IsValid, so members marked
        ''' invalid or never measured keep their earlier XYZ values.
        ''' </summary>
        Public Sub SetFrom(ByVal YxySet As M2YxySet)
            'make sure we don't try to set the invalid count values
            'TypeXYZ is default init to 0
            With YxySet
                If .White.IsValid() Then
                    White = YxytoXYZ(.White)
                End If
                If .Red.IsValid() Then
                    Red = YxytoXYZ(.Red)
                End If
                If .Green.IsValid() Then
                    Green = YxytoXYZ(.Green)
                End If
                If .Blue.IsValid() Then
                    Blue = YxytoXYZ(.Blue)
                End If

                If .Cyan.IsValid() Then
                    Cyan = YxytoXYZ(.Cyan)
                End If
                If .Yellow.IsValid() Then
                    Yellow = YxytoXYZ(.Yellow)
                End If
                If .Magenta.IsValid() Then
                    Magenta = YxytoXYZ(.Magenta)
                End If
                If .segCyan.IsValid() Then
                    segCyan = YxytoXYZ(.segCyan)
                End If
                If .segYellow.IsValid() Then
                    segYellow = YxytoXYZ(.segYellow)
                End If
            End With

        End Sub
        ''' <summary>
        ''' Updates only red, green and blue, leaving white, the secondaries and the segments as
        ''' they were.
        ''' </summary>
        Public Sub SetRGBFrom(ByVal YxySet As M2YxySet)
            'make sure we don't try to set the invalid count values
            'TypeXYZ is default init to 0
            With YxySet
                If .Red.IsValid() Then
                    Red = YxytoXYZ(.Red)
                End If
                If .Green.IsValid() Then
                    Green = YxytoXYZ(.Green)
                End If
                If .Blue.IsValid() Then
                    Blue = YxytoXYZ(.Blue)
                End If
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Four-color XYZ set that can be filled from either a FullYxySet or a WrgbYxySet; each
    ''' overload converts only members that pass IsValid.
    ''' </summary>
    Public Structure WrgbXYZSet
        Public White As TypeXYZ
        Public Red As TypeXYZ
        Public Green As TypeXYZ
        Public Blue As TypeXYZ
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
        End Sub
        Public Sub SetFrom(ByVal YxySet As FullYxySet)
            If YxySet.White.IsValid() Then
                White = YxytoXYZ(YxySet.White)
            End If
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If
        End Sub
        Public Sub SetFrom(ByVal YxySet As WrgbYxySet)
            If YxySet.White.IsValid() Then
                White = YxytoXYZ(YxySet.White)
            End If
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If
        End Sub
        ''' <summary>
        ''' The two SetRGBFrom overloads skip white and change the primaries only.
        ''' </summary>
        Public Sub SetRGBFrom(ByVal YxySet As FullYxySet)
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If
        End Sub
        Public Sub SetRGBFrom(ByVal YxySet As WrgbYxySet)
            If YxySet.Red.IsValid() Then
                Red = YxytoXYZ(YxySet.Red)
            End If
            If YxySet.Green.IsValid() Then
                Green = YxytoXYZ(YxySet.Green)
            End If
            If YxySet.Blue.IsValid() Then
                Blue = YxytoXYZ(YxySet.Blue)
            End If
        End Sub
    End Structure
    ''' <summary>
    ''' Unsigned 16-bit channel values, so each channel ranges from 0 to 65535.
    ''' </summary>
    Public Structure u16Color
        Public red As UInt16
        Public green As UInt16
        Public blue As UInt16
        Public Sub Clear()
            red = 0
            green = 0
            blue = 0
        End Sub
    End Structure
    Public Structure SngColor
        Public red As Single
        Public green As Single
        Public blue As Single
        Public Sub Clear()
            red = 0.0
            green = 0.0
            blue = 0.0
        End Sub
    End Structure
    ''' <summary>
    ''' Stores chromaticity only; no luminance is kept, so ToYxy cannot recover Y.
    ''' </summary>
    Public Structure uvPrime
        'CIE 1976 UCS color space
        Public u As Double ' 4X/(X+15Y+3Z)
        Public v As Double ' 9Y/(X+15Y+3Z)
        Public Sub Clear()
            u = 0
            v = 0
        End Sub
        ''' <summary>
        ''' The same u'v' as the chromaticity overloads, since scaling X, Y and Z by one factor
        ''' cancels; an all-zero XYZ divides by zero and yields NaN.
        ''' </summary>
        Public Sub SetFrom(ByVal xyz As TypeXYZ)
            Dim d As Double
            d = xyz.X + (15 * xyz.Y) + (3 * xyz.Z)
            u = (4 * xyz.X) / d
            v = (9 * xyz.Y) / d
        End Sub
        ''' <summary>
        ''' For x=0.3127, y=0.3290 the denominator is 3.948 - 0.6254 + 3 = 6.3226, giving u ≈ 0.1978
        ''' and v ≈ 0.4683.
        ''' </summary>
        Public Sub SetFrom(ByVal x As Double, ByVal y As Double)
            Dim d As Double
            d = (12 * y) - (2 * x) + 3
            u = (4 * x) / d
            v = (9 * y) / d
        End Sub
        ''' <summary>
        ''' Same formula as the x,y overload, reading x and y2 and ignoring Y1.
        ''' </summary>
        Public Sub SetFrom(ByVal Yxy As TypeYxy)
            Dim d As Double
            d = (12 * Yxy.y2) - (2 * Yxy.x) + 3
            u = (4 * Yxy.x) / d
            v = (9 * Yxy.y2) / d
        End Sub
        ''' <summary>
        ''' Straight-line distance in the u'v' plane, so it is symmetric and zero for identical
        ''' points.
        ''' </summary>
        Public Function DistanceTo(ByVal uv As uvPrime) As Double
            Return Math.Sqrt(Math.Pow(uv.u - Me.u, 2) + Math.Pow(uv.v - Me.v, 2))
        End Function
        ''' <summary>
        ''' Inverse of SetFrom: u=0.1978, v=0.4683 gives d ≈ 5.694 and returns x ≈ 0.3126, y ≈
        ''' 0.3290, with Y1 left at 0, so the result fails IsValid but passes xyIsValid.
        ''' </summary>
        Public Function ToYxy() As TypeYxy
            Dim d As Double
            d = 6 * u - 16 * v + 12
            ToYxy.x = 9 * u / d
            ToYxy.y2 = (4 * v) / d
        End Function

    End Structure
    ''' <summary>
    ''' u'v' counterpart of M2YxySet; its structure members are updated in place by SetFrom.
    ''' </summary>
    Public Class M2uvSet
        Public White As uvPrime
        Public Red As uvPrime
        Public Green As uvPrime
        Public Blue As uvPrime
        Public Cyan As uvPrime
        Public Yellow As uvPrime
        Public Magenta As uvPrime
        Public segCyan As uvPrime
        Public segYellow As uvPrime
        Public Sub Clear()
            White.Clear()
            Red.Clear()
            Green.Clear()
            Blue.Clear()
            Cyan.Clear()
            Yellow.Clear()
            Magenta.Clear()
            segCyan.Clear()
            segYellow.Clear()
        End Sub
        ''' <summary>
        ''' Uses xyIsValid instead of IsValid because u'v' needs only chromaticity, so readings with
        ''' zero luminance still convert while members marked by SetInvalidMax are skipped.
        ''' </summary>
        Public Sub SetFrom(ByVal YxySet As M2YxySet)
            'make sure we don't try to set the invalid count values
            With YxySet
                If .White.xyIsValid() Then
                    White.SetFrom(.White) 'conv YXY to uv
                End If
                If .Red.xyIsValid() Then
                    Red.SetFrom(.Red)
                End If
                If .Green.xyIsValid() Then
                    Green.SetFrom(.Green)
                End If
                If .Blue.xyIsValid() Then
                    Blue.SetFrom(.Blue)
                End If

                If .Cyan.xyIsValid() Then
                    Cyan.SetFrom(.Cyan)
                End If
                If .Yellow.xyIsValid() Then
                    Yellow.SetFrom(.Yellow)
                End If
                If .Magenta.xyIsValid() Then
                    Magenta.SetFrom(.Magenta)
                End If
                If .segCyan.xyIsValid() Then
                    segCyan.SetFrom(.segCyan)
                End If
                If .segYellow.xyIsValid() Then
                    segYellow.SetFrom(.segYellow)
                End If
            End With

        End Sub

    End Class
    ''' <summary>
    ''' Unlike TypeFrequency, FX is a plain stored field here and is not derived from Fx1 and Fx2.
    ''' </summary>
    Public Structure TypeFx1x2Xyz
        Public Fx1 As Integer
        Public Fx2 As Integer
        Public FX As Integer
        Public Fy As Integer
        Public Fz As Integer
    End Structure

    ''' <summary>
    ''' Plain holder of three Double channel values with no conversion logic attached.
    ''' </summary>
    Public Structure TypeRGB
        Public R As Double
        Public G As Double
        Public B As Double
    End Structure
End Module
