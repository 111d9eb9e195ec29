Imports System.Threading

''' <summary>
''' Model-specific subclass of the Display class for Clarity LEDs.
''' </summary>
''' <remarks></remarks>
Public Class ClarityDisplay
    Inherits Display

#Region "LOW LEVEL METHODS / MEMBER VARIABLES THAT DIRECTLY INTERFACE WITH A DISPLAY"

    ''' <summary>
    ''' Every command in this class goes through this one ClarityASCII instance, so its address, log
    ''' and delay settings apply to all calls made by this display object.
    ''' </summary>
    Private WithEvents s_Clarity As New ClarityASCII
    ''' <summary>
    ''' Stays Unknown until the calibration data has been read. GetCalData overwrites it on every
    ''' call, including with Unknown when the reply cannot be classified.
    ''' </summary>
    Private s_CalibrationType As CalibrationType = CalibrationType.Unknown
    Private bCSBMirrorActuated As Boolean = False

    ''' <summary>
    ''' Address of the display
    ''' </summary>
    ''' <value>Original Clarity LED's do not use addresses. Newer devices use 2-digit addresses.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property Address() As String
        Get
            Return s_Clarity.CubeAddress
        End Get
        Set(ByVal Value As String)
            s_Clarity.CubeAddress = Value
        End Set
    End Property

    Public Overrides Property CalibrationType As CalibrationType
        Get
            ' This is a lazy query. If the display cannot report a known layout, the value stays
            ' Unknown and every later read goes back to the display.
            If s_CalibrationType = CalibrationType.Unknown Then QueryAndSetCalibrationType()
            Return s_CalibrationType
        End Get
        Set(value As CalibrationType)
            s_CalibrationType = value
        End Set
    End Property

    ''' <summary>
    ''' Display address that should be used for first-time configuration of a factory-default display
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Classic Clarity displays use a CUBE.ADDRESS instead of a display ID.</remarks>
    Public Overrides ReadOnly Property DefaultAddress() As String
        Get
            Return "--"
        End Get
    End Property


    Public Overrides ReadOnly Property IsTypeClarity() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsTypeZenrazo() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsTypeMosaic() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ValidDisplayID(ByRef sDisplayID As String) As Boolean
        ' The caller's variable is changed here: a single character is padded to two, so "7"
        ' becomes "07" before validation.
        If Len(sDisplayID) = 1 Then sDisplayID = "0" & sDisplayID
        Return ClarityASCII.ValidCubeAddress(sDisplayID)
    End Function

    Public Overrides ReadOnly Property LastID() As String
        Get
            On Error GoTo ErrorHandler
            ' Any error reading the last ID leaves the result as Nothing.
            LastID = s_Clarity.LastID
ErrorHandler:
        End Get
    End Property

    Public Overrides ReadOnly Property ConnectionIsOpen() As Boolean
        Get
            Return s_Clarity.IsOpen
        End Get
    End Property
    Public Overrides ReadOnly Property ConnectionIsOpenViaTCP() As Boolean
        Get
            Return s_Clarity.IsOpenTCP
        End Get
    End Property
    Public Overrides ReadOnly Property ConnectionIsOpenViaUDP() As Boolean
        Get
            Return s_Clarity.IsOpenUDP
        End Get
    End Property
    Public Overrides Sub ConnectionClose()
        s_Clarity.Close()
    End Sub

    Public Overrides Property Log() As IOLog
        Get
            Return s_Clarity.Log
        End Get
        Set(ByVal Value As IOLog)
            s_Clarity.Log = Value
        End Set
    End Property

    Public Overrides Sub Reset()
        Throw New Exception("RESET NOT IMPLEMENTED FOR CLARITY CUBES")
    End Sub


    Public Overrides Function OnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
        On Error GoTo ErrorHandler
        ' A non-numeric or missing reply makes CInt throw, which lands at ErrorHandler and reports not
        ' warmed up.
        If CInt(s_Clarity.OP_Get("lamp.on.minutes", "")) >= nMinutesRequiredOn Then Return True
ErrorHandler:
        Return False
    End Function

    Public Overrides Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
        Return s_Clarity.OpenSerialPort(iPort, iBaud)
    End Function
    Public Overrides Function OpenTCP(ByVal sIP As String, ByVal iPort As Integer) As Boolean
        ' Only port 57 opens a connection. The port number is not passed on, and any other port
        ' returns False without trying.
        If iPort = 57 Then Return s_Clarity.OpenWallNetTCP(sIP)
        Return False
    End Function
    Public Overrides Function OpenUDP(ByVal sIP As String, ByVal iPort As Integer) As Boolean
        If iPort = 57 Then Return s_Clarity.OpenWallNetUDP(sIP)
        Return False
    End Function

    Public Overrides Function Ping() As Boolean
        On Error GoTo ErrorHandler
        ' Any non-empty PATTERN reply counts as alive. When the link is closed or the query
        ' throws, the result is False.
        If ConnectionIsOpen Then Return (s_Clarity.OP_Get("PATTERN", "").Length > 0)
ErrorHandler:
    End Function

    Public Overrides Sub SetCCAEnable(ByVal bEnable As Boolean)
        Send("CCA.Enable = " & IIf(bEnable, "1", "0"))
    End Sub
    Public Overrides Function GetCCAEnabled() As Boolean
        Return (s_Clarity.OP_Get("cca.enable", "") = "1")
    End Function
    Public Overrides Sub SetCSCEnable(ByVal bEnable As Boolean)
        Send("CSC.Enable = " & IIf(bEnable, "1", "0"))
    End Sub
    Public Overrides Function GetCSCEnabled() As Boolean
        Return (s_Clarity.OP_Get("csc.enable", "") = "1")
    End Function
    Public Overrides Sub CCADownload3021(ByVal Data() As Integer)

        ' The mailbox receives a leading 65535 (the decimal text of &HFFFF) before the data
        ' values.
        WriteLine("op" & Address & " CCA.Mailbox =" & &HFFFF)

        Dim i As Integer
        ' Sends exactly 39 values (indices 0 to 38), so Data must have at least 39 elements.
        For i = 0 To 38
            WriteLine("op" & Address & " CCA.Mailbox =" & Data(i))
        Next i

    End Sub
    Public Overrides Sub CCADownload(ByVal Data() As Integer)


        ' The same leading 65535 precedes the 33-value download.
        WriteLine("op" & Address & " CCA.Mailbox =" & &HFFFF)

        Dim i As Integer
        ' Sends exactly 33 values (indices 0 to 32), so Data must have at least 33 elements.
        For i = 0 To 32
            WriteLine("op" & Address & " CCA.Mailbox =" & Data(i))
        Next i


    End Sub
    Public Overrides Function GetCCA(ByRef CCA() As Single, Optional ByVal WhichCCA As Integer = 1) As Boolean
        On Error GoTo ErrorHandler
        Dim sField As String = ""
        Dim i As Integer
        Dim vals() As Integer
        Dim bRet As Boolean = False
        sField = s_Clarity.LI_Get("CCA.VALUES(" & WhichCCA & ")", "")
        If sField.StartsWith("{") Then
            ReDim vals(32)
            vals = ClarityList.Parse(sField)
            ' Only lists of exactly 33 or 39 entries are accepted. Any other length returns False
            ' and leaves CCA untouched.
            If vals.GetUpperBound(0) > 31 Then
                If vals.GetUpperBound(0) = 32 Then
                    ReDim CCA(32)
                    For i = 0 To 32
                        ' Values are scaled by 1/32768, so 32768 gives 1.0 and 16384 gives 0.5.
                        CCA(i) = vals(i) / 32768
                    Next i
                    bRet = True
                ElseIf vals.GetUpperBound(0) = 38 Then
                    ReDim CCA(38)
                    For i = 0 To 38
                        CCA(i) = vals(i) / 32768
                    Next i
                    bRet = True
                End If
            End If
        End If
        Return bRet
ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "GetCCA", Err.Description)
        Return False
    End Function

    Public Overrides Sub Pattern(ByVal pattern As ePatterns)
        ' These colors are drawn as a custom RGB or DLP pattern and return early, without touching
        ' the named "pattern" field.
        Select Case pattern
            Case ePatterns.patCyan
                RGBPattern(0, 255, 255)
                Exit Sub
            Case ePatterns.patYellow
                RGBPattern(255, 255, 0)
                Exit Sub
            Case ePatterns.patMagenta
                RGBPattern(255, 0, 255)
                Exit Sub
            Case ePatterns.patCyan2
                DLPPattern("CYAN")
                Exit Sub
            Case ePatterns.patYellow2
                DLPPattern("YELLOW")
                Exit Sub
        End Select

        Dim sPat As String

        Select Case pattern
            Case ePatterns.patWhite
                sPat = "WHITE"
            Case ePatterns.patGray
                sPat = "GRAY"
            Case ePatterns.patBlack
                sPat = "BLACK"
            Case ePatterns.patRed
                sPat = "RED"
            Case ePatterns.patGreen
                sPat = "GREEN"
            Case ePatterns.patBlue
                sPat = "BLUE"
            Case ePatterns.patGrid
                sPat = "GRID"
            Case ePatterns.patFocus
                sPat = "FOCUS"
            Case ePatterns.patUniformity
                sPat = "UNIFORMITY"
            Case ePatterns.patRedscale
                sPat = "RED.SCALE"
            Case ePatterns.patGrayscale
                sPat = "GRAY.SCALE"
            Case ePatterns.patColorBars
                sPat = "COLOR.BARS"
            Case ePatterns.patNone
                sPat = "NONE"
            ' Unrecognised patterns fall back to NONE rather than raising an error.
            Case Else
                sPat = "NONE"

        End Select

        ' Any DLP test pattern is switched off before the named pattern is set. DLPPattern also
        ' waits one second.
        DLPPattern("NONE")
        Send("pattern = " & sPat)
    End Sub

    Public Overrides Sub RGBPattern(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer)
        ' Clears any DLP test pattern first. The three channels are then sent one at a time, each
        ' as a separate command.
        DLPPattern("NONE")
        Send("custom.Pattern(red) = " & iRed.ToString())
        Send("custom.Pattern(Green) = " & iGreen.ToString())
        Send("custom.Pattern(Blue) = " & iBlue.ToString())
    End Sub
    Public Overridable Sub DLPPattern(ByVal sPat As String)
        Send("dlp.test.pattern = " & sPat)

        ' The one-second pause runs after every DLP pattern change, so each Pattern or RGBPattern
        ' call takes at least one second.
        Call Thread.Sleep(1000)
    End Sub

    Public Overrides Sub SetWhitePeakingLevel(ByVal iWP As Integer)
        Send("White.Peaking =" & iWP)
    End Sub

    Public Overrides Sub SetUniformityCorrectionEnable(ByVal bEnable As Boolean)
        Send("Uniformity.correction=" & IIf(bEnable, "1", "0"))
    End Sub
    Public Overrides Function GetUniformityCorrectionEnabled() As Boolean
        Return (s_Clarity.OP_Get("Uniformity.correction", "") = "1")
    End Function

    Public Overrides Sub SetWhiteBoostEnable(ByVal bEnable As Boolean)

        Send("White.boost=" & IIf(bEnable, "1", "0"))


    End Sub

    Public Overrides Function GetWhiteBoostEnabled() As Boolean

        Return (s_Clarity.OP_Get("White.boost", "") = "1")

    End Function

    Public Overrides Function DisableCCAandCSC(myWall As Wall) As Boolean
        On Error GoTo ErrorHandler
        ' CCA is disabled first. If that fails, CSC is not touched and False is returned.
        If Not myWall.GlobalSetAndConfirm("CCA.ENABLE", "0", 3) Then
            Return False
        End If
        If Not myWall.GlobalSetAndConfirm("CSC.ENABLE", "0", 3) Then
            Return False
        End If
        Return True
ErrorHandler:   ' some global command failed
        Return False
    End Function

    Public Overrides Function EnableCCA(myWall As Wall) As Boolean
        On Error GoTo ErrorHandler
        Return myWall.GlobalSetAndConfirm("CCA.ENABLE", "1", 3)
ErrorHandler:   ' some global command failed
        Return False
    End Function

    Public Overrides Function DisableCSC(myWall As Wall) As Boolean
        On Error GoTo ErrorHandler
        If Not myWall.GlobalSetAndConfirm("CSC.ENABLE", "0", 3) Then
            Return False
        End If
        Return True
ErrorHandler:   ' some global command failed
        Return False
    End Function

    Public Overrides Function EnableCSC(myWall As Wall) As Boolean
        On Error GoTo ErrorHandler
        If Not myWall.GlobalSetAndConfirm("CSC.ENABLE", "1", 3) Then
            Return False
        End If
        Return True
ErrorHandler:   ' some global command failed
        Return False
    End Function

    Public Overrides Sub EnableCCAandCSC(myWall As Wall)
        On Error GoTo ErrorHandler
        ' Both results are ignored. CSC is attempted even if CCA failed, and nothing reports
        ' failure to the caller.
        myWall.GlobalSetAndConfirm("CCA.ENABLE", "1", 3)
        myWall.GlobalSetAndConfirm("CSC.ENABLE", "1", 3)
ErrorHandler:
    End Sub


    Public Overrides Sub SecondaryColorBoost(bEnable As Boolean)
        Throw New Exception("Secondary Color Boost not implemented")
    End Sub

    Public Overrides Sub IndexSet(ByVal iIdx As Integer)
        Send("index.delay = " & iIdx)
    End Sub

    Public Overrides Function GetColorTarget(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
        On Error GoTo ErrorHandler
        Dim vals() As UInt16 = ListGetWORD("COLOR.TARGET", ColorTarget2String(whichColor))
        ' At least three values are required. A shorter or missing list returns False and leaves
        ' aGainXY unchanged.
        If vals IsNot Nothing AndAlso vals.Length >= 3 Then
            Dim dvals(vals.GetUpperBound(0)) As Single
            For i As Integer = 0 To vals.GetUpperBound(0)
                ' All entries are decoded as unsigned fixed-15, in contrast with COLOR.OFFSET,
                ' which mixes signed values.
                dvals(i) = MathFunctions.fixed15ToSng(vals(i))
            Next i
            aGainXY = dvals
            Return True
        End If
ErrorHandler:
    End Function
    Public Overrides Function SetColorTarget(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
        On Error GoTo ErrorHandler
        If aGainXY IsNot Nothing Then
            If aGainXY.Length >= 3 Then
                Dim dvals(aGainXY.GetUpperBound(0)) As UInt16
                For i As Integer = 0 To aGainXY.GetUpperBound(0)
                    dvals(i) = MathFunctions.sngToFixed15(aGainXY(i))
                Next i
                Dim ssResponse As String = ListSetWORD("COLOR.TARGET", dvals, ColorTarget2String(whichColor))
                ' Success means a non-empty reply that is neither "NAK" nor "ERR".
                If ssResponse IsNot Nothing AndAlso ssResponse.Length > 0 AndAlso Not ssResponse = "NAK" And Not ssResponse = "ERR" Then
                    Return True
                End If
            End If
        End If
ErrorHandler:
    End Function

    Public Overrides Function GetColorOffset(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
        On Error GoTo ErrorHandler
        Dim vals() As Short = ListGetInt16("COLOR.OFFSET", ColorTarget2String(whichColor))
        If vals IsNot Nothing AndAlso vals.Length >= 3 Then
            Dim dvals(vals.GetUpperBound(0)) As Single
            For i As Integer = 0 To vals.GetUpperBound(0)
                ' Indices 0, 3, 6 and so on are decoded unsigned; the other positions are decoded
                ' signed. SetColorOffset must keep the same layout.
                If i Mod 3 = 0 Then
                    dvals(i) = MathFunctions.fixed15ToSng(vals(i))  ' gain is always positive
                Else
                    dvals(i) = MathFunctions.fixed15signedToSng(vals(i))  ' offset can be negative 
                End If
            Next i
            aGainXY = dvals
            Return True
        End If
        Exit Function
ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "GetColorOffset", Err.Description)
    End Function
    Public Overrides Function SetColorOffset(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
        On Error GoTo ErrorHandler
        If aGainXY IsNot Nothing Then
            If aGainXY.Length >= 3 Then
                Dim vals(aGainXY.GetUpperBound(0)) As Short
                For i As Integer = 0 To aGainXY.GetUpperBound(0)
                    ' Uses the same every-third-element layout as GetColorOffset, so values read
                    ' there can be written back unchanged.
                    If i Mod 3 = 0 Then
                        vals(i) = MathFunctions.sngToFixed15gain(aGainXY(i))  ' gain is always positive
                    Else
                        vals(i) = MathFunctions.sngToFixed15signed(aGainXY(i))  ' offset can be negative
                    End If
                Next i
                Dim ssResponse As String = ListSetInt16("COLOR.OFFSET", vals, ColorTarget2String(whichColor))
                If ssResponse IsNot Nothing AndAlso ssResponse.Length > 0 AndAlso Not ssResponse = "NAK" And Not ssResponse = "ERR" Then
                    Return True
                End If
            End If
        End If
        Return False
ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "SetColorOffset", Err.Description)
    End Function

    Public Overrides Function QueryAndSetCalibrationType() As CalibrationType
        Dim CalMatrices As New CalMatrixSet
        ' A CalMatrixSet is built only to let GetCalData classify the display; the matrices
        ' themselves are discarded.
        Dim calType As CalibrationType = GetCalData(CalMatrices)
        s_CalibrationType = calType
        Return calType
    End Function

    Public Overrides Function GetCalData(ByRef CalMatrices As CalMatrixSet) As CalibrationType
        On Error GoTo ErrorHandler
        Dim ThisCalType As CalibrationType = CalibrationType.Unknown
        Dim S As String = ""
        Dim i As Integer
        Dim sRGBmatrix(8) As Single
        Dim sCGYmatrix(8) As Single
        ' The matrices are cleared first, so a failed or unrecognised reply leaves zeros instead
        ' of earlier data.
        CalMatrices.SetToZero()    ' to zero out any errors

        S = s_Clarity.LI_Get("csb.calibration", "")
        If S.StartsWith("{") Then
            Dim vals() As Integer = ClarityList.Parse(S)
            ' Only an exact upper bound of 17 (18 values) or 9 (10 values) is recognised. Other
            ' lengths leave the type Unknown.
            If vals.GetUpperBound(0) > 7 Then
                Dim sList(0) As Single
                If vals.GetUpperBound(0) = 17 Then
                    sList = Cast.ToSingle(vals, 18)
                    ThisCalType = CalibrationType.Margay2
                ElseIf vals.GetUpperBound(0) = 9 Then
                    sList = Cast.ToSingle(vals, 9)
                    ThisCalType = CalibrationType.Rainier
                End If
                If ThisCalType <> CalibrationType.Unknown Then
                    For i = 0 To 8
                        sRGBmatrix(i) = sList(i)
                        ' Margay2 holds an RGB matrix in values 0 to 8 and a CGY matrix in 9 to
                        ' 17. Rainier uses values 0 to 8 for both, so AVG equals RGB.
                        If ThisCalType = CalibrationType.Margay2 Then
                            sCGYmatrix(i) = sList(i + 9)
                        Else
                            sCGYmatrix(i) = sList(i)
                        End If
                    Next
                    With CalMatrices
                        .MatrixRGB.Copy1D(sRGBmatrix)
                        .MatrixCGY.Copy1D(sCGYmatrix)
                        .MatrixAVG.Average(.MatrixRGB, .MatrixCGY)
                        .Type = ThisCalType '  calibration type never changes for a given display instance.
                    End With
                End If
            End If
        End If
        s_CalibrationType = ThisCalType
        Return ThisCalType
ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "ClarityDisplay.GetCalData", Err.Description)
        Return Nothing
    End Function

    Public Overrides Function SaveCalData(ByVal CalMatrices As CalMatrixSet) As Boolean
        On Error GoTo ErrorHandler
        ' Any Exit Function below therefore returns False.
        SaveCalData = False
        If s_Clarity.IsOpen Then
            Dim i As Integer
            Dim savedSNG(0) As Single
            ' Nothing is sent when the matrices cannot be flattened into a vector.
            If CalMatrices.GetAsVector(savedSNG) Then
                Dim nCalInts() As Integer
                nCalInts = Cast.ToInt(savedSNG, savedSNG.Length)
                ' The integers are sent as a hex list, using the 8 passed to FormatHex.
                Dim sCalInts As String = ClarityList.FormatHex(nCalInts, 8)
                s_Clarity.LI_Send("csb.calibration", "", sCalInts)

                ' Wait for Clarity to process command
                Thread.Sleep(1000)

                Dim rVals() As Integer = Nothing
                Dim S As String = ""
                ' The values are read back after the pause and compared element by element.
                ' Success requires the same count and every value equal.
                S = s_Clarity.LI_Get("csb.calibration", "")
                If S.StartsWith("{") Then
                    rVals = ClarityList.Parse(S)
                    If rVals IsNot Nothing AndAlso rVals.Length = nCalInts.Length Then
                        For i = 0 To nCalInts.GetUpperBound(0)
                            ' A single mismatch returns False. The display may still hold the new
                            ' values.
                            If CInt(rVals(i)) <> nCalInts(i) Then Exit Function  ' return FALSE
                        Next i
                        Return True   ' return TRUE if we got here
                    End If
                End If
            End If
        End If
        Exit Function
ErrorHandler:
        ErrorReport.ReportErr(Err.Number, "ClarityDisplay.SaveCalData", Err.Description)
    End Function


    ' Clarity 2 Media server specific functions
    Public Overrides Function CSBMirrorActuate(ByVal actuate As Boolean) As Boolean

        If actuate Then
            ' The returned flag reflects only the command sent; the motor position is not read
            ' back.
            s_Clarity.OP_Send("CSB.Motor.position(1) = 1", "", "")
            bCSBMirrorActuated = True
        Else
            s_Clarity.OP_Send("CSB.Motor.position(1) = 0", "", "")
            bCSBMirrorActuated = False
        End If
        Return bCSBMirrorActuated
    End Function


    Public Overrides Function CSBMeasureBegin(Optional ByVal colorBits As Integer = 1, Optional ByVal bDontActuate As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        CSBMeasureBegin = False
        If s_Clarity.IsOpen Then
            Send("CSB.MEASURE.COLORS = " & colorBits)
            ' The "(1)" suffix is appended only when bDontActuate is set.
            Send("CSB.MEASURE.BEGIN" & IIf(bDontActuate, "(1)", ""))
            Return True
        End If
ErrorHandler:
    End Function
    Public Overrides Function CSBMeasureCancel() As Boolean
        On Error GoTo ErrorHandler
        CSBMeasureCancel = False
        If s_Clarity.IsOpen Then
            Send("CSB.MEASURE.CANCEL")
            Return True
        End If
ErrorHandler:
    End Function

    Public Overrides Function CSBMeasureGetResultFreqArray(ByRef FreqCounts() As Integer, Optional ByVal colorBits As Integer = 0) As Boolean
        On Error GoTo ErrorHandler
        CSBMeasureGetResultFreqArray = False
        If s_Clarity.IsOpen Then
            Dim sR As String
            Dim iLoop As Integer = 0
            Dim sArgs As String = ""
            If colorBits > 0 Then sArgs = colorBits.ToString()
            ' Makes up to 41 queries with 40 pauses of 200 ms, roughly 8 s in all. The first retry
            ' happens with no pause.
            Do  ' wait up to 8 seconds for timeout (sensor calibration during a noisy build-up after image updates)
                sR = s_Clarity.LI_Get("CSB.MEASURE.RESULT", sArgs)
                If iLoop > 0 Then Thread.Sleep(200)
                iLoop += 1
            Loop Until sR.StartsWith("{") Or iLoop > 40

            If sR.StartsWith("{") Then
                FreqCounts = ClarityList.Parse(sR)
                Return True
            End If
            Exit Function
        End If
ErrorHandler:
    End Function


    Public Overrides Function CSBMeasureGetOneResultFreq(ByRef Freqs As ColorSpace.TypeFrequency) As Boolean
        On Error GoTo ErrorHandler
        Dim freqCounts() As Integer = Nothing
        ' Exactly four counts are required (upper bound 3). colorBits 0 sends no argument with the
        ' result query.
        If CSBMeasureGetResultFreqArray(freqCounts, 0) AndAlso freqCounts.GetUpperBound(0) = 3 Then
            Freqs.Fx1 = freqCounts(0)
            Freqs.Fx2 = freqCounts(1)
            Freqs.Fy = freqCounts(2)
            Freqs.Fz = freqCounts(3)
            Return True
        End If
        Exit Function
ErrorHandler:
    End Function

    Public Overrides Function CSBMeasureFreq(ByRef Freqs As ColorSpace.TypeFrequency, Optional ByVal bDontActuate As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        CSBMeasureFreq = False
        If CSBMeasureBegin(1, bDontActuate) Then
            ' There is a fixed 4 s wait before polling, and polling can add up to about 8 s more,
            ' so one measurement may take around 12 s.
            Thread.Sleep(4000)
            CSBMeasureFreq = CSBMeasureGetOneResultFreq(Freqs)
        End If
ErrorHandler:
    End Function

    Public Overrides Function MeasureCSBColors(ByVal IsRefColorMeas As Boolean, ByVal Colorlist() As ePatterns, ByVal WhichColorIndices() As Integer) As ColorSpace.FullYxySet
        Return MeasureCSBColorSet(Colorlist, WhichColorIndices)
    End Function
    Public Overrides Function GetCSBFirmwareRevision() As Integer
        On Error GoTo ErrorHandler
        Dim iRev As Integer = -1
        ' Returns -1 when the field cannot be read or parsed.
        iRev = GetFieldAsInteger("1336", -1)
ErrorHandler:
        Return iRev
    End Function

#End Region

#Region "COMMONLY USED LOWER LEVEL FUNCTIONS"
    ' Low level methods implemented by derived classes to interface with actual hardware
    ' In most cases, you should not need to call these directly

    Public Overrides Property IODelayMs() As Integer
        Get
            Return s_Clarity.DelayMs
        End Get
        Set(ByVal Value As Integer)
            s_Clarity.DelayMs = Value
        End Set
    End Property

    Public Overrides Sub WriteLine(ByVal sLine As String)
        s_Clarity.WriteLine(sLine)
    End Sub

    Public Overrides Function ReadLine() As String
        Return s_Clarity.ReadLine()
    End Function

    Public Overrides Function ReadReply() As String
        Return s_Clarity.ReadReply(0)
    End Function

    Public Overrides Function GetPropertyString(ByVal sProperty As String) As String
        Return s_Clarity.ST_Get(sProperty)
    End Function
    Public Overrides Function SetPropertyString(ByVal sProperty As String, ByVal sValue As String) As String
        Return s_Clarity.ST_Set(sProperty, sValue)
    End Function

    ''' <summary>
    ''' Queries value of a particular Multi-Cube Portal field. 
    ''' </summary>
    ''' <param name="sFieldName"></param>
    ''' <returns>Response to OP query. "NAK" or "ERR" if field wasn't queryable or displayed error.</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetField(ByVal sFieldName As String) As String
        Return s_Clarity.OP_Get(sFieldName, "")
    End Function

    ''' <summary>
    '''  Sets value of a particular Multi-Cube Portal field. 
    ''' </summary>
    ''' <param name="sFieldName"></param>
    ''' <param name="sFieldValue"></param>
    ''' <returns>Response to OP command. "NAK" or "ERR" if field wasn't queryable or displayed error.</returns>
    ''' <remarks></remarks>
    Public Overrides Function SetField(ByVal sFieldName As String, ByVal sFieldValue As String) As String
        Return s_Clarity.OP_Send(sFieldName, "", sFieldValue)
    End Function
    Public Overrides Function IsValidFieldValue(ByVal sFieldValue As String) As Boolean
        On Error GoTo ErrorHandler
        ' Nothing, "", "NAK" and "ERR" are all treated as invalid.
        If sFieldValue IsNot Nothing AndAlso Not sFieldValue = "NAK" And Not sFieldValue = "ERR" Then
            Return sFieldValue.Length > 0
        End If
ErrorHandler:
    End Function

    Public Overrides Function ListGet(ByVal sList As String, Optional ByVal sTarget As String = "") As String
        Return s_Clarity.LI_Get(sList, sTarget)
    End Function

    Public Overrides Function ListSet(ByVal sList As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
        Return s_Clarity.LI_Send(sList, sTarget, sValue)
    End Function

    Public Overrides Function Send(ByVal sCmd As String) As String
        ' This is a way to send undefined commands and properties to LED
        Return s_Clarity.OP_Send(sCmd, "", "")
    End Function

    Public Overrides Function RemoteKEYsend(ByVal KEY As String) As String
        ' This is a way to send the KY fields to LED
        Return s_Clarity.KY_Send(KEY)
    End Function


    ''' <summary>
    ''' An efficient way to get several values from the display's BulkOP list in a single command.
    ''' </summary>
    ''' <param name="fields">Array of requested fields. Each field is specified by a pair of values: 
    ''' the name of the field, and the name of the field's target, or "" if the field has no target.
    ''' <example>For example, a call to BulkGet(ecw, "", gainR, "PATTERN(WHITE)", gainG, "PATTERN(WHITE)", gainB, "PATTERN(WHITE)") would 
    ''' write the commands "op ecw pattern(white).gain(red)?" etc. via the serial connection and return an
    ''' array of the responses.</example></param>
    ''' <returns>An array of strings. There is one entry for each of the requested LED field/target pairs.
    ''' The entry will be the requested field value, "NAK" or "ERR", if the field is not recognized, or "" if
    ''' there was no response (NOTE: one of these codes will be returned if a valid BulkOP list is received
    ''' from the display but one of the fields in the list is invalid: This also means that there is probably
    ''' a programming error in this routine).</returns>
    Public Overrides Function BulkGet(ByVal ParamArray fields() As String) As String()
        On Error GoTo ErrorHandler
        If s_Clarity.IsOpen Then
            ' An empty or odd-length list throws, but On Error catches it, so the caller receives
            ' Nothing rather than an exception.
            If fields.Length <= 0 Or fields.Length Mod 2 <> 0 Then
                Throw New ArgumentException("BulkGet fields list must include a target for each field.")
            End If
            Dim list(fields.Length \ 2 - 1) As String
            Dim i As Integer
            Dim j As Integer = 0
            For i = 0 To fields.Length - 2 Step 2
                ' Each field/target pair is queried with its own OP_Get, so the reply count always
                ' equals the pair count.
                list(j) = s_Clarity.OP_Get(fields(i), fields(i + 1))
                j += 1
            Next
            Return list
        End If
ErrorHandler:
    End Function

    ''' <summary>
    ''' An efficient way to set several values in the display's BulkOP list with a single command.
    ''' </summary>
    ''' <returns>True if the command was successfully transmitted, false otherwise. This is all that can be
    ''' stated with certainty because no responses to sent commands are examined.</returns>
    Public Overrides Function BulkSet(ByVal ParamArray fieldsAndValues() As String) As Boolean
        Dim sResponse As String
        On Error GoTo ErrorHandler
        If s_Clarity.IsOpen Then
            ' Needs complete field/target/value triplets. As in BulkGet, the thrown exception is
            ' caught, and the result is False.
            If fieldsAndValues.Length <= 0 Or fieldsAndValues.Length Mod 3 <> 0 Then
                Throw New ArgumentException("BulkSet fields list must include a target and value for each field.")
            End If
            ' the list of field/target/value sets is concatenated into a single string.
            Dim list As String = "{"
            ' All items are joined into one list, so ("WP", "", "0") becomes "{WP,,0}". An empty
            ' target still takes its slot.
            For i As Integer = 0 To fieldsAndValues.Length - 1
                If i > 0 Then
                    list &= "," & fieldsAndValues(i)
                Else
                    list &= fieldsAndValues(i)
                End If
            Next i
            list &= "}"
            sResponse = ListSet("BULK.OP.SET", "", list)
            Return (sResponse <> "NAK" And sResponse <> "ERR")
        End If
ErrorHandler:
    End Function

    ''' <summary>
    ''' An efficient way to confirm that several values in the display's BulkOP list match specified values.
    ''' </summary>
    ''' <param name="fieldsAndValues">Array of fields and values to be confirmed. For each field-value set in the
    ''' array, the first two elements are the field and its target, the third and final element is a value
    ''' against which the target valued is compared for confirmation.
    ''' <example>E.g. a call to BulkConfirm(ecw, "", "WP", "0", "PATTERN(WHITE)", "GAIN(RED)", gainR, 
    ''' "PATTERN(WHITE)", "GAIN(GREEN)", gainG, "PATTERN(WHITE)", "GAIN(BLUE)", gainB) would try to confirm that the ECW
    ''' display's white peaking level (WP), WHITE pattern gain(red), gain(green), and gain(blue) values are set
    ''' to "0", the global variable gainR, gainG, and gainB values, respectively.</example></param>
    ''' <returns>True if the field/value pairs were confirmed, false otherwise</returns>
    Public Overrides Function BulkConfirm(ByVal ParamArray fieldsAndValues() As String) As Boolean
        On Error GoTo ErrorHandler
        If s_Clarity.IsOpen Then
            ' With Address "**", confirmation is not attempted and False is returned.
            If Address = "**" Then
                BulkConfirm = False
                Exit Function
            End If

            Dim nBulkValues = fieldsAndValues.Length \ 3
            Dim sFieldsToGet(nBulkValues * 2 - 1) As String
            Dim i As Integer
            Dim j As Integer

            j = 0
            ' A trailing incomplete triplet is skipped, and nBulkValues rounds down in the same
            ' way.
            For i = 0 To fieldsAndValues.Length - 3 Step 3 ' the -3 is to prevent processing of the last field if incomplete.
                sFieldsToGet(j) = fieldsAndValues(i)
                sFieldsToGet(j + 1) = fieldsAndValues(i + 1)
                j += 2
            Next i

            ' query the values of the specified fields/targets
            Dim sCurValues() As String = BulkGet(sFieldsToGet)

            ' only send the set values for 
            Dim nConfirmErrs As Integer
            nConfirmErrs = 0

            ' The value of triplet i sits at index 3i+2, so triplet 1 reads index 5.
            j = 2   ' value index: will be 2 and incremented by 3 for each pass through the following loop.
            For i = 0 To nBulkValues - 1
                If sCurValues(i) <> fieldsAndValues(j) Then
                    ' Field and target are joined as "FIELD(TARGET)", or the plain field name when
                    ' the target is empty. Only mismatched values are re-sent.
                    Dim sField As String = sFieldsToGet(i * 2) & IIf(sFieldsToGet(i * 2 + 1) = "", "", "(" & sFieldsToGet(i * 2 + 1) & ")")
                    Dim sValue As String = fieldsAndValues(j)
                    ' send the field/value and confirm it was set correctly.
                    If Not ConfirmField(sField, sValue, 3) Then nConfirmErrs += 1
                End If
                j += 3
            Next i
            ' Fields that already matched count as confirmed without being written.
            Return (nConfirmErrs = 0)
        End If
ErrorHandler:
    End Function

    Public Overrides Function i2cRead(ByVal wDevID As UInt16, ByVal nBytes As Integer) As Byte()
        On Error GoTo ErrorHandler
        If nBytes > 0 Then
            ' The read request is "{1,0xHI,0xLO,0xN}". For wDevID &H1234 and 16 bytes this gives
            ' "{1,0x12,0x34,0x10}".
            Dim sList As String = "{1"
            Dim hi As Byte = wDevID \ 256
            Dim lo As Byte = wDevID Mod 256
            sList = sList & ",0x" & hi.ToString("X")
            sList = sList & ",0x" & lo.ToString("X")
            sList = sList & ",0x" & nBytes.ToString("X")
            sList = sList & "}"

            Dim sResponse As String = ListSet("1", "", sList)

            ' response from Clarity2 should just be an echo
            If sResponse IsNot Nothing AndAlso sResponse <> "" AndAlso sResponse <> "NAK" And sResponse <> "ERR" Then
                Dim bytes As Byte() = ClarityList.ParseBytes(sResponse)
                If bytes IsNot Nothing AndAlso bytes.Length > 4 Then
                    ' The reply must echo the four request values before the data. A reply shorter
                    ' than 4 + nBytes makes Array.Copy throw, and Nothing is returned.
                    If bytes(0) = 1 And bytes(1) = hi And bytes(2) = lo And bytes(3) = nBytes Then
                        Dim bytesToReturn(nBytes - 1) As Byte
                        Array.Copy(bytes, 4, bytesToReturn, 0, nBytes)
                        Return bytesToReturn
                    End If
                End If
            End If

        End If
ErrorHandler:
    End Function

    Public Overrides Function i2cWrite(ByVal wDevID As UInt16, ByVal nBytes As Integer, ByVal abData() As Byte) As Boolean
        On Error GoTo ErrorHandler
        If nBytes > 0 Then
            ' The write request is "{0,0xHI,0xLO,data...}". abData must hold at least nBytes
            ' elements.
            Dim sList As String = "{0"
            Dim hi As Byte = wDevID \ 256
            Dim lo As Byte = wDevID Mod 256
            sList = sList & ",0x" & hi.ToString("X")
            sList = sList & ",0x" & lo.ToString("X")
            For i As Integer = 0 To nBytes - 1
                Dim xb As String = ",0x" & abData(i).ToString("X")
                sList = sList & xb
            Next i
            sList = sList & "}"

            Dim sResponse As String = ListSet("1", "", sList)

            ' response from Clarity2 should just be an echo
            If sResponse IsNot Nothing AndAlso sResponse <> "" AndAlso sResponse <> "NAK" And sResponse <> "ERR" Then
                Dim bytes As Byte() = ClarityList.ParseBytes(sResponse)
                ' Success requires a reply of exactly four bytes echoing 0, hi, lo and nBytes. No
                ' data comes back.
                If bytes IsNot Nothing AndAlso bytes.Length = 4 Then
                    If bytes(0) = 0 And bytes(1) = hi And bytes(2) = lo And bytes(3) = nBytes Then
                        Return True
                    End If
                End If
            End If

        End If
ErrorHandler:
    End Function

#End Region

#Region "SLOT COMMAND GROUP: "

    Public Function GetMaxSlotCount() As Integer
        On Error GoTo ErrorHandler
        ' A value of zero or less, or a failed query, falls through to the default below.
        Dim nSlotCount As Integer = GetFieldAsInteger("SLOT.COUNT", -1)
        If nSlotCount > 0 Then
            Return nSlotCount
        End If
ErrorHandler:
        ' early clarity devices don't support SLOT.COUNT field. 40 is a defensive default value.
        Return 40
    End Function

    Public Function GetSlotField(ByVal iSlot As Integer, ByVal sField As String) As String
        On Error GoTo ErrorHandler
        Return s_Clarity.SL_Get(sField, iSlot, 0, Nothing)
ErrorHandler:
        Return ""
    End Function
    Public Function SendSlotCmd(ByVal iSlot As Integer, ByVal sCmd As String) As String
        On Error GoTo ErrorHandler
        Return s_Clarity.SL_Send(sCmd, iSlot)
ErrorHandler:
        Return ""
    End Function
    Public Function DeleteSlot(ByVal iSlot As Integer) As String
        On Error GoTo ErrorHandler
        Return s_Clarity.OP_Send("SLOT.DELETE", iSlot.ToString(), "")
ErrorHandler:
        Return ""
    End Function

    Public Function GetSlotItemCount() As Integer
        On Error GoTo ErrorHandler
        ' Queried with slot 0 and item 0. A non-numeric reply throws and yields 0.
        Return Convert.ToInt32(s_Clarity.SL_Get("ITEM.COUNT", 0, 0, Nothing))
ErrorHandler:
        Return 0
    End Function

    Public Function GetSlotItem(ByVal iSlot As Integer, ByVal iItem As Integer, ByRef symbol As String, ByRef value As String) As Boolean
        On Error GoTo ErrorHandler
        value = s_Clarity.SL_Get("ITEM", iSlot, iItem, symbol)
        ' Both the value and the symbol must be non-empty to count as a valid item.
        Return (value <> "" And symbol <> "")
ErrorHandler:
    End Function
    Public Function SetSlotItem(ByVal sSlotAndItem As String, ByVal sValue As String) As String
        On Error GoTo ErrorHandler
        ' sSlotAndItem is passed through unchanged as the SL target.
        Return s_Clarity.XX_Send("SL", sSlotAndItem, "", sValue)
ErrorHandler:
        Return ""
    End Function

#End Region

#Region "Clarity2 Display Profile"

    Public Overrides Function GetDisplayProfile(ByRef sValue As String) As eDISPLAYPROFILE
        On Error GoTo ErrorHandler
        sValue = GetField("DISPLAY.PROFILE")
        If IsValidFieldValue(sValue) Then
            ' The caller's string is upper-cased in place before matching, so it sees the
            ' upper-cased reply.
            sValue = sValue.ToUpper
            Select Case sValue
                Case "SIMULATION"
                    Return eDISPLAYPROFILE.dpSIMULATION
                Case "CONTROL.ROOM"
                    Return eDISPLAYPROFILE.dpCONTROL_ROOM
                Case "LOW.AMBIENT"
                    Return eDISPLAYPROFILE.dpLOW_AMBIENT
                Case "ON.CAMERA"
                    Return eDISPLAYPROFILE.dpON_CAMERA
                Case "SECURITY"
                    Return eDISPLAYPROFILE.dpSECURITY
                Case "STUDIO.MONITOR"
                    Return eDISPLAYPROFILE.dpSTUDIO_MONITOR
                Case "ECO"
                    Return eDISPLAYPROFILE.dpECO
                Case Else
                    ' indicate the display-specific case is not handled by this library version.
                    ' The software likely needs to be updated for the newest display hardware.
                    Return CType(sValue, eDISPLAYPROFILE)
            End Select

        End If
' An invalid field value ("NAK", "ERR" or empty) also ends here.
ErrorHandler:
        ' if any error analyzing the raw value returned by the display
        Return eDISPLAYPROFILE.INVALID_PROFILE
    End Function

    Public Overrides Function SetDisplayProfile(ByVal profile As eDISPLAYPROFILE) As Boolean
        On Error GoTo ErrorHandler
        ' The profile is sent as its numeric enum code, not as the name read back by
        ' GetDisplayProfile.
        Dim sResponse As String = SetField("DISPLAY.PROFILE", CInt(profile).ToString())
        Return IsValidFieldValue(sResponse)
ErrorHandler:
    End Function

    Public Overrides Function DisplayProfileAction(ByVal action As eDISPLAYPROFILEACTION) As Boolean
        On Error GoTo ErrorHandler
        ' The action is sent as its numeric enum code. Success means only that the reply was not
        ' empty, "NAK" or "ERR".
        Dim sResponse As String = SetField("DISPLAY.PROFILE.ACTION", CInt(action).ToString())
        Return IsValidFieldValue(sResponse)
ErrorHandler:
    End Function
#End Region

End Class
