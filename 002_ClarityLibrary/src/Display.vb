Imports ClarityLibrary.ColorSpace
Imports System.Drawing
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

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

        On Error GoTo ErrorHandler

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
ErrorHandler:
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
        On Error GoTo ErrorHandler
        Dim sValue As String = GetField(sFieldName)
        If (Not sValue Is Nothing) AndAlso sValue.Length > 0 Then
            Return CInt(sValue)
        End If

ErrorHandler:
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
        On Error GoTo ErrorHandler
        If BulkSet(fieldsAndValues) Then
            Return BulkConfirm(fieldsAndValues)
        End If

ErrorHandler:
        Return False
    End Function
    Public MustOverride Function BulkConfirm(ByVal ParamArray fieldsAndValues As String()) As Boolean

    ''' <summary>
    ''' Reads the field and writes it again while the values differ. nRetries is capped at 10. The
    ''' read happens before the loop test, so nRetries = 3 allows up to 4 reads, and zero or a
    ''' negative value still reads once. Returns True only when a read matches.
    ''' </summary>
    Public Overridable Function ConfirmField(ByVal sFieldName As String, ByVal sFieldValue As String, Optional ByVal nRetries As Integer = 3) As Boolean
        On Error GoTo ErrorHandler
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

ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' UNKNOWN when the connection is closed or the query raises an error. YES only for pdEVEREST.
    ''' </summary>
    Public ReadOnly Property IsLEDproduct() As Answer
        Get
            On Error GoTo ErrorHandler
            If ConnectionIsOpen() Then
                Return IIf(GetProductType() = ePRODUCTTYPE.pdEVEREST, Answer.YES, Answer.NO)
            End If
ErrorHandler:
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
        On Error GoTo ErrorHandler
        Dim sValue As String = ClarityList.FormatHexWORD(wData, 4)
        Return ListSet(sListName, sTarget, sValue)

ErrorHandler:
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when the read or the parse raises an error.
    ''' </summary>
    Public Overridable Function ListGetWORD(ByVal sListName As String, Optional ByVal sTarget As String = "") As UInt16()
        On Error GoTo ErrorHandler
        Return ClarityList.ParseWORDs(ListGet(sListName, sTarget))

ErrorHandler:
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty string, when formatting or sending raises an error.
    ''' </summary>
    Public Overridable Function ListSetInt16(ByVal sListName As String, ByVal wData() As Int16, Optional ByVal sTarget As String = "") As String
        'Do not parse-out leading zeros
        On Error GoTo ErrorHandler
        Dim sValue As String = ClarityList.FormatHexInt16(wData, 4)
        Return ListSet(sListName, sTarget, sValue)

ErrorHandler:
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when the read or the parse raises an error.
    ''' </summary>
    Public Overridable Function ListGetInt16(ByVal sListName As String, Optional ByVal sTarget As String = "") As Int16()
        On Error GoTo ErrorHandler
        Return ClarityList.ParseInt16s(ListGet(sListName, sTarget))

ErrorHandler:
        Return Nothing
    End Function

End Class


''''''''''''''''''''''''
'''A geometric point '''
''''''''''''''''''''''''
Public Class fPoint
  Public x As Double
  Public y As Double
  Public Sub New()
    'This allows GC to create and set an array of fPoints.
    x = 0.0F
    y = 0.0F
  End Sub
  Public Sub New(ByVal px As Double, ByVal py As Double)
    x = px
    y = py
  End Sub
End Class


'''''''''''''''''''''''''''''''''''''''''''''''
'''A line defined by a pair of given points '''
'''''''''''''''''''''''''''''''''''''''''''''''
'''The element names in this simplistic class are user-default
'''public so calculations can be carried out directly on these
'''properties. If any of these values are changed by the class
'''user, then the other values must be calculated elsewhere,
'''otherwise they will not reflect the new line definition.
'''Therefore, except for temporary immediate calculation purposes
'''never change these elements once created by the Constructor.
'''Construct a new object of a different type from the same
'''points or slope-and-a-point if the Class type matters.
Public Class fLine2Pts
  Public ReadOnly p1 As fPoint
  Public ReadOnly p2 As fPoint
  Public ReadOnly rise As Double                         'dY = y2-y1
  Public ReadOnly run As Double                          'dX = x2-x1
  '                       y = slope*x + yint
  Public ReadOnly slope As Double                        'm = (y2-y1)/(x2-x1)
  Public ReadOnly yint As Double                         'yint is the solution for x = 0.

  Public ReadOnly Property IsVertical() As Boolean
    Get
      IsVertical = (slope = Double.PositiveInfinity) 'the slope got set to this value
      'when it was computed
    End Get
  End Property

  Private Sub New()
  End Sub

  ''' <summary>
  ''' A run within NearZero of 0 marks the line vertical: slope is stored as +Infinity, which
  ''' IsVertical tests, and yint as NaN. Otherwise, for (0,1) to (2,5): rise 4, run 2, slope 2,
  ''' yint 1.
  ''' </summary>
  Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
    p1 = New fPoint(x1, y1)
    p2 = New fPoint(x2, y2)
    rise = (y2 - y1)
    run = (x2 - x1)
    If MathSupport.NearZero(run) Then
      slope = Double.PositiveInfinity
      yint = Double.NaN
    Else
      slope = (rise / run)
      yint = (y1 - (slope * x1))
    End If
  End Sub


End Class


'''''''''''''''''''''''''''''''''''''''''
'''A line defined by a point & slope '''
'''''''''''''''''''''''''''''''''''''''''
'''The element names in this simplistic class are user-default
'''public so calculations can be carried out directly on these
'''properties. If any of these values are changed by the class
'''user, then the other values must be calculated elsewhere,
'''otherwise they will not reflect the new line definition.
'''Therefore, except for temporary immediate calculation
'''purposes, never change these elements once created by the
'''Constructor.
Public Class fLinePtSlope
  Public ReadOnly pt As fPoint
  Public ReadOnly slope As Double                        'dY/dX
  '                       y = slope*x + yint
  Public ReadOnly yint As Double                         'yint is the solution for x = 0.

  Private Sub New()
  End Sub

  Public Sub New(ByVal x As Double, ByVal y As Double, ByVal givenSlope As Double)
    pt = New fPoint(x, y)
    slope = givenSlope
    ' The intercept comes from the given point: (2,5) with slope 3 gives yint -1.
    yint = (y - (slope * x))
  End Sub
End Class


''''''''''''''''''''''''''''''''''
'''Line-related data structures'''
''''''''''''''''''''''''''''''''''

Public Class Line

  ''' <summary>
  ''' ptOut must be an existing fPoint and is written only when True is returned. Near-equal
  ''' slopes mean parallel or identical lines, which return False. Example: y = x and y = -x + 4
  ''' give denom -2 and the point (2, 2). A vertical line meets the other at its own x.
  ''' </summary>
  Public Shared Function Intersect(ByVal ln1 As fLine2Pts, ByVal ln2 As fLine2Pts, ByVal ptOut As fPoint) As Boolean
    Dim denom As Double
    denom = (ln2.slope - ln1.slope)
    If ln1.IsVertical And ln2.IsVertical Then Return False 'both vertical: parallel or collinear
    If ln1.IsVertical Then ptOut.x = ln1.p1.x : ptOut.y = (ln2.slope * ptOut.x) + ln2.yint : Return True
    If ln2.IsVertical Then ptOut.x = ln2.p1.x : ptOut.y = (ln1.slope * ptOut.x) + ln1.yint : Return True
    If MathSupport.NearZero(denom) Then Return False 'they don't intersect or are collinear
    ptOut.x = ((ln1.yint - ln2.yint) / denom)
    ptOut.y = (ln1.slope * ptOut.x) + ln1.yint
    Return True
  End Function

  ''' <summary>
  ''' percentFromX1Y1 is a fraction of the segment, not 0-100: 0.5 on (0,0)-(10,20) gives dx 5, dy
  ''' 10 and the point (5,10). It always returns True; ptOut must already exist.
  ''' </summary>
  Public Shared Function GetPoint(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal percentFromX1Y1 As Double, ByVal ptOut As fPoint) As Boolean
    Dim ln As New fLine2Pts(x1, y1, x2, y2) 'create a construction line object
    Dim dx As Double, dy As Double
    dx = ln.run * percentFromX1Y1
    dy = ln.rise * percentFromX1Y1
    ptOut.x = x1 + dx
    ptOut.y = y1 + dy
    Return True
  End Function


End Class



''' <summary>
'''A class for interfacing with Mosaic cubes.
''' </summary>
Public Class MosaicDisplay
  Inherits Display


  Private m_Addr As String      'The address given by the User
  Private s_LastID As String

  Private s_Port As New ComPort
  Private s_bPublicIsOpen As Boolean = False

  Public Overrides Property Address() As String
    'Most display properties/methods used GetField and SetField internally
    'which Property Get/Set, etc. take whatever address is given and send
    'it to the connected display, basically with no regard to address
    'matching. Therefore, the conversion to their address is taken care
    'of in the lower level functions such as Send, RemoteKeysend, etc., not
    'in Address Property.
    Get
      Return m_Addr
    End Get
    Set(ByVal value As String)
      m_Addr = value
    End Set
  End Property
  Public Overrides ReadOnly Property DefaultAddress() As String
    Get
      Return "" 'empty indicates no address prefix
    End Get
  End Property

  Public Overrides ReadOnly Property IsTypeMosaic() As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides ReadOnly Property IsTypeClarity() As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property IsTypeZenrazo() As Boolean
    Get
      Return False
    End Get
  End Property

  Public Overrides Function ValidDisplayID(ByRef sDisplayID As String) As Boolean
    Return True
  End Function

  Public Overrides ReadOnly Property LastID() As String
    Get
      Return s_LastID
    End Get
  End Property

  Public Overrides ReadOnly Property ConnectionIsOpen() As Boolean
    Get
      Return s_bPublicIsOpen
    End Get
  End Property

  Public Overrides ReadOnly Property ConnectionIsOpenViaTCP() As Boolean
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' This only clears the flag; Send already closes the port after every call.
  ''' </summary>
  Public Overrides Sub ConnectionClose()
    s_bPublicIsOpen = False
  End Sub

  Private _Log As IOLog
  Public Overrides Property Log() As IOLog
    Get
      Return _Log
    End Get
    Set(ByVal value As IOLog)
      _Log = value
    End Set
  End Property

  Public Overrides Sub Reset()
  End Sub

  Public Overrides Function OnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
    Return True
  End Function

  Public Overrides Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
    ' The baud check below throws within this handler's scope, so an unsupported baud rate ends
    ' at openfail and returns False instead of raising.
    On Error GoTo openfail
    s_Port.Port = iPort
    If iBaud = 115200 Then
      s_Port.BaudRate = 115200
    Else
      Throw New ArgumentOutOfRangeException("baud", "Mosaic supports only 115200 baud")
    End If
    ' The port is opened only as a probe and closed again at once; Send and WriteLine reopen it
    ' per call. ConnectionIsOpen reports this probe result, not the port's current state.
    s_Port.Open()
    Dim bIsOpen As Boolean = s_Port.IsOpen
    s_Port.Close()
    s_bPublicIsOpen = bIsOpen
    Return s_bPublicIsOpen
openfail:
    s_bPublicIsOpen = False
    Return False
  End Function
  Public Overrides Function OpenTCP(ByVal sIP As String, ByVal iPort As Integer) As Boolean
    Return False
  End Function

  Public Overrides Function Ping() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Cyan, yellow, magenta and gray are sent as custom RGB levels through RGBPattern. The others
  ''' use pattern tokens, and unknown values fall back to NONE.
  ''' </summary>
  Public Overrides Sub Pattern(ByVal pattern As ePatterns)
    Dim sFunction As String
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
      Case ePatterns.patGray
        RGBPattern(128, 128, 128)
        Exit Sub
      Case ePatterns.patWhite : sFunction = "WHITE"
      Case ePatterns.patBlack : sFunction = "BLACK"
      Case ePatterns.patRed : sFunction = "RED"
      Case ePatterns.patGreen : sFunction = "GREEN"
      Case ePatterns.patBlue : sFunction = "BLUE"
      Case ePatterns.patGrid : sFunction = "T2.GRID"
      Case ePatterns.patGrayscale : sFunction = "12"
      Case ePatterns.patUniformity : sFunction = "13"
      Case ePatterns.patColorBars : sFunction = "1"
      Case ePatterns.patNone : sFunction = "NONE"
      Case Else
        sFunction = "NONE"
    End Select
    Dim sCmd As String = "PATTERN=" & sFunction
    Send(sCmd)
  End Sub

  Public Property BacklightIntensity() As Integer
    Get
      ' The handler label is reached by fall-through, so Get always returns -1.
      On Error GoTo getfail
GetFail:
      Return -1
    End Get
    Set(ByVal iLevel As Integer)
      ' The level is sent unchecked, and the reply is discarded.
      On Error GoTo setfail
      'Set the backlight level, 0-254 or 255 for Auto
      Send("BACKLIGHT.LEVEL=" & iLevel.ToString)
SetFail:
    End Set
  End Property

  ''' <summary>
  ''' Levels are not range-checked and are sent in decimal, e.g. (0, 255, 255) sends
  ''' "PATTERN=CUSTOM 0 255 255".
  ''' </summary>
  Public Overrides Sub RGBPattern(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer)
    'This sends in an RGB pattern 0-255 per color
    Dim sCmd As String = "PATTERN=CUSTOM " & iRed.ToString & " " & iGreen.ToString & " " & iBlue.ToString
    Send(sCmd)
  End Sub

  Public Overrides Function GetDisplayProfile(ByRef sValue As String) As eDISPLAYPROFILE
    Return eDISPLAYPROFILE.dpSIMULATION
  End Function
  Public Overrides Function SetDisplayProfile(ByVal profile As eDISPLAYPROFILE) As Boolean
    Return False
  End Function
  Public Overrides Function DisplayProfileAction(ByVal action As eDISPLAYPROFILEACTION) As Boolean
    Return False
  End Function

  Public Overrides Sub SetCCAEnable(ByVal bEnable As Boolean)
  End Sub
  Public Overrides Function GetCCAEnabled() As Boolean
    Return False
  End Function
  Public Overrides Sub SetCSCEnable(ByVal bEnable As Boolean)
  End Sub
  Public Overrides Function GetCSCEnabled() As Boolean
    Return False
  End Function
  Public Overrides Sub CCADownload(ByVal Data() As Integer)
  End Sub
  Public Overrides Sub CCADownload3021(ByVal Data() As Integer)
  End Sub
  Public Overrides Function GetCCA(ByRef CCA() As Single, Optional ByVal WhichCCA As Integer = 1) As Boolean
    Return False
  End Function
  Public Overrides Sub SetWhitePeakingLevel(ByVal iWP As Integer)
  End Sub
  Public Overrides Sub IndexSet(ByVal iIdx As Integer)
  End Sub
  Public Overrides Sub SecondaryColorBoost(ByVal bEnable As Boolean)
  End Sub
  Public Overrides Sub SetUniformityCorrectionEnable(ByVal bEnable As Boolean)
  End Sub
  Public Overrides Function GetUniformityCorrectionEnabled() As Boolean
    Return False
  End Function

  Public Overrides Sub SetWhiteBoostEnable(ByVal bEnable As Boolean)
  End Sub
  Public Overrides Function GetWhiteBoostEnabled() As Boolean
    Return False
  End Function

  Public Overrides Function GetColorTarget(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
    Return False
  End Function
  Public Overrides Function SetColorTarget(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
    Return False
  End Function
  Public Overrides Function GetColorOffset(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
    Return False
  End Function
  Public Overrides Function SetColorOffset(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
    Return False
  End Function

  Public Overrides Function DisableCCAandCSC(ByVal myWall As Wall) As Boolean
    Return False
  End Function
  Public Overrides Sub EnableCCAandCSC(ByVal myWall As Wall)
  End Sub
  Public Overrides Function DisableCSC(ByVal myWall As Wall) As Boolean
    Return False
  End Function
  Public Overrides Function EnableCSC(ByVal myWall As Wall) As Boolean
    Return False
  End Function
  Public Overrides Function EnableCCA(ByVal myWall As Wall) As Boolean
    Return False
  End Function
  Public Overrides Function QueryAndSetCalibrationType() As CalibrationType
    Return CalibrationType.Unknown
  End Function
  Public Overrides Property CalibrationType() As CalibrationType
    Get
      Return CalibrationType.Unknown
    End Get
    Set(ByVal value As CalibrationType)
    End Set
  End Property
  Public Overrides Function GetCalData(ByRef CalMatrices As CalMatrixSet) As CalibrationType
    Return CalibrationType.Unknown
  End Function
  Public Overrides Function SaveCalData(ByVal CalMatrices As CalMatrixSet) As Boolean
    Return False
  End Function


  Public Overrides Function CSBMirrorActuate(ByVal actuate As Boolean) As Boolean
    Return False
  End Function

  Public Overrides Function CSBMeasureFreq(ByRef Freqs As TypeFrequency, Optional ByVal bDontActuate As Boolean = False) As Boolean
    Return False
  End Function
  Public Overrides Function CSBMeasureBegin(Optional ByVal colorBits As Integer = 1, Optional ByVal bDontActuate As Boolean = False) As Boolean
    Return False
  End Function
  Public Overrides Function CSBMeasureCancel() As Boolean
    Return False
  End Function
  Public Overrides Function CSBMeasureGetResultFreqArray(ByRef FreqCounts() As Integer, Optional ByVal colorBits As Integer = 0) As Boolean
    Return False
  End Function
  Public Overrides Function CSBMeasureGetOneResultFreq(ByRef Freqs As TypeFrequency) As Boolean
    Return False
  End Function
  Public Overrides Function MeasureCSBColors(ByVal IsRefColorMeas As Boolean, _
                                    ByVal Colorlist() As Display.ePatterns, _
                                    ByVal WhichColorIndices() As Integer) _
                                    As ColorSpace.FullYxySet
    Return Nothing
  End Function
  Public Overrides Function GetCSBFirmwareRevision() As Integer
    Return -1
  End Function

  Private _IODelayMs As Integer

  Public Overrides Property IODelayMs() As Integer
    Get
      Return _IODelayMs
    End Get
    Set(ByVal value As Integer)
      _IODelayMs = value
    End Set
  End Property

  Public Overrides Function ListGet(ByVal sListName As String, Optional ByVal sTarget As String = "") As String
    Return ""
  End Function
  Public Overrides Function ListSet(ByVal sListName As String, _
                                    Optional ByVal sTarget As String = "", _
                                    Optional ByVal sValue As String = "") As String
    Return ""
  End Function

  ''' <summary>
  ''' The port is only used while the flag set by OpenSerialPort is true; otherwise the reply is
  ''' empty. Each call opens and closes the port itself.
  ''' </summary>
  Public Overrides Function Send(ByVal sCmd As String) As String
    On Error GoTo sendfail
    Dim sAnswer As String = ""
    If ConnectionIsOpen Then
      ' Address and command are separated by one space. Example: address "A1" and "PATTERN=RED"
      ' give "A1 PATTERN=RED"; with the empty default address the line starts with the space.
      Dim sSplitCmd As String = m_Addr & " " & sCmd
      ' The port is opened here so that WriteLine finds it open and leaves it open; otherwise
      ' WriteLine would close the port before the reply could be read.
      s_Port.Open()
      WriteLine(sSplitCmd)
      ' The reply wait is IODelayMs. 0 means no wait, and -1 would make Thread.Sleep block
      ' indefinitely.
      Thread.Sleep(IODelayMs)
      sAnswer = s_Port.ReadLine()
    End If
' This label is reached by fall-through as well as on error, so the port is closed on every path.
' On an error the answer stays empty.
SendFail:
    s_Port.Close()
    Return sAnswer
  End Function

  Public Overrides Function RemoteKEYsend(ByVal KEY As String) As String
    Return ""
  End Function
  Public Overrides Sub WriteLine(ByVal sLine As String)
    On Error GoTo sendfail2
    ' A port that is already open belongs to the caller (Send keeps it open to read the reply),
    ' so it is closed here only if this method opened it.
    Dim LeaveIOPortOpen As Boolean = s_Port.IsOpen     'Used for 'left open' diagnosis
    If Not LeaveIOPortOpen Then s_Port.Open()
    If s_Port.IsOpen Then
      ' Input is cleared before writing so that an earlier unread line is not taken as the reply
      ' to this command.
      s_Port.ClearInputBuffer()
      s_Port.WriteLine(sLine)
    End If
SendFail2:
    If Not LeaveIOPortOpen Then s_Port.Close()
  End Sub
  Public Overrides Function ReadLine() As String
    On Error GoTo readline2fail
    Dim sResult As String = ""
    ' Same ownership rule as WriteLine: only a port opened here is closed here.
    Dim bPortWasClosed As Boolean = Not s_Port.IsOpen
    If bPortWasClosed Then s_Port.Open()
    If s_Port.IsOpen Then
      sResult = s_Port.ReadLine()
    End If
ReadLine2Fail:
    If bPortWasClosed Then s_Port.Close()
    Return sResult
  End Function

  Public Overrides Function i2cRead(ByVal wDevID As UInt16, ByVal nBytes As Integer) As Byte()
    Return Nothing
  End Function
  Public Overrides Function i2cWrite(ByVal wDevID As UInt16, ByVal nBytes As Integer, ByVal abData() As Byte) As Boolean
    Return False
  End Function

  Public Overrides Function ReadReply() As String
    Return ""
  End Function

  Public Overrides Function GetPropertyString(ByVal sProperty As String) As String
    Return ""
  End Function
  Public Overrides Function SetPropertyString(ByVal sProperty As String, ByVal sValue As String) As String
    Return ""
  End Function


  ''' <summary>
  ''' Field names match regardless of case. BACKLIGHT.INTENSITY is queried as BACKLIGHT.LEVEL; any
  ''' other name is sent as given with "?" appended, e.g. "GAIN" becomes "GAIN?". Any failure
  ''' returns "".
  ''' </summary>
  Public Overrides Function GetField(ByVal sFieldName As String) As String
    On Error GoTo getfail
    Select Case sFieldName.ToUpper()
      Case "BACKLIGHT.INTENSITY"
        Return ParseValue(Send("BACKLIGHT.LEVEL?"))
    End Select
    'Passthrough
    Return ParseValue(Send(sFieldName & "?"))
GetFail:
    Return ""
  End Function
  ''' <summary>
  ''' Same mapping as GetField, but sends "NAME=value"; the reply is reduced by ParseValue.
  ''' </summary>
  Public Overrides Function SetField(ByVal sFieldName As String, ByVal sFieldValue As String) As String
    On Error GoTo setfail
    Select Case sFieldName.ToUpper()
      Case "BACKLIGHT.INTENSITY"
        Return ParseValue(Send("BACKLIGHT.LEVEL=" & sFieldValue))
    End Select
    'Passthrough
    Return ParseValue(Send(sFieldName & "=" & sFieldValue))
SetFail:
    Return ""
  End Function
  Public Overrides Function IsValidFieldValue(ByVal sFieldValue As String) As Boolean
    Return False
  End Function

  Public Overrides Function BulkGet(ByVal ParamArray fields() As String) As String()
    Return Nothing
  End Function

  Public Overrides Function BulkSet(ByVal ParamArray fieldsAndValues() As String) As Boolean
    Return False
  End Function
  Public Overrides Function BulkConfirm(ByVal ParamArray fieldsAndValues() As String) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Returns the text after the first "=", trimmed, or the whole reply trimmed when there is no
  ''' "=". Example: "BACKLIGHT.LEVEL = 128 " gives "128". A Nothing reply fails at Trim and yields
  ''' "".
  ''' </summary>
  Private Function ParseValue(ByVal sReply As String) As Object
    On Error GoTo parsefail
    Dim i As Integer = InStr(sReply, "=")
    If i > 0 Then
      Dim sName As String = Left(sReply, i - 1)
      sReply = Mid(sReply, i + 1)
    End If
    Return sReply.Trim()

parsefail:
    Return ""
  End Function

End Class

Public Class WallMeasurement
  Private m_MeasurementCollection As New Collection

  ''' <summary>
  ''' Collection.Add throws when the same CubeID is added twice, so each cube can be stored only
  ''' once.
  ''' </summary>
  Public Function Add(ByVal CubeID As String, ByVal Colors As ColorSpace.FullYxySet) As Boolean
    m_MeasurementCollection.Add(Colors, CubeID)
    Return True
  End Function
  Public Function GetColors(ByVal CubeID As String) As ColorSpace.FullYxySet
    Dim colorSet As Object = If(m_MeasurementCollection.Contains(CubeID), m_MeasurementCollection.Item(CubeID), Nothing)
    If colorSet Is Nothing Then Return Nothing
    Return CType(colorSet, FullYxySet)
  End Function
End Class

Public Class IOLog
  ''' <summary>
  ''' A fixed-size ring buffer of I/O items. s_nItemsRecorded counts filled slots and never
  ''' exceeds Capacity; s_nFirstItemIndex is the slot of the oldest item once the log is full.
  ''' </summary>
  Private s_Items() As Item

  Private s_nItemsRecorded As Integer
  Private s_nFirstItemIndex As Integer

  Private s_ConstructionTime As DateTime
  Private s_Stopwatch As Stopwatch
  Private s_nWraparounds As Integer
  Private s_nClearedItems As Integer

  Public Class Item
    Private m_Timestamp As Long
    Private m_Direction As IO_Direction
    Private m_Data As String

    Public ReadOnly Property Timestamp() As Long
      Get
        Return m_Timestamp
      End Get
    End Property

    Public ReadOnly Property Direction() As IO_Direction
      Get
        Return m_Direction
      End Get
    End Property

    Public ReadOnly Property Data() As String
      Get
        Return m_Data
      End Get
    End Property
    Private Sub New()
    End Sub
    Public Sub New(ByVal direction As IO_Direction, ByVal sData As String, ByVal time As Long)
      m_Direction = direction
      m_Data = sData
      m_Timestamp = time
    End Sub
  End Class

  ''' <summary>
  ''' The Class parameterless constructor is disallowed.
  ''' </summary>
  Private Sub New()
  End Sub
  ''' <summary>
  ''' Creates an IO recording log of the specified size. The newest items are added
  ''' and if the recording capacity of the log is achieved, then any newly added item
  ''' overwrites the oldest entry in the log.
  ''' </summary>
  ''' <param name="nCapacity"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal nCapacity As Integer)
    ' ReDim takes the upper bound, so nCapacity 100 gives slots 0 to 99.
    ReDim s_Items(nCapacity - 1)
    s_nItemsRecorded = 0
    s_nFirstItemIndex = 0
    s_nWraparounds = 0
    s_ConstructionTime = DateTime.Now()
    ' Item timestamps are milliseconds from this stopwatch, so they count from construction.
    ' Clear does not restart it.
    s_Stopwatch = System.Diagnostics.Stopwatch.StartNew()
  End Sub
  ''' <summary>
  ''' Returns the maximum number of items that can be recorded before
  ''' newest items replace oldest items. It is only meaningful to access
  ''' this property through the IOLog object, not the Item.
  ''' and if the recording capacity of the log is achieved, then any newly added item
  ''' overwrites the oldest entry in the log.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Capacity() As Integer
    Get
      Return s_Items.Length
    End Get
  End Property
  ''' <summary>
  ''' Return the number of items actually recorded. If the log has
  ''' wrapped once, then this property indicates the number of the
  ''' IOLog.Length items that are still accessible, but the total number
  ''' of items recorded is more than the value returned here.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property Length() As Integer
    Get
      Return s_nItemsRecorded
    End Get
  End Property
  ''' <summary>
  ''' Return true if the IOLog has wrapped one or more times and the
  ''' total number of items recorded is more than the IOLog.Length.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property HasWrapped() As Boolean
    Get
      ' This is true as soon as every slot is filled, before any item has been overwritten.
      ' TotalItemsRecorded relies on that: with zero wraps and start index 0 it still gives
      ' Capacity.
      Return s_nItemsRecorded >= Capacity
    End Get
  End Property
  ''' <summary>
  ''' Returns the total number of items ever recorded over the lifetime of the IOLog or
  ''' between calls to IOLog.Clear()
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property TotalItemsRecorded() As Integer
    Get
      Dim n As Integer
      If HasWrapped Then
        ' Once the log is full, each overwrite advances s_nFirstItemIndex, and each return to
        ' slot 0 counts one wraparound. The total is therefore Capacity per wrap, plus the
        ' current start index, plus the Capacity items that filled the log. Example: Capacity 10
        ' and 23 items added: 10 fill the log, 13 overwrite it, leaving wraparounds 1 and start
        ' index 3, so 10*1 + 3 + 10 = 23.
        n = Capacity * s_nWraparounds + s_nFirstItemIndex + Length + s_nClearedItems
      Else
        n = Length + s_nClearedItems
      End If
      Return n
    End Get
  End Property
  ''' <summary>
  ''' Clears all entries in the log. All items previously accessible by index in
  ''' the IOLog at index 0 - (Length-1) become unavailable.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub Clear()
    ' This must run before the counters are zeroed, because TotalItemsRecorded is derived from
    ' them; that keeps the lifetime total counting across clears. Old items stay in the array
    ' but can no longer be reached, because Length becomes 0.
    s_nClearedItems = TotalItemsRecorded
    s_nItemsRecorded = 0
    s_nFirstItemIndex = 0
    s_nWraparounds = 0
  End Sub

  ''' <summary>
  ''' Dumps the contents of the log to the specified CSVFile with a
  ''' file heading specified.
  ''' </summary>
  ''' <param name="toCSV">The CSVFile object to receive the data.</param>
  ''' <param name="sTag">A tag put into the header line of the dump data in the CSV file, to
  ''' indicate what activity is being wrapped up at the point of time that the dump
  ''' method is called.</param>
  ''' <remarks></remarks>
  Public Sub Dump(ByVal toCSV As CSVFile, Optional ByVal sTag As String = "")
    On Error GoTo dumpfail
    If sTag <> "" Then
      toCSV.Add("IO dump:", "N=", CStr(Length), "Total=", CStr(TotalItemsRecorded), "Tag=", sTag)
    Else
      toCSV.Add("IO dump:", "N=", CStr(Length), "Total=", CStr(TotalItemsRecorded))
    End If
    For i As Integer = 0 To Length - 1
      Dim io As Item = GetItemAt(i)
      toCSV.Add("T(ms)=", CStr(io.Timestamp), [Enum].GetName(io.Direction.GetType, io.Direction) & ":", io.Data)
    Next
dumpfail:
  End Sub

  ''' <summary>
  ''' Returns the item currently recorded at the specified index. NOTE: If
  ''' the log has wrapped and TotalItemsRecorded is greater than Length, then
  ''' index 0 may not be the first item in the log any longer.
  ''' </summary>
  ''' <param name="index"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetItemAt(ByVal index As Integer) As Item
    On Error GoTo getfail
    If index < s_nItemsRecorded Then
      Dim i As Integer = s_nFirstItemIndex + index
      ' Index 0 is the oldest retained item. Example: Capacity 10 and start index 3, so index 8
      ' maps to slot 11 - 10 = 1. An index at or past Length returns Nothing.
      If i > s_Items.GetUpperBound(0) Then i -= Capacity
      Return s_Items(i)
    End If
GetFail:
    Return Nothing
  End Function

  ''' <summary>
  ''' Until the log is full, items append at s_nItemsRecorded. After that the oldest slot is
  ''' overwritten and the start index moves on, so the next-oldest item becomes index 0 for
  ''' GetItemAt.
  ''' </summary>
  Private Sub AddItem(ByVal newItem As Item)
    If s_nItemsRecorded < Capacity Then
      s_Items(s_nItemsRecorded) = newItem
      s_nItemsRecorded += 1
    Else
      s_Items(s_nFirstItemIndex) = newItem
      s_nFirstItemIndex += 1
      If s_nFirstItemIndex > s_Items.GetUpperBound(0) Then
        s_nFirstItemIndex = 0
        s_nWraparounds += 1
      End If
    End If
  End Sub

  ''' <summary>
  ''' Insert a user-supplied MARK string into the log that can be
  ''' found at a specific point when the log was dumped.
  ''' </summary>
  ''' <param name="sMark"></param>
  ''' <remarks></remarks>
  Public Sub RecordMark(ByVal sMark As String)
    Dim elapsedMilliseconds As Long = s_Stopwatch.ElapsedMilliseconds
    AddItem(New Item(IO_Direction.mark, sMark, elapsedMilliseconds))
  End Sub

  ''' <summary>
  ''' Log the data read from the device to the log.
  ''' </summary>
  ''' <param name="sDataIn"></param>
  ''' <remarks></remarks>
  Public Sub RecordInput(ByVal sDataIn As String)
    Dim elapsedMilliseconds As Long = s_Stopwatch.ElapsedMilliseconds
    AddItem(New Item(IO_Direction.RECV, sDataIn, elapsedMilliseconds))
  End Sub

  ''' <summary>
  ''' Log the data sent from this program to the device to the log.
  ''' </summary>
  ''' <param name="sDataOut"></param>
  ''' <remarks></remarks>
  Public Sub RecordOutput(ByVal sDataOut As String)
    Dim elapsedMilliseconds As Long = s_Stopwatch.ElapsedMilliseconds
    AddItem(New Item(IO_Direction.SEND, sDataOut, elapsedMilliseconds))
  End Sub

End Class


Public Class MatrixDisplay
  Inherits ClarityDisplay


  Public Const A1 As String = "A1"
  Public Const ValidQuadIDRange As String = "ABCDEFGHIJKLMNOP"
  Public Const ValidUnitIDRange As String = "1234"

  Public Overrides ReadOnly Property DefaultAddress() As String
    Get
      Return A1
    End Get
  End Property

  ''' <summary>
  ''' Accepts exactly two characters, ignoring case: a quadrant letter A-P or "*", then a unit 1-4
  ''' or "*". "b3", "*2" and "**" pass; "Q1" and "A5" do not. Nothing, or any error, returns
  ''' False.
  ''' </summary>
  Public Shared Function ValidMatrixAddress(ByVal sID As String) As Boolean
    'matrix displays include "AllQuad" and "AllQuad-AllUnit" friendly names,
    'unlike those for MasterQuad protocol
    On Error GoTo erasefail
    Dim charsArray() As Char = sID.ToCharArray()
    If sID.Length = 2 Then
      Dim c As Char = Char.ToUpper(charsArray(0))
      If c = "*"c OrElse ValidQuadIDRange.Contains(c.ToString) Then
        c = Char.ToUpper(charsArray(1))
        If c = "*"c OrElse ValidUnitIDRange.Contains(c.ToString) Then
          Return True
        End If
      End If
    End If
EraseFail:
    Return False
  End Function

  ''' <summary>
  ''' Same as ValidMatrixAddress but without wildcards, so "*2" fails.
  ''' </summary>
  Public Shared Function ValidMatrixID(ByVal sID As String) As Boolean
    On Error GoTo erasefail
    Dim charsArray() As Char = sID.ToCharArray()

    If sID.Length = 2 Then
      Dim c As Char = Char.ToUpper(charsArray(0))
      If ValidQuadIDRange.Contains(c.ToString) Then
        If ValidUnitIDRange.Contains(charsArray(1).ToString) Then
          Return True
        End If
      End If
    End If
EraseFail:
    Return False
  End Function

  ''' <summary>
  ''' A single quadrant letter A-P, in either case.
  ''' </summary>
  Public Shared Function ValidQuadID(ByVal sID As String) As Boolean
    On Error GoTo erasefail
    Dim charsArray() As Char = sID.ToCharArray()
    If sID.Length = 1 Then
      Dim c As Char = Char.ToUpper(charsArray(0))
      If ValidQuadIDRange.Contains(c.ToString) Then
        Return True
      End If
    End If
EraseFail:
    Return False
  End Function

  ''' <summary>
  ''' sDisplayID is ByRef, so a one-character ID is rewritten in the caller's variable with
  ''' quadrant A in front, e.g. "3" becomes "A3". A lone letter such as "B" becomes "AB", which
  ''' fails.
  ''' </summary>
  Public Overrides Function ValidDisplayID(ByRef sDisplayID As String) As Boolean

    ' Two character IDs:  First letter is QUADRANT and second letter is UNIT.
    'Excludes * as a wildcard character as that
    'is to be used only with "AddressMatches"
    If Len(sDisplayID) = 1 Then sDisplayID = "A" & sDisplayID
    Return ValidMatrixID(sDisplayID)
  End Function

  Public Overrides Sub DLPPattern(ByVal sPat As String)

  End Sub


End Class


Public Class ZenrazoList

  ''' <summary>
  ''' Reads groups of four byte items, least significant first, into one Int32 each. Example:
  ''' "(0x78;0x56;0x34;0x12)" gives 0x12345678 = 305419896. Items past the last full group of four
  ''' are ignored, and fewer than four items give an empty array. Input with no bracketed content
  ''' gives the one-element array {0}, and any parse error returns Nothing.
  ''' </summary>
  Public Shared Function ParseByteListToIntArray(ByVal sList As String) As Integer()
    On Error GoTo listparsefail
    Dim aWork() As Integer = New Integer(0) {}
    If sList.Length > 4 Then
      Dim i As Integer = sList.IndexOf("(")
      If i >= 0 Then
        Dim iClose As Integer = sList.IndexOf(")", i)
        If iClose > i Then
          Dim nChars As Integer = iClose - i - 1
          If nChars > 2 Then
            Dim sCommaList() As String = Split(sList.Substring(i + 1, nChars), ";", , vbBinaryCompare)
            'Make sure all 0x numbers have 4 digits by expanding to 4 if less than 4
            Dim sFormatList(sCommaList.GetUpperBound(0)) As String, j As Integer
            For j = 0 To sCommaList.GetUpperBound(0)
              Dim nInLength As Integer = sCommaList(j).Length
              ' Substring(2) drops the "0x" prefix. A single-digit item such as "0x5" is padded
              ' to "05", so every byte keeps two hex digits in the joined string.
              sFormatList(j) = sCommaList(j).Substring(2).Trim
              If (nInLength < 4) Then sFormatList(j) = "0" & sFormatList(j)
            Next

            Dim nInts As Integer = sCommaList.Length \ 4, nRemainingBytes As Integer = sCommaList.Length Mod 4
            Dim HexList(nInts - 1) As String
            For j = 0 To nInts - 1
              Dim iPtr As Integer = j * 4
              Dim HexFrom4Bytes As String = "0X" & sFormatList(iPtr + 3) & sFormatList(iPtr + 2) & sFormatList(iPtr + 1) & sFormatList(iPtr)
              HexList(j) = HexFrom4Bytes
            Next
            ReDim aWork(nInts - 1)
            For j = 0 To nInts - 1
              ' Base 16 conversion accepts the "0X" prefix and reads eight digits as two's
              ' complement, so "0XFFFFFFFF" gives -1.
              aWork(j) = Convert.ToInt32(HexList(j), 16)
            Next
          End If
        End If
      End If
    End If
    Return aWork
ListParseFail:
    Return Nothing
  End Function

  ''' <summary>
  ''' Joins pairs of byte items into one value. By default the first item is the high byte;
  ''' ReverseBitOrder swaps the two bytes. Example: "(0x12;0x34)" gives 0x1234 = 4660, or 0x3412 =
  ''' 13330 when reversed. An unpaired last item is ignored.
  ''' </summary>
  Public Shared Function ParseCCAByteListToIntArray(ByVal sList As String, Optional ByVal ReverseBitOrder As Boolean = False) As Integer()
    'This is intended to parse a L1 list of 16-bit, two-byte formatted values
    'It performs the right byte orders and quantity to prepare for display into the CCA
    On Error GoTo listparsefail
    Dim aWork() As Integer = New Integer(0) {}
    If sList.Length > 4 Then
      Dim i As Integer = sList.IndexOf("(")
      If i >= 0 Then
        Dim iClose As Integer = sList.IndexOf(")", i)
        If iClose > i Then
          Dim nChars As Integer = iClose - i - 1
          If nChars > 2 Then
            Dim sCommaList() As String = Split(sList.Substring(i + 1, nChars), ";", , vbBinaryCompare)
            'Make sure all 0x numbers have 4 digits by expanding to 4 if less than 4
            Dim sFormatList(sCommaList.GetUpperBound(0)) As String, j As Integer
            For j = 0 To sCommaList.GetUpperBound(0)
              Dim nInLength As Integer = sCommaList(j).Length
              sFormatList(j) = sCommaList(j).Substring(2).Trim
              If (nInLength < 4) Then sFormatList(j) = "0" & sFormatList(j)
            Next
            Dim nInts As Integer = sCommaList.Length \ 2, _
                nRemainingBytes As Integer = sCommaList.Length Mod 2
            Dim HexList(nInts - 1) As String
            For j = 0 To nInts - 1
              Dim iPtr As Integer = j * 2
              Dim s As String

              s = sFormatList(iPtr)
              Dim t As String = sFormatList(iPtr + 1)
              If ReverseBitOrder Then
                HexList(j) = "0X" & t & s
              Else
                HexList(j) = "0X" & s & t
              End If
            Next
            ReDim aWork(nInts - 1)
            For j = 0 To nInts - 1
              aWork(j) = Convert.ToInt32(HexList(j), 16)
            Next
          End If
        End If
      End If
    End If
    Return aWork
ListParseFail:
    Return Nothing
  End Function

  ''' <summary>
  ''' The inverse of ParseByteListToIntArray: each integer becomes four items, least significant
  ''' byte first, all separated by ";". Example: {305419896} gives "(0x78;0x56;0x34;0x12)", -1
  ''' gives four 0xFF items, and an empty array gives "()".
  ''' </summary>
  Public Shared Function FormatHexByteListFromInts(ByVal ints() As Integer) As String
    'This is intended format a list of 32-bit, eight-byte formatted values
    'into a comma-separated list with each hex value separate from the
    'previous by a comma and each preceeded with '0X' (C format). The
    'result is surrounded by parentheses ().
    On Error GoTo formatfail
    Dim s As String = "("
    Dim hex As String
    For i As Integer = 0 To ints.GetUpperBound(0)
      If i > 0 Then s += ";"
      hex = ints(i).ToString("X8")
      s += "0x" & hex.Substring(6, 2) & ";"
      s += "0x" & hex.Substring(4, 2) & ";"
      s += "0x" & hex.Substring(2, 2) & ";"
      s += "0x" & hex.Substring(0, 2)
    Next
    Return s + ")"
formatfail:
    Return ""
  End Function

  ''' <summary>
  ''' Each value becomes two items, high byte first, matching ParseWORDsUINT16 and the default
  ''' order of ParseCCAByteListToIntArray. Example: 0x1234 gives "(0x12;0x34)".
  ''' </summary>
  Public Shared Function FormatHexDualByteListFromUInt16s(ByVal wds() As UInt16) As String
    'This is intended format a list of 16-bit, four-byte formatted values
    'into a comma-separated list with each hex value separate from the
    'previous by a comma and each preceeded with '0X' (C format). The
    'result is surrounded by parentheses ().
    On Error GoTo formatfail
    Dim s As String = "("
    Dim hex As String
    Dim nDigits As Integer = 4
    For i As Integer = 0 To wds.GetUpperBound(0)
      If i > 0 Then s += ";"
      hex = wds(i).ToString("X" & nDigits.ToString())
      s += "0x" & hex.Substring(0, 2) & ";"
      s += "0x" & hex.Substring(2, 2)
    Next
    Return s + ")"
formatfail:
    Return ""
  End Function

  Public Shared Function FormatHexDualByteListFromInt16s(ByVal wds() As Int16) As String
    'This is intended format a list of 16-bit, four-byte formatted values
    'into a comma-separated list with each hex value separate from the
    'previous by a comma and each preceeded with '0X' (C format). The
    'result is surrounded by parentheses ().
    On Error GoTo formatfail
    Dim s As String = "("
    Dim hex As String
    Dim nDigits As Integer = 4
    For i As Integer = 0 To wds.GetUpperBound(0)
      If i > 0 Then s += ";"
      ' "X4" on a negative Int16 prints its two's complement, so -2 gives "(0xFF;0xFE)".
      hex = wds(i).ToString("X" & nDigits.ToString())
      s += "0x" & hex.Substring(0, 2) & ";"
      s += "0x" & hex.Substring(2, 2)
    Next
    Return s + ")"
formatfail:
    Return ""
  End Function

  ''' <summary>
  ''' Items are read in pairs, high byte first, with single digits padded, e.g. "(0x12;0x4)" gives
  ''' 0x1204 = 4612. There is no error handler here: an odd item count, or an item shorter than
  ''' two characters, throws to the caller. Input with no bracketed content gives {0}.
  ''' </summary>
  Public Shared Function ParseWORDsUINT16(ByVal sList As String) As UInt16()
    Dim aWork() As UInt16 = New UInt16(0) {}
    If sList.Length > 4 Then
      Dim i As Integer = sList.IndexOf("(")
      If i >= 0 Then
        Dim iClose As Integer = sList.IndexOf(")", i)
        If iClose > i Then
          Dim nChars As Integer = iClose - i - 1
          If nChars > 2 Then
            Dim sCommaList() As String = _
                Split(sList.Substring(i + 1, nChars), ";", , vbBinaryCompare)
            ReDim aWork(sCommaList.GetUpperBound(0) \ 2)
            Dim j As Integer
            For j = 0 To sCommaList.GetUpperBound(0) \ 2
              Dim s As String = sCommaList(j * 2).Substring(2).Trim()
              If s.Length < 2 Then s = "0" & s
              Dim t As String = sCommaList(2 * j + 1).Substring(2).Trim
              If t.Length < 2 Then t = "0" & t
              Dim su As String = "0X" & s & t
              aWork(j) = Convert.ToUInt16(su, 16)
            Next
          End If
        End If
      End If
    End If
    Return aWork
  End Function
  Public Shared Function ParseWORDsINT16(ByVal sList As String) As Int16()
    Dim aWork() As Int16 = New Int16(0) {}
    If sList.Length > 4 Then
      Dim i As Integer = sList.IndexOf("(")
      If i >= 0 Then
        Dim iClose As Integer = sList.IndexOf(")", i)
        If iClose > i Then
          Dim nChars As Integer = iClose - i - 1
          If nChars > 2 Then
            Dim sCommaList() As String = _
                Split(sList.Substring(i + 1, nChars), ";", , vbBinaryCompare)
            ReDim aWork(sCommaList.GetUpperBound(0) \ 2)
            For j As Integer = 0 To sCommaList.GetUpperBound(0) \ 2
              Dim s As String = sCommaList(j * 2).Substring(2).Trim()
              If s.Length < 2 Then s = "0" & s
              Dim t As String = sCommaList(2 * j + 1).Substring(2).Trim
              If t.Length < 2 Then t = "0" & t
              Dim su As String = "0X" & s & t
              ' Base 16 conversion reads four digits as two's complement, so "0XFFFE" gives -2.
              aWork(j) = Convert.ToInt16(su, 16)
            Next
          End If
        End If
      End If
    End If
    Return aWork
  End Function

  ''' <summary>
  ''' Returns the trimmed text after the first comma. With no comma IndexOf gives -1, so the whole
  ''' string is returned trimmed. Example: "ID, 42 " gives "42".
  ''' </summary>
  Public Shared Function ParseToAnswer(ByVal sFieldIsResponseText As String) As String
    Dim sRHSaftercomma As Integer = sFieldIsResponseText.IndexOf(",") + 1
    Dim sLenAnswer As Integer = sFieldIsResponseText.Length - sRHSaftercomma
    Return sFieldIsResponseText.Substring(sRHSaftercomma, sLenAnswer).Trim
  End Function

End Class
