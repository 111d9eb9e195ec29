Imports System.Drawing

''' <summary>
''' Abstract base for one display. Subclasses supply the connection (serial, TCP and optionally
''' UDP), field and list access, and the CSB sensor calls. The shared helpers here map between
''' patterns, colours and names.
''' </summary>
Public MustInherit Class Display

    ''' <summary>
    ''' Values are explicit. Pattern2Color and Color2Pattern round-trip only the solid colours,
    ''' black, gray and patNone; every other member maps to patUnknown.
    ''' </summary>
    Public Enum ePatterns
        patUnknown = 0
        patNone = 1         ' Disabled pattern; primary/pass-through source is shown.  Provided for compatibility.
        patWhite = 2
        patBlack = 3
        patGray = 4
        patRed = 5
        patGreen = 6
        patBlue = 7
        patCyan = 8
        patYellow = 9
        patMagenta = 10
        patGrid = 11
        patFocus = 12
        patUniformity = 13
        patRedscale = 14
        patGrayscale = 15
        patCyan2 = 16
        patYellow2 = 17
        patColorBars = 18
    End Enum


    ''' <summary>
    ''' Returns Nothing for any value not listed, so callers must handle Nothing before using the
    ''' text.
    ''' </summary>
    Public Shared Function ColorTarget2String(ByVal ct As eCOLORTARGET) As String
        Select Case ct
            Case eCOLORTARGET.ctRED
                Return "RED"
            Case eCOLORTARGET.ctGREEN
                Return "GREEN"
            Case eCOLORTARGET.ctBLUE
                Return "BLUE"
            Case eCOLORTARGET.ctYELLOW
                Return "YELLOW"
            Case eCOLORTARGET.ctCYAN
                Return "CYAN"
            Case eCOLORTARGET.ctMAGENTA
                Return "MAGENTA"
            Case eCOLORTARGET.ctWHITE
                Return "WHITE"
            Case eCOLORTARGET.ctALL
                Return "ALL"
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Grid, focus, uniformity, the ramps, colour bars and patUnknown all return "UNKNOWN". The
    ''' name alone cannot tell them apart.
    ''' </summary>
    Public Shared Function Pattern2Name(ByVal nPattern As ePatterns) As String
        Select Case nPattern
            Case ePatterns.patRed
                Return "RED"
            Case ePatterns.patGreen
                Return "GREEN"
            Case ePatterns.patBlue
                Return "BLUE"
            Case ePatterns.patCyan
                Return "CYAN"
            Case ePatterns.patMagenta
                Return "MAGENTA"
            Case ePatterns.patYellow
                Return "YELLOW"
            Case ePatterns.patCyan2
                Return "CYAN2"
            Case ePatterns.patYellow2
                Return "YELLOW2"
            Case ePatterns.patWhite
                Return "WHITE"
            Case ePatterns.patBlack
                Return "BLACK"
            Case ePatterns.patGray
                Return "GRAY"
            Case ePatterns.patNone
                Return "NONE"
            Case Else
                Return "UNKNOWN"
        End Select
    End Function


    ''' <summary>
    ''' Alpha 1 keeps this distinct from Color.Transparent (alpha 0) and Color.Black (alpha 255), so
    ''' it maps back to patUnknown instead of patNone or patBlack.
    ''' </summary>
    Private Shared s_UnknownPatternAsColor As Color = Color.FromArgb(1, 0, 0, 0)

    ''' <summary>
    ''' Green uses Lime, the full-intensity 0,255,0, because Color.Green is only half intensity.
    ''' Magenta uses Fuchsia, 255,0,255. Color2Pattern must use the same colours so the round trip
    ''' holds.
    ''' </summary>
    Public Shared Function Pattern2Color(ByVal nPattern As ePatterns) As Color
        Select Case nPattern
            Case ePatterns.patRed
                Return Color.Red

            Case ePatterns.patGreen
                Return Color.Lime

            Case ePatterns.patBlue
                Return Color.Blue

            Case ePatterns.patCyan
                Return Color.Cyan

            Case ePatterns.patMagenta
                Return Color.Fuchsia

            Case ePatterns.patYellow
                Return Color.Yellow

            Case ePatterns.patCyan2
                Return Color.DarkTurquoise

            Case ePatterns.patYellow2
                Return Color.Gold

            Case ePatterns.patWhite
                Return Color.White

            Case ePatterns.patBlack
                Return Color.Black

            Case ePatterns.patGray
                Return Color.Gray

            Case ePatterns.patNone
                Return Color.Transparent

            Case Else
                Return s_UnknownPatternAsColor

        End Select
    End Function

    ''' <summary>
    ''' Color equality also compares known-colour identity, not just ARGB. A colour built with
    ''' Color.FromArgb(255, 255, 0, 0) does not match Color.Red and returns patUnknown.
    ''' </summary>
    Public Shared Function Color2Pattern(ByVal color As Color) As ePatterns
        Select Case color

            Case Color.Red
                Return ePatterns.patRed

            Case Color.Lime
                Return ePatterns.patGreen

            Case Color.Blue
                Return ePatterns.patBlue

            Case Color.Cyan
                Return ePatterns.patCyan

            Case Color.Fuchsia
                Return ePatterns.patMagenta

            Case Color.Yellow
                Return ePatterns.patYellow

            Case Color.DarkTurquoise
                Return ePatterns.patCyan2

            Case Color.Gold
                Return ePatterns.patYellow2

            Case Color.White
                Return ePatterns.patWhite

            Case Color.Black
                Return ePatterns.patBlack

            Case Color.Gray
                Return ePatterns.patGray

            Case Color.Transparent
                Return ePatterns.patNone

            Case Else
                Return ePatterns.patUnknown

        End Select
    End Function

    ''' <summary>
    ''' Profile indices 0 through 6 inclusive are valid.
    ''' </summary>
    Public Shared Function IsValidProfile(ByVal ProfileIndex As Integer) As Boolean
        Return ProfileIndex >= 0 And ProfileIndex <= 6
    End Function

    Public MustOverride Property Address() As String
    Public MustOverride ReadOnly Property DefaultAddress() As String

    Public MustOverride ReadOnly Property ConnectionIsOpen() As Boolean

    ''' <summary>
    ''' Reports False unless a subclass adds UDP support.
    ''' </summary>
    Public Overridable ReadOnly Property ConnectionIsOpenViaUDP() As Boolean
        Get
            Return False
        End Get
    End Property

    Public MustOverride ReadOnly Property ConnectionIsOpenViaTCP() As Boolean

    Public MustOverride Sub ConnectionClose()

    Public MustOverride Property IODelayMs() As Integer

    Public MustOverride Property Log() As IOLog

    Public MustOverride Sub Reset()
    Public MustOverride Function OnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
    Public MustOverride Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
    Public MustOverride Function OpenTCP(ByVal sIP As String, ByVal iPort As Integer) As Boolean

    ''' <summary>
    ''' Reports False unless a subclass adds UDP support.
    ''' </summary>
    Public Overridable Function OpenUDP(ByVal sIP As String, ByVal iPort As Integer) As Boolean
        Return False
    End Function

    Public MustOverride Function Ping() As Boolean

    ''' <summary>
    ''' Shows the current pattern on the display.
    ''' </summary>
    ''' <param name="pattern">Specifies the pattern to show.</param>
    Public MustOverride Sub Pattern(ByVal pattern As ePatterns)

    ''' <summary>
    ''' Shows a field-sequential RGB pattern.  This allows each of the three colors to be turned 
    ''' On or Off in one pattern.
    ''' Any source can be used when this pattern is displayed.
    ''' </summary>
    ''' <param name="iRed">RED color component: 0=OFF, nonzero values are treated as ON.</param>
    ''' <param name="iGreen">GREEN color component: 0=OFF, nonzero values are treated as ON.</param>
    ''' <param name="iBlue">BLUE color component: 0=OFF, nonzero values are treated as ON.</param>
    Public MustOverride Sub RGBPattern(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer)

    ''' <summary>
    ''' Measures the current screen colour with the CSB sensor, converts the frequencies to XYZ with
    ''' the calibration matrices, then converts to Yxy. Returns False if the measurement fails or
    ''' any step raises an error. In that case Yxy is left unchanged, while freqs may already hold
    ''' counts.
    ''' </summary>
    Public Function CSBMeasure( _
        ByRef Yxy As ColorSpace.TypeYxy, _
        ByRef freqs As ColorSpace.TypeFrequency, _
        Optional ByVal currPattern As ePatterns = Display.ePatterns.patUnknown, _
        Optional ByVal overrideMatrices As CalMatrixSet = Nothing, _
        Optional ByVal bDontActuate As Boolean = False) As Boolean

        On Error GoTo L0

        Dim cms As New CalMatrixSet

        'set calibration Matrices
        If overrideMatrices Is Nothing Then
            GetCalData(cms)                 ' No override; query display for cal file matrices.
        Else
            ' The calibration type is still read from the projector even when the matrices are
            ' overridden. FreqToXYZ uses Me.CalibrationType, so skipping this call would pair the
            ' override with a stale type.
            QueryAndSetCalibrationType()    ' Get type of calfile already installed on projector.
            cms = overrideMatrices          ' Use caller-provided set instead.
        End If


        If CSBMeasureFreq(freqs, bDontActuate) Then

            Dim dblFreq(2) As Single
            Dim sngXYZ() As Single

            ' The X channel combines two counts. For example, Fx1 = 1000 and Fx2 = 300 give 1000 +
            ' 1.666 × 300 = 1499.8.
            dblFreq(0) = freqs.Fx1 + 1.666 * freqs.Fx2
            dblFreq(1) = freqs.Fy
            dblFreq(2) = freqs.Fz

            'convert frequencies to XYZ
            sngXYZ = cms.FreqToXYZ(dblFreq, Me.CalibrationType, currPattern)

            'convert XYZ to Yxy
            Yxy = ColorSpace.XYZtoYxy(sngXYZ)

            Return True
        End If

' Reached both when the frequency measurement fails and on any runtime error.
L0:
        Return False
    End Function

    ''' <summary>
    ''' For the entries of Colorlist that WhichColorIndices names: shows the pattern, measures it
    ''' with CSBMeasure and keeps its Yxy in that colour's field. Failed measurements stay clear.
    ''' </summary>
    Protected Function MeasureCSBColorSet(ByVal Colorlist() As ePatterns, ByVal WhichColorIndices() As Integer) As ColorSpace.FullYxySet
        Dim result As New ColorSpace.FullYxySet
        Dim Yxy As ColorSpace.TypeYxy
        Dim freqs As ColorSpace.TypeFrequency
        For Each i As Integer In WhichColorIndices
            Pattern(Colorlist(i))
            If CSBMeasure(Yxy, freqs, Colorlist(i)) Then
                Select Case Colorlist(i)
                    Case ePatterns.patWhite : result.White = Yxy
                    Case ePatterns.patRed : result.Red = Yxy
                    Case ePatterns.patGreen : result.Green = Yxy
                    Case ePatterns.patBlue : result.Blue = Yxy
                    Case ePatterns.patCyan, ePatterns.patCyan2 : result.Cyan = Yxy
                    Case ePatterns.patYellow, ePatterns.patYellow2 : result.Yellow = Yxy
                    Case ePatterns.patMagenta : result.Magenta = Yxy
                    Case ePatterns.patGray : result.Gray = Yxy
                    Case ePatterns.patBlack : result.Black = Yxy
                End Select
            End If
        Next
        Return result
    End Function

    Public MustOverride Function GetDisplayProfile(ByRef sValue As String) As eDISPLAYPROFILE
    Public MustOverride Function SetDisplayProfile(ByVal profile As eDISPLAYPROFILE) As Boolean
    Public MustOverride Function DisplayProfileAction(ByVal action As eDISPLAYPROFILEACTION) As Boolean
    Public MustOverride Sub SetCCAEnable(ByVal bEnable As Boolean)
    Public MustOverride Function GetCCAEnabled() As Boolean
    Public MustOverride Sub SetCSCEnable(ByVal bEnable As Boolean)
    Public MustOverride Function GetCSCEnabled() As Boolean

    Public MustOverride Sub CCADownload(ByVal Data() As Integer)
    Public MustOverride Sub CCADownload3021(ByVal Data() As Integer)
    Public MustOverride Function GetCCA(ByRef CCA() As Single, Optional ByVal WhichCCA As Integer = 1) As Boolean
    Public MustOverride Sub IndexSet(ByVal iIdx As Integer)
    Public MustOverride Sub SecondaryColorBoost(ByVal bEnable As Boolean)
    Public MustOverride Sub SetWhitePeakingLevel(ByVal iWP As Integer)
    Public MustOverride Sub SetUniformityCorrectionEnable(ByVal bEnable As Boolean)
    Public MustOverride Function GetUniformityCorrectionEnabled() As Boolean
    Public MustOverride Sub SetWhiteBoostEnable(ByVal bEnable As Boolean)
    Public MustOverride Function GetWhiteBoostEnabled() As Boolean

    Public MustOverride Function GetColorTarget(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
    Public MustOverride Function SetColorTarget(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
    Public MustOverride Function GetColorOffset(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
    Public MustOverride Function SetColorOffset(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean

    Public MustOverride Function DisableCCAandCSC(ByVal myWall As Wall) As Boolean
    Public MustOverride Sub EnableCCAandCSC(ByVal myWall As Wall)
    Public MustOverride Function DisableCSC(ByVal myWall As Wall) As Boolean
    Public MustOverride Function EnableCSC(ByVal myWall As Wall) As Boolean
    Public MustOverride Function EnableCCA(ByVal myWall As Wall) As Boolean


    Public MustOverride Function QueryAndSetCalibrationType() As CalibrationType
    Public MustOverride Function GetCalData(ByRef CalMatrices As CalMatrixSet) As CalibrationType
    Public MustOverride Function SaveCalData(ByVal CalMatrices As CalMatrixSet) As Boolean

    Public MustOverride Property CalibrationType() As CalibrationType

    Public MustOverride Function CSBMirrorActuate(ByVal actuate As Boolean) As Boolean

    Public MustOverride Function CSBMeasureFreq(ByRef freqs As ColorSpace.TypeFrequency, Optional ByVal bDontActuate As Boolean = False) As Boolean
    Public MustOverride Function CSBMeasureBegin(Optional ByVal colorBits As Integer = 1, Optional ByVal bDontActuate As Boolean = False) As Boolean
    Public MustOverride Function CSBMeasureCancel() As Boolean
    Public MustOverride Function CSBMeasureGetResultFreqArray(ByRef FreqCounts() As Integer, Optional ByVal colorBits As Integer = 0) As Boolean
    Public MustOverride Function CSBMeasureGetOneResultFreq(ByRef Freqs As ColorSpace.TypeFrequency) As Boolean
    Public MustOverride Function MeasureCSBColors(ByVal IsRefColorMeas As Boolean, _
                                           ByVal Colorlist() As ePatterns, _
                                           ByVal WhichColorIndices() As Integer) As ColorSpace.FullYxySet

    Public MustOverride Function GetCSBFirmwareRevision() As Integer

    Public MustOverride Function ListGet(ByVal sListName As String, Optional ByVal sTarget As String = "") As String
    Public MustOverride Function ListSet(ByVal sListName As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String

    Public MustOverride Function Send(ByVal sCmd As String) As String
    Public MustOverride Function RemoteKEYsend(ByVal KEY As String) As String
    Public MustOverride Sub WriteLine(ByVal sLine As String)
    Public MustOverride Function ReadLine() As String
    Public MustOverride Function i2cRead(ByVal wDevID As UInt16, ByVal nBytes As Integer) As Byte()
    Public MustOverride Function i2cWrite(ByVal wDevID As UInt16, ByVal nBytes As Integer, ByVal abData() As Byte) As Boolean
    Public MustOverride Function ReadReply() As String

    Public MustOverride Function GetPropertyString(ByVal sProperty As String) As String
    Public MustOverride Function SetPropertyString(ByVal sProperty As String, ByVal sValue As String) As String


    Public MustOverride Function GetField(ByVal sFieldName As String) As String
    Public MustOverride Function SetField(ByVal sFieldName As String, ByVal sFieldValue As String) As String
    Public MustOverride Function IsValidFieldValue(ByVal sFieldValue As String) As Boolean

    ''' <summary>
    ''' Returns iDefaultValue when the field is Nothing or empty, or when CInt cannot convert it.
    ''' CInt accepts decimal text and rounds it, so "3.7" gives 4.
    ''' </summary>
    Public Overridable Function GetFieldAsInteger(ByVal sFieldName As String, Optional ByVal iDefaultValue As Integer = -1) As Integer
        On Error GoTo L0
        Dim sValue As String = GetField(sFieldName)
        If (Not sValue Is Nothing) AndAlso sValue.Length > 0 Then
            Return CInt(sValue)
        End If

L0:
        Return iDefaultValue
    End Function
    Public MustOverride ReadOnly Property IsTypeMosaic() As Boolean
    Public MustOverride ReadOnly Property IsTypeClarity() As Boolean
    Public MustOverride ReadOnly Property IsTypeZenrazo() As Boolean

    Public MustOverride ReadOnly Property LastID() As String
    Public MustOverride Function ValidDisplayID(ByRef sDisplayID As String) As Boolean

    Public MustOverride Function BulkGet(ByVal ParamArray fields As String()) As String()
    Public MustOverride Function BulkSet(ByVal ParamArray fieldsAndValues As String()) As Boolean

    ''' <summary>
    ''' Confirmation runs only after BulkSet succeeds. A failed set or any error returns False
    ''' without reading back.
    ''' </summary>
    Public Overridable Function BulkSetAndConfirm(ByVal ParamArray fieldsAndValues As String()) As Boolean
        On Error GoTo L0
        If BulkSet(fieldsAndValues) Then
            Return BulkConfirm(fieldsAndValues)
        End If

L0:
        Return False
    End Function
    Public MustOverride Function BulkConfirm(ByVal ParamArray fieldsAndValues As String()) As Boolean

    ''' <summary>
    ''' Reads the field and writes it again while the values differ. nRetries is capped at 10. The
    ''' read happens before the loop test, so nRetries = 3 allows up to 4 reads, and zero or a
    ''' negative value still reads once. Returns True only when a read matches.
    ''' </summary>
    Public Overridable Function ConfirmField(ByVal sFieldName As String, ByVal sFieldValue As String, Optional ByVal nRetries As Integer = 3) As Boolean
        On Error GoTo L0
        If nRetries > 10 Then nRetries = 10
        Do
            Dim readValue As String = GetField(sFieldName)
            If Not readValue = sFieldValue Then
                SetField(sFieldName, sFieldValue)
            Else
                Return True
            End If

            nRetries = nRetries - 1
        Loop While nRetries >= 0

L0:
        Return False
    End Function

    ''' <summary>
    ''' UNKNOWN when the connection is closed or the query raises an error. YES only for pdEVEREST.
    ''' </summary>
    Public ReadOnly Property IsLEDproduct() As Answer
        Get
            On Error GoTo L0
            If ConnectionIsOpen() Then
                Return IIf(GetProductType() = ePRODUCTTYPE.pdEVEREST, Answer.YES, Answer.NO)
            End If
L0:
            Return Answer.UNKNOWN
        End Get
    End Property
    ''' <summary>
    ''' A missing or non-numeric field gives -1, cast to ePRODUCTTYPE.
    ''' </summary>
    Public Function GetProductType() As ePRODUCTTYPE
        Return CType(GetFieldAsInteger("PRODUCT.TYPE"), ePRODUCTTYPE)
    End Function
    Public Function GetProductTypeString() As String
        Return GetPropertyString("PRODUCT")
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty string, when formatting or sending raises an error.
    ''' </summary>
    Public Overridable Function ListSetWORD(ByVal sListName As String, ByVal wData() As UInt16, Optional ByVal sTarget As String = "") As String
        'Do not parse-out leading zeros
        On Error GoTo L0
        Dim sValue As String = ClarityList.FormatHexWORD(wData, 4)
        Return ListSet(sListName, sTarget, sValue)

L0:
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when the read or the parse raises an error.
    ''' </summary>
    Public Overridable Function ListGetWORD(ByVal sListName As String, Optional ByVal sTarget As String = "") As UInt16()
        On Error GoTo L0
        Return ClarityList.ParseWORDs(ListGet(sListName, sTarget))

L0:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty string, when formatting or sending raises an error.
    ''' </summary>
    Public Overridable Function ListSetInt16(ByVal sListName As String, ByVal wData() As Int16, Optional ByVal sTarget As String = "") As String
        'Do not parse-out leading zeros
        On Error GoTo L0
        Dim sValue As String = ClarityList.FormatHexInt16(wData, 4)
        Return ListSet(sListName, sTarget, sValue)

L0:
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when the read or the parse raises an error.
    ''' </summary>
    Public Overridable Function ListGetInt16(ByVal sListName As String, Optional ByVal sTarget As String = "") As Int16()
        On Error GoTo L0
        Return ClarityList.ParseInt16s(ListGet(sListName, sTarget))

L0:
        Return Nothing
    End Function

End Class
