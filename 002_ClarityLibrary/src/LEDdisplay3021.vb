' Wraps an inner Display object, either a ClarityDisplay or a ZenrazoDisplay, and forwards every
' overridden Display member to it, so callers can switch the concrete display type at run time
' while keeping this object. On top of that it sends its own I2C command frames to the device
' addressed as dtDLP: each command fills a byte array, writes it through i2cWrite, reads a
' fixed-length reply through i2cRead, and parses the first two reply bytes as system status.
' Parsed reply bytes are kept in public MSB/LSB fields that start at the INVALID sentinel and are
' decoded by read-only properties, so the matching Get call must run before its property is read.
' The CCA table keeps local copies of color targets and offsets, and raw measured colors can be
' summed for averaging.
#Region " Option Statements "

Option Explicit On
Option Infer Off

#End Region

#Region " Imports "

Imports Microsoft.VisualBasic.ControlChars

#End Region

''' <summary>
''' Every Display member is overridden to delegate to m_Display, so the behavior of this object
''' depends on which concrete display is currently held there; the 3021 region adds direct I2C
''' commands built on the delegated i2cWrite and i2cRead.
''' </summary>
Public Class LEDdisplay3021
    Inherits Display

#Region " Private Members "

    ''' <summary>
    ''' The encapsulated display that receives every delegated call. It is replaced by
    ''' MakeClarityDisplay, MakeZenrazoDisplay and TakeOverDisplay, and only ConnectionIsOpen guards
    ''' against it being Nothing.
    ''' </summary>
    Private m_Display As Display
    ''' <summary>
    ''' Wall passed to the second constructor and handed to each new ZenrazoDisplay; it stays
    ''' Nothing when the parameterless constructor is used.
    ''' </summary>
    Private m_Wall As Wall

#End Region

#Region " Enum "

    ''' <summary>
    ''' Selector values written into byte 3 of the DAC read and override requests, alongside a
    ''' ReqColor in byte 2.
    ''' </summary>
    Public Enum DACChannel
        [Red] = 0
        [Green] = 1
        [Blue] = 2
        Sample1 = 3
        Sample2 = 4
        Yellow = 5
        Cyan = 6
        Magenta = 7
        White = 8
        Black = 9
    End Enum

    ''' <summary>
    ''' Color selector sent as a single byte in the DAC, temperature, measured-color and set-point
    ''' requests; values 0 to 2 match the first three CCAindex entries.
    ''' </summary>
    Public Enum ReqColor
        [RED] = 0
        [GREEN] = 1
        [BLUE] = 2
    End Enum

    ''' <summary>
    ''' Bit masks for the two system status bytes returned at the start of each reply. Masks above
    ''' &amp;H80 belong to SystemStatusMSB and are shifted right by 8 in SystemStatus; the rest,
    ''' including cmderr (decimal 32, &amp;H20), test SystemStatusLSB directly.
    ''' </summary>
    Public Enum SysStat As Integer
        pgm = &H8000
        ug = &H800
        ee = &H400
        ssfail = &H100
        rmbs = &H80
        sslit = &H40
        cmderr = 32
        mbcmp = &H10
        ac = &H8
        unlk = &H4
        sg = &H2
        rdy = &H1
    End Enum

    ''' <summary>
    ''' Bit masks across the three DSP status bytes: masks at &amp;H10000 and up test DSPstatusB0
    ''' after a 16-bit shift, &amp;H100 to &amp;H400 test DSPstatusB1 after an 8-bit shift, and the
    ''' rest test DSPstatusB2, as decoded by DSPstatus.
    ''' </summary>
    Public Enum DSPstat As Integer
        ser_b = &H40000             ' Serial number Blue
        ser_g = &H20000             ' Serial number Green
        ser_r = &H10000             ' Serial number Red
        temp_b = &H400              ' Temp Warning Blue
        temp_g = &H200              '     "      Green
        temp_r = &H100              '     "      Red
        err = &H80
        cal_en = &H8
        wp_en = &H4
    End Enum

    ''' <summary>
    ''' Measurement type placed in the low bits of byte 3 of the GetInternalMeasuredColor request;
    ''' bit 7 of that byte is reserved for the invert flag.
    ''' </summary>
    Public Enum MeasType As Integer
        FILTERED = 0          ' Filtered 16-bit values
        SENSOR_RAW = 1        ' Raw sensor counts
        CURRENT_MAXIMUM = 2   ' Current maximum value before gain-adjustment
        BLACK_LEVEL = 3       ' Measured Black Level
        SENSOR_CAL = 4        ' Sensor calibration in progress
    End Enum

#End Region

#Region " Measurement averaging "

    ''' <summary>
    ''' Averaging is off until ResetDSPCalValues or the AverageMeasurements setter turns it on;
    ''' GetInternalMeasuredColor adds to the Long totals only while it is on and the reply status is
    ''' good.
    ''' </summary>
    Private m_bAveraging As Boolean
    Private m_nAvgCounter As Integer
    Private m_lRedTotal As Long, m_lGreenTotal As Long, m_lBlueTotal As Long

#End Region

#Region " Constants "

    ' CCA indexing

    Public Enum CCAindex
        ''' <summary>
        ''' FIRST/LAST bracket the valid range 0 to 6 used by ValidCCAindex; Red shares 0 with FIRST
        ''' and White shares 6 with LAST, and INVALID (-1) lies outside it.
        ''' </summary>
        INVALID = -1
        FIRST = 0
        Red = 0
        Green = 1
        Blue = 2
        Yellow = 3
        Cyan = 4
        Magenta = 5
        White = 6
        LAST = 6
    End Enum

    ''' <summary>
    ''' Local CCA table indexed by CCAindex (seven entries, 0 to 6). Get/SetCCAdesired fill x, y and
    ''' gain; Get/SetCCAoffset fill the offset fields.
    ''' </summary>
    Public CCA(6) As CCAentry
    Public Measured(6) As ColorSpace.TypeYxy

    ''' <summary>
    ''' Sets both gains to 1 while leaving x, y and offsets at zero, so an entry never read from the
    ''' device still holds a neutral gain rather than zero.
    ''' </summary>
    Private Sub InitCCA()
        Dim i As Integer
        For i = 0 To CCA.Length - 1
            CCA(i).gain = 1
            CCA(i).offset_gain = 1
        Next i
    End Sub

    ''' <summary>
    ''' Display names in CCAindex order, so ColorStr(CCAindex.Cyan) gives "CYAN".
    ''' </summary>
    Public Shared ColorStr() As String = {"RED", "GREEN", "BLUE", "YELLOW", "CYAN", "MAGENTA", "WHITE"}

#End Region

#Region " Factory calibration data "

    ''' <summary>
    ''' Factory calibration figures; the first group is loaded from EEPROM data by other code and
    ''' the pass flags are derived from it by methods such as CheckDACPass.
    ''' </summary>
    Public Structure Calibration

        ' These came from the eeprom
        Public cieRed As ColorSpace.TypeYxy
        Public cieGreen As ColorSpace.TypeYxy
        Public cieBlue As ColorSpace.TypeYxy
        Public u16red As ColorSpace.u16Color
        Public u16green As ColorSpace.u16Color
        Public u16blue As ColorSpace.u16Color
        Public u16DACs As ColorSpace.u16Color
        Public sngTemps As ColorSpace.SngColor
        Public sngBrightness As Single
        Public minBrightness As Single

        ' These are derived from the eeprom data
        Public b_TempPass As Boolean          ' True if warmup temps meet spec
        ''' <summary>
        ''' Set only by CheckDACPass; Clear resets it to False.
        ''' </summary>
        Public b_DACPass As Boolean

        ''' <summary>
        ''' Contrast fields are not reset by Clear, so they keep their last values across a Clear
        ''' call.
        ''' </summary>
        Public sngcontrast As Single
        Public MinContrast As Single

        ''' <summary>
        ''' Clears each color and temperature sub-structure through its own Clear and zeroes both
        ''' brightness values and pass flags.
        ''' </summary>
        Public Sub Clear()
            Me.cieRed.Clear()
            Me.cieGreen.Clear()
            Me.cieBlue.Clear()
            Me.u16red.Clear()
            Me.u16green.Clear()
            Me.u16blue.Clear()
            Me.u16DACs.Clear()
            Me.b_DACPass = False
            Me.b_TempPass = False
            Me.sngTemps.Clear()
            Me.sngBrightness = 0
            Me.minBrightness = 0
        End Sub

        ''' <summary>
        ''' All three DAC values must be strictly above 232 to pass: 233,240,250 passes, while 232
        ''' on any channel fails. The non-short-circuit And evaluates all three comparisons.
        ''' </summary>
        Public Sub CheckDACPass()
            With Me.u16DACs
                Me.b_DACPass = ((.red > 232) And (.green > 232) And (.blue > 232))
            End With
        End Sub

    End Structure

    ''' <summary>
    ''' Target chromaticity table: each row is one CCAindex color in order Red to White, column 0 is
    ''' CIE x and column 1 is CIE y. Tables A, B and C share the red, green and blue rows and differ
    ''' in the secondary colors and white.
    ''' </summary>
    Private Shared s_TargetsA_D65_xy(,) As Double = _
         {{0.686, 0.301}, _   ' red
          {0.198, 0.685}, _   ' green - Rec 709 primaries for luma variance with intensity
          {0.15, 0.05}, _     ' blue
          {0.432, 0.501}, _   ' yellow
          {0.17, 0.315}, _    ' cyan
          {0.337, 0.139}, _   ' magenta
          {0.313, 0.329}}     ' white

    ''' <summary>
    ''' Same layout as the D65 table; only the yellow, cyan, magenta and white rows differ.
    ''' </summary>
    Private Shared s_TargetsB_9000K_xy(,) As Double = _
         {{0.686, 0.301}, _   ' red
          {0.198, 0.685}, _   ' green - Rec 709 primaries for luma variance with intensity
          {0.15, 0.05}, _     ' blue
          {0.423, 0.508}, _   ' yellow
          {0.167, 0.278}, _   ' cyan
          {0.284, 0.113}, _   ' magenta
          {0.285, 0.3}}       ' white

    ''' <summary>
    ''' Same layout; the white row here is (0.424, 0.402) with yellow, cyan and magenta moved
    ''' accordingly.
    ''' </summary>
    Private Shared s_TargetsC_3200K_xy(,) As Double = _
        {{0.686, 0.301}, _   ' red
          {0.198, 0.685}, _   ' green - Rec 709 primaries for luma variance with intensity
          {0.15, 0.05}, _     ' blue
          {0.489, 0.456}, _   ' yellow
          {0.182, 0.466}, _   ' cyan
          {0.54, 0.233}, _    ' magenta
          {0.424, 0.402}}     ' white

    ''' <summary>
    ''' Unlike the other three tables, the red, green and blue rows here differ too, so every row
    ''' can change when a profile maps to this table.
    ''' </summary>
    Private Shared s_TargetsD_Rec709_xy(,) As Double = _
        {{0.64, 0.33}, _    ' red
          {0.3, 0.6}, _    ' green
          {0.15, 0.06}, _     ' blue
          {0.419, 0.505}, _   ' yellow
          {0.225, 0.329}, _   ' cyan
          {0.321, 0.154}, _   ' magenta
          {0.313, 0.329}}     ' white

    ''' <summary>
    ''' Looks up the x,y target for one color under a display profile by picking a table from the
    ''' profile and indexing its row by the CCAindex value. For dpON_CAMERA and White the row index
    ''' is 6, giving x = 0.424 and y = 0.402. A color outside 0 to 6, such as CCAindex.INVALID,
    ''' indexes outside the table.
    ''' </summary>
    Public Shared Sub GetProfileTarget(ByVal profile As eDISPLAYPROFILE, ByVal color As CCAindex, _
        ByRef x As Double, ByRef y As Double)

        ' Several profiles share one table: simulation, control room and eco all use table A, and
        ' low ambient and security both use table B.
        Select Case profile
            Case ClarityLibrary.eDISPLAYPROFILE.dpSIMULATION, ClarityLibrary.eDISPLAYPROFILE.dpCONTROL_ROOM, ClarityLibrary.eDISPLAYPROFILE.dpECO
                x = s_TargetsA_D65_xy(color, 0)
                y = s_TargetsA_D65_xy(color, 1)

            Case ClarityLibrary.eDISPLAYPROFILE.dpLOW_AMBIENT, ClarityLibrary.eDISPLAYPROFILE.dpSECURITY
                x = s_TargetsB_9000K_xy(color, 0)
                y = s_TargetsB_9000K_xy(color, 1)

            Case ClarityLibrary.eDISPLAYPROFILE.dpON_CAMERA
                x = s_TargetsC_3200K_xy(color, 0)
                y = s_TargetsC_3200K_xy(color, 1)

            Case ClarityLibrary.eDISPLAYPROFILE.dpSTUDIO_MONITOR
                x = s_TargetsD_Rec709_xy(color, 0)
                y = s_TargetsD_Rec709_xy(color, 1)

            ' Any profile not listed above, including new enum values, raises here rather than
            ' returning default coordinates.
            Case Else
                Throw New Exception("Unknown profile = " & profile.ToString)

        End Select

    End Sub

#End Region

#Region " Constructor "

    ''' <summary>
    ''' InitCCA runs first so the CCA gains are 1 before the display is created; MakeClarityDisplay
    ''' is safe here because ConnectionIsOpen returns False while m_Display is still Nothing.
    ''' </summary>
    Public Sub New()
        Me.InitCCA()
        MakeClarityDisplay()
    End Sub

    ''' <summary>
    ''' The wall is stored before MakeZenrazoDisplay runs, because the ZenrazoDisplay is
    ''' constructed with m_Wall.
    ''' </summary>
    Public Sub New(ByVal myWall As Wall)
        ' The CCA table is initialized first, as in the parameterless constructor.
        Me.InitCCA()
        Me.m_Wall = myWall
        MakeZenrazoDisplay()
    End Sub

    ' All of the methods, properties, events and fields now call the 
    ' encapsulated display object.
    ' Note: If we subclass from the encapsulated object, then we will have
    ' to override each of these methods, properties, events and fields and
    ' call the encapsulated object if we wish to use them.

#End Region

#Region " Interface Properties "

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides Property Address() As String
        Get
            ' Like every delegating member below except ConnectionIsOpen, this dereferences
            ' m_Display without a Nothing check.
            Return m_Display.Address
        End Get
        Set(ByVal Value As String)
            m_Display.Address = Value
        End Set
    End Property

    Public Overrides Property CalibrationType() As CalibrationType
        Get
            Return m_Display.CalibrationType
        End Get
        Set(ByVal value As CalibrationType)
            m_Display.CalibrationType = value
        End Set
    End Property

    Public Overrides ReadOnly Property DefaultAddress() As String
        Get
            Return m_Display.DefaultAddress
        End Get
    End Property

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides ReadOnly Property IsTypeClarity() As Boolean
        Get
            Return m_Display.IsTypeClarity
        End Get
    End Property

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides ReadOnly Property IsTypeZenrazo() As Boolean
        Get
            Return m_Display.IsTypeZenrazo()
        End Get
    End Property

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides ReadOnly Property IsTypeMosaic() As Boolean
        Get
            ' Answered here rather than by the inner display, so a held display never reports
            ' itself as a mosaic through this wrapper.
            Return False
        End Get
    End Property

#End Region

#Region " Interface Methods "

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function ValidDisplayID(ByRef sDisplayID As String) As Boolean
        Return m_Display.ValidDisplayID(sDisplayID)
    End Function

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides ReadOnly Property LastID() As String
        Get
            Return m_Display.LastID
        End Get
    End Property

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides ReadOnly Property ConnectionIsOpenViaTCP() As Boolean
        Get
            Return m_Display.ConnectionIsOpenViaTCP
        End Get
    End Property

    Public Overrides Sub ConnectionClose()
        m_Display.ConnectionClose()
    End Sub

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides Property Log() As IOLog
        Get
            Return m_Display.Log
        End Get
        Set(ByVal value As IOLog)
            m_Display.Log = value
        End Set
    End Property

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides Sub Reset()
        m_Display.Reset()
    End Sub

    ''' <summary>Interface Property, should be overridden in Display type.</summary>
    Public Overrides Function OnAndWarmedUp(Optional ByVal nMinutesRequiredOn As Integer = 5) As Boolean
        Return m_Display.OnAndWarmedUp(nMinutesRequiredOn)
    End Function

    Public Overrides Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
        Return m_Display.OpenSerialPort(iPort, iBaud)
    End Function

    Public Overrides Function OpenTCP(ByVal sIP As String, ByVal iPort As Integer) As Boolean
        Return m_Display.OpenTCP(sIP, iPort)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function Ping() As Boolean
        Return m_Display.Ping()
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SetCCAEnable(ByVal bEnable As Boolean)
        m_Display.SetCCAEnable(bEnable)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetCCAEnabled() As Boolean
        Return m_Display.GetCCAEnabled()
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SetCSCEnable(ByVal bEnable As Boolean)
        m_Display.SetCSCEnable(bEnable)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetCSCEnabled() As Boolean
        Return m_Display.GetCSCEnabled()
    End Function

    Public Overrides Sub CCADownload3021(ByVal Data() As Integer)
        m_Display.CCADownload3021(Data)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub CCADownload(ByVal Data() As Integer)
        m_Display.CCADownload(Data)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetCCA(ByRef CCA() As Single, Optional ByVal WhichCCA As Integer = 1) As Boolean
        Return m_Display.GetCCA(CCA, WhichCCA)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub Pattern(ByVal pattern As Display.ePatterns)
        m_Display.Pattern(pattern)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub RGBPattern(ByVal iRed As Integer, ByVal iGreen As Integer, ByVal iBlue As Integer)
        m_Display.RGBPattern(iRed, iGreen, iBlue)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SetWhitePeakingLevel(ByVal iWP As Integer)
        m_Display.SetWhitePeakingLevel(iWP)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SetUniformityCorrectionEnable(ByVal bEnable As Boolean)
        m_Display.SetUniformityCorrectionEnable(bEnable)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetUniformityCorrectionEnabled() As Boolean
        Return m_Display.GetUniformityCorrectionEnabled
    End Function


    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SetWhiteBoostEnable(ByVal bEnable As Boolean)
        m_Display.SetWhiteBoostEnable(bEnable)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetWhiteBoostEnabled() As Boolean
        Return m_Display.GetWhiteBoostEnabled()
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function DisableCCAandCSC(ByVal myWall As Wall) As Boolean
        Return m_Display.DisableCCAandCSC(myWall)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function EnableCCA(ByVal myWall As Wall) As Boolean
        Return m_Display.EnableCCA(myWall)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function DisableCSC(ByVal myWall As Wall) As Boolean
        Return m_Display.DisableCSC(myWall)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function EnableCSC(ByVal myWall As Wall) As Boolean
        Return m_Display.EnableCSC(myWall)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub EnableCCAandCSC(ByVal myWall As Wall)
        m_Display.EnableCCAandCSC(myWall)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub SecondaryColorBoost(ByVal bEnable As Boolean)
        m_Display.SecondaryColorBoost(bEnable)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub IndexSet(ByVal iIdx As Integer)
        m_Display.IndexSet(iIdx)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetColorTarget(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
        Return m_Display.GetColorTarget(whichColor, aGainXY)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function SetColorTarget(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
        Return m_Display.SetColorTarget(whichColor, aGainXY)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetColorOffset(ByVal whichColor As eCOLORTARGET, ByRef aGainXY() As Single) As Boolean
        Return m_Display.GetColorOffset(whichColor, aGainXY)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function SetColorOffset(ByVal whichColor As eCOLORTARGET, ByVal aGainXY() As Single) As Boolean
        Return m_Display.SetColorOffset(whichColor, aGainXY)
    End Function

    Public Overrides Function QueryAndSetCalibrationType() As CalibrationType
        Return m_Display.QueryAndSetCalibrationType()
    End Function

    Public Overrides Function GetCalData(ByRef CalMatrices As CalMatrixSet) As CalibrationType
        Return m_Display.GetCalData(CalMatrices)
    End Function

    Public Overrides Function SaveCalData(ByVal CalMatrices As CalMatrixSet) As Boolean
        Return m_Display.SaveCalData(CalMatrices)
    End Function

    ''' <summary>
    ''' Switch CSB mirror in from sensor to measure or out to project/view.
    ''' </summary>
    ''' <param name="actuate">The mirror is switched in if True, switched out if False.</param>
    ''' <returns>True if successful, False if not.</returns>
    Public Overrides Function CSBMirrorActuate(ByVal actuate As Boolean) As Boolean
        Return m_Display.CSBMirrorActuate(actuate)
    End Function

    ''' <summary>
    ''' Begin start CSB measurment.
    ''' </summary>
    ''' <param name="bDontActuate">Prevents actuation if set to True until call with False is made.</param>
    ''' <returns>True if successful, False if not.</returns>
    Public Overrides Function CSBMeasureBegin(Optional ByVal colorBits As Integer = 1, Optional ByVal bDontActuate As Boolean = False) As Boolean
        Return m_Display.CSBMeasureBegin(colorBits, bDontActuate)
    End Function

    Public Overrides Function CSBMeasureCancel() As Boolean
        Return m_Display.CSBMeasureCancel()
    End Function

    Public Overrides Function CSBMeasureGetResultFreqArray(ByRef FreqCounts() As Integer, Optional ByVal colorBits As Integer = 0) As Boolean
        Return m_Display.CSBMeasureGetResultFreqArray(FreqCounts, colorBits)
    End Function

    Public Overrides Function CSBMeasureGetOneResultFreq(ByRef Freqs As ColorSpace.TypeFrequency) As Boolean
        Return m_Display.CSBMeasureGetOneResultFreq(Freqs)
    End Function

    Public Overrides Function CSBMeasureFreq(ByRef Freqs As ColorSpace.TypeFrequency, Optional ByVal bDontActuate As Boolean = False) As Boolean
        Return m_Display.CSBMeasureFreq(Freqs, bDontActuate)
    End Function

    Public Overrides Function MeasureCSBColors(ByVal IsRefColorMeas As Boolean, ByVal Colorlist() As ePatterns, ByVal WhichColorIndices() As Integer) As ColorSpace.FullYxySet
        Return m_Display.MeasureCSBColors(IsRefColorMeas, Colorlist, WhichColorIndices)
    End Function

    Public Overrides Function GetCSBFirmwareRevision() As Integer
        Return m_Display.GetCSBFirmwareRevision()
    End Function

    ' RS-232 setup interface

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Property IODelayMs() As Integer
        Get
            Return m_Display.IODelayMs
        End Get
        Set(ByVal Value As Integer)
            m_Display.IODelayMs = Value
        End Set
    End Property

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Sub WriteLine(ByVal sLine As String)
        m_Display.WriteLine(sLine)
    End Sub

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function ReadLine() As String
        Return m_Display.ReadLine()
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function ReadReply() As String
        Return m_Display.ReadReply()
    End Function

    ' Common displays S/W level remote access

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetPropertyString(ByVal sProperty As String) As String
        Return m_Display.GetPropertyString(sProperty)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function SetPropertyString(ByVal sProperty As String, ByVal sValue As String) As String
        Return m_Display.SetPropertyString(sProperty, sValue)
    End Function

    ' Common displays H/W level remote access

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetField(ByVal sFieldName As String) As String
        Return m_Display.GetField(sFieldName)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function SetField(ByVal sFieldName As String, ByVal sFieldValue As String) As String
        Return m_Display.SetField(sFieldName, sFieldValue)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function IsValidFieldValue(ByVal sFieldValue As String) As Boolean
        Return m_Display.IsValidFieldValue(sFieldValue)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function ListGet(ByVal sList As String, Optional ByVal sTarget As String = "") As String
        Return m_Display.ListGet(sList, sTarget)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function ListSet(ByVal sList As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
        Return m_Display.ListSet(sList, sTarget, sValue)
    End Function

    Public Overrides Function Send(ByVal sCmd As String) As String
        Return m_Display.Send(sCmd)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function RemoteKEYsend(ByVal KEY As String) As String
        Return m_Display.RemoteKEYsend(KEY)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function BulkGet(ByVal ParamArray fields() As String) As String()
        Return m_Display.BulkGet(fields)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function BulkSet(ByVal ParamArray fieldsAndValues() As String) As Boolean
        Return m_Display.BulkSet(fieldsAndValues)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function BulkConfirm(ByVal ParamArray fieldsAndValues() As String) As Boolean
        Return m_Display.BulkConfirm(fieldsAndValues)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function GetDisplayProfile(ByRef sValue As String) As eDISPLAYPROFILE
        Return m_Display.GetDisplayProfile(sValue)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function SetDisplayProfile(ByVal profile As eDISPLAYPROFILE) As Boolean
        Return m_Display.SetDisplayProfile(profile)
    End Function

    ''' <summary>Interface Function, should be overridden in Display type.</summary>
    Public Overrides Function DisplayProfileAction(ByVal action As eDISPLAYPROFILEACTION) As Boolean
        Return m_Display.DisplayProfileAction(action)
    End Function

#End Region


#Region " Other properties/methods that need to be implemented in the interface. "

    ''' <summary>
    ''' Checks m_Display for Nothing before delegating; MakeClarityDisplay and MakeZenrazoDisplay
    ''' rely on this to run during construction, when no display exists yet.
    ''' </summary>
    Public Overrides ReadOnly Property ConnectionIsOpen() As Boolean
        Get
            If m_Display Is Nothing Then
                Return False
            Else
                Return Me.m_Display.ConnectionIsOpen
            End If
        End Get
    End Property


    ''' <summary>Low-level byte I/O, should be overridden in Display type.</summary>
    Public Overrides Function i2cRead(ByVal wDevID As UInt16, ByVal nBytes As Integer) As Byte()
        Return Me.m_Display.i2cRead(wDevID, nBytes)
    End Function

    ''' <summary>Low-level byte I/O, should be overridden in Display type.</summary>
    Public Overrides Function i2cWrite(ByVal wDevID As UInt16, ByVal nBytes As Integer, ByVal abData() As Byte) As Boolean

        ' Any exception from the inner write or the copy drops to ErrorHandler. The call then returns
        ' False with LastI2CwriteLen set to zero.
        On Error GoTo ErrorHandler

        ' On success the length and the first nBytes of abData are recorded in LastI2CwriteLen and
        ' LastI2CwriteBytes, then the method returns before the handler.
        If Me.m_Display.i2cWrite(wDevID, nBytes, abData) Then
            Me.LastI2CwriteLen = nBytes
            Array.Copy(abData, Me.LastI2CwriteBytes, nBytes)
            Return True
        End If

' Reached both by a raised error and by falling through when the inner write returns False, since
' no exit precedes the label; either way the recorded length becomes zero.
ErrorHandler:
        ' If it returns an error the set the LastI2CwriteLen to zero.
        Me.LastI2CwriteLen = 0
        Return False
    End Function

#End Region


#Region " Display Encapsulation (SetDisplayTypeClarity, SetDisplayTypeZenrazo) "

    ''' <summary>
    ''' Exposes the inner display itself, so callers can reach members of the concrete
    ''' ClarityDisplay or ZenrazoDisplay that this wrapper does not override.
    ''' </summary>
    Public ReadOnly Property Display() As Display
        Get
            Return Me.m_Display
        End Get
    End Property

    ''' <summary>
    ''' Ensures m_Display is a ClarityDisplay, creating one when it is Nothing or of another type
    ''' and leaving an existing ClarityDisplay, with its connection, untouched.
    ''' </summary>
    Public Sub SetDisplayTypeClarity()

        ' Errors are reported through ErrorReport, as in the Zenrazo variant below.
        On Error GoTo err_handler

        If Me.m_Display Is Nothing Then
            MakeClarityDisplay()
            GoTo exit_sub
        End If

        ' Already a ClarityDisplay: returning here keeps its open connection instead of closing
        ' and rebuilding it.
        If TypeOf Me.m_Display Is ClarityDisplay Then Exit Sub

        MakeClarityDisplay()

exit_sub:
        Exit Sub

err_handler:
        ErrorReport.ReportErr(Err.Number, "LEDdisplay3021.SetDisplayTypeClarity", Err.Description)
    End Sub

    ''' <summary>
    ''' Mirrors SetDisplayTypeClarity for ZenrazoDisplay; a new ZenrazoDisplay is built with the
    ''' m_Wall held at that moment.
    ''' </summary>
    Public Sub SetDisplayTypeZenrazo()

        On Error GoTo err_handler

        If Me.m_Display Is Nothing Then
            MakeZenrazoDisplay()
            Exit Sub
        End If

        ' An existing ZenrazoDisplay is kept as is, so it keeps the wall it was constructed with.
        If TypeOf Me.m_Display Is ZenrazoDisplay Then Exit Sub

        MakeZenrazoDisplay()
        Exit Sub

err_handler:
        ErrorReport.ReportErr(Err.Number, "LEDdisplay3021.SetDisplayTypeZenrazo", Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Closes the current connection, if one is open, before replacing the display, so the old
    ''' display is not left holding an open port or socket.
    ''' </summary>
    Protected Overridable Sub MakeClarityDisplay()
        If Me.ConnectionIsOpen Then Me.m_Display.ConnectionClose()
        Me.m_Display = New ClarityDisplay
    End Sub

    ''' <summary>
    ''' Same replacement sequence as MakeClarityDisplay, passing m_Wall to the new ZenrazoDisplay.
    ''' </summary>
    Protected Overridable Sub MakeZenrazoDisplay()
        If Me.ConnectionIsOpen Then Me.m_Display.ConnectionClose()
        Me.m_Display = New ZenrazoDisplay(Me.m_Wall)
    End Sub

    ''' <summary>
    ''' Unlike MakeClarityDisplay and MakeZenrazoDisplay, this does not close the connection of
    ''' the display being replaced.
    ''' </summary>
    Public Sub TakeOverDisplay(ByVal newDisplay As Display)

        ' The type checks use TypeOf, so classes derived from ClarityDisplay or ZenrazoDisplay are
        ' accepted as well.
        On Error GoTo err_handler

        ' Only if it is passed a non-nothing value then 
        ' will m_Display be replaced with newDisplay.
        If newDisplay Is Nothing Then Exit Sub
        ' Only ClarityDisplay and ZenrazoDisplay are taken over. Anything else leaves
        ' m_Display unchanged without any error.
        If Not ((TypeOf newDisplay Is ClarityDisplay) Or (TypeOf newDisplay Is ZenrazoDisplay)) Then Exit Sub

        Me.m_Display = newDisplay
        Exit Sub

err_handler:
        ErrorReport.ReportErr(Err.Number, "TakeOverDisplay", Err.Description)
        Exit Sub
    End Sub

#End Region

#Region " 3021 Stuff "

    ''' <summary>
    ''' Sentinel held by the status and reply byte fields until a successful read fills them.
    ''' Properties that decode them still compute a number from 255: DAC reads 65535 and X reads
    ''' 65535 / 32768, about 2.0, before any read.
    ''' </summary>
    Public Const INVALID As Byte = 255

    ' Used by GetXYZ and GetInternalMeasuredColor
    Public SystemStatusMSB As Byte = INVALID
    ''' <summary>
    ''' Both status bytes start at INVALID, so CalUnlocked returns False until a reply has been
    ''' parsed.
    ''' </summary>
    Public SystemStatusLSB As Byte = INVALID
    Public DSPstatusB0 As Byte = INVALID
    Public DSPstatusB1 As Byte = INVALID
    Public DSPstatusB2 As Byte = INVALID

    ''' <summary>
    ''' Firmware version bytes filled by GetDSPSoftwareVersion and GetARMSoftwareVersions and packed
    ''' by the Version properties through BytesToDWord; they start at zero rather than INVALID.
    ''' </summary>
    Public verDSPmaj As Byte
    Public verDSPmin As Byte
    Public verDSPpatch As Byte
    Public verARMmaj As Byte
    Public verARMmin As Byte
    Public verARMpatch1 As Byte
    Public verARMpatch2 As Byte
    Public verAPImaj As Byte
    Public verAPImin As Byte
    Public verAPIpatch1 As Byte
    Public verAPIpatch2 As Byte

    ''' <summary>
    ''' OEM version bytes arrive in bytes 10 to 13 of the GetARMSoftwareVersions reply.
    ''' </summary>
    Public verOEMb1 As Byte
    Public verOEMb2 As Byte
    Public verOEMb3 As Byte
    Public verOEMb4 As Byte

    ''' <summary>
    ''' Copy of the most recent successful i2cWrite payload (16 bytes, indexes 0 to 15) and its
    ''' length; the length is zeroed when a write fails.
    ''' </summary>
    Public LastI2CwriteBytes(15) As Byte
    Public LastI2CwriteLen As Integer

    ''' <summary>
    ''' Decoded by GetBrilliantColorLook from bit 7 (enable) and the low five bits (look) of its
    ''' reply byte.
    ''' </summary>
    Public bcEnable As Boolean
    Public bcLook As Byte

    ''' <summary>
    ''' Raw reply bytes of GetDACReading and GetLEDTemp, combined MSB-first by the DAC and TEMP
    ''' properties.
    ''' </summary>
    Public dacMSB As Byte = INVALID
    Public dacLSB As Byte = INVALID
    Public TempMSB As Byte = INVALID
    Public TempLSB As Byte = INVALID

    ''' <summary>
    ''' Filled by GetDACSetting and combined by the DACSetting property.
    ''' </summary>
    Public dacSettingMSB As Byte = INVALID
    Public dacSettingLSB As Byte = INVALID

    ''' <summary>
    ''' LED gain reply bytes from GetLEDGain, and the desired duty-cycle bytes from the first half
    ''' of GetSequenceDutyCycles.
    ''' </summary>
    Public LEDgainMSB As Byte = INVALID
    Public LEDgainLSB As Byte = INVALID
    Public dutyDesiredRedMSB As Byte = INVALID
    Public dutyDesiredRedLSB As Byte = INVALID
    Public dutyDesiredGreenMSB As Byte = INVALID
    Public dutyDesiredGreenLSB As Byte = INVALID
    Public dutyDesiredBlueMSB As Byte = INVALID
    Public dutyDesiredBlueLSB As Byte = INVALID

    ''' <summary>
    ''' Actual duty-cycle bytes from the second request in GetSequenceDutyCycles, decoded by the
    ''' DutyActual properties as whole percent plus a 1/256 fraction.
    ''' </summary>
    Public dutyActualRedMSB As Byte = INVALID
    Public dutyActualRedLSB As Byte = INVALID
    Public dutyActualGreenMSB As Byte = INVALID
    Public dutyActualGreenLSB As Byte = INVALID
    Public dutyActualBlueMSB As Byte = INVALID
    Public dutyActualBlueLSB As Byte = INVALID

    ''' <summary>
    ''' Raw measured color bytes from GetInternalMeasuredColor, combined into 16-bit counts by
    ''' MeasuredRed, MeasuredGreen and MeasuredBlue.
    ''' </summary>
    Public redMSB As Byte = INVALID
    Public redLSB As Byte = INVALID
    Public greenMSB As Byte = INVALID
    Public greenLSB As Byte = INVALID
    Public blueMSB As Byte = INVALID
    Public blueLSB As Byte = INVALID

    ''' <summary>
    ''' X, Y and Z reply bytes from GetXYZ, decoded as unsigned values with 15 fraction bits by the
    ''' X, Y and Z properties.
    ''' </summary>
    Public X_MSB As Byte = INVALID
    Public X_LSB As Byte = INVALID
    Public Y_MSB As Byte = INVALID
    Public Y_LSB As Byte = INVALID
    Public Z_MSB As Byte = INVALID
    Public Z_LSB As Byte = INVALID

    ''' <summary>
    ''' Returns every cached reply byte to its starting value (INVALID for status and reply fields,
    ''' zero for versions and the last write record) and turns averaging on with cleared totals;
    ''' bcEnable and bcLook are left as they are.
    ''' </summary>
    Public Sub ResetDSPCalValues()
        ' Used by GetXYZ and GetInternalMeasuredColor
        Me.SystemStatusMSB = INVALID
        Me.SystemStatusLSB = INVALID
        Me.DSPstatusB0 = INVALID
        Me.DSPstatusB1 = INVALID
        Me.DSPstatusB2 = INVALID

        ' Version bytes go to zero rather than INVALID, matching their declarations, so VersionDSP
        ' and the others read 0 after a reset.
        Me.verDSPmaj = 0
        Me.verDSPmin = 0
        Me.verDSPpatch = 0
        Me.verARMmaj = 0
        Me.verARMmin = 0
        Me.verARMpatch1 = 0
        Me.verARMpatch2 = 0
        Me.verAPImaj = 0
        Me.verAPImin = 0
        Me.verAPIpatch1 = 0
        Me.verAPIpatch2 = 0
        Me.verOEMb1 = 0
        Me.verOEMb2 = 0
        Me.verOEMb3 = 0
        Me.verOEMb4 = 0

        ' GetUpperBound keeps the loop tied to the declared size of LastI2CwriteBytes, so resizing
        ' the array needs no change here.
        Dim i As Integer

        For i = 0 To Me.LastI2CwriteBytes.GetUpperBound(0)
            Me.LastI2CwriteBytes(i) = 0
        Next
        Me.LastI2CwriteLen = 0

        Me.dacMSB = INVALID
        Me.dacLSB = INVALID
        Me.TempMSB = INVALID
        Me.TempLSB = INVALID
        Me.dacSettingMSB = INVALID
        Me.dacSettingLSB = INVALID
        Me.dutyDesiredRedMSB = INVALID
        Me.dutyDesiredRedLSB = INVALID
        Me.dutyDesiredGreenMSB = INVALID
        Me.dutyDesiredGreenLSB = INVALID
        Me.dutyDesiredBlueMSB = INVALID
        Me.dutyDesiredBlueLSB = INVALID
        Me.dutyActualRedMSB = INVALID
        Me.dutyActualRedLSB = INVALID
        Me.dutyActualGreenMSB = INVALID
        Me.dutyActualGreenLSB = INVALID
        Me.dutyActualBlueMSB = INVALID
        Me.dutyActualBlueLSB = INVALID

        Me.redMSB = INVALID
        Me.redLSB = INVALID
        Me.greenMSB = INVALID
        Me.greenLSB = INVALID
        Me.blueMSB = INVALID
        Me.blueLSB = INVALID

        Me.X_MSB = INVALID
        Me.X_LSB = INVALID
        Me.Y_MSB = INVALID
        Me.Y_LSB = INVALID
        Me.Z_MSB = INVALID
        Me.Z_LSB = INVALID
        Me.LEDgainMSB = INVALID
        Me.LEDgainLSB = INVALID

        ' Averaging is switched on here, unlike at construction, so measurements taken after a
        ' reset are summed by GetInternalMeasuredColor.
        Me.m_bAveraging = True
        Me.m_nAvgCounter = 0
        Me.m_lRedTotal = 0
        Me.m_lGreenTotal = 0
        Me.m_lBlueTotal = 0

    End Sub

    ''' <summary>
    ''' True for 0 to 6 inclusive; -1 (INVALID) and 7 fail.
    ''' </summary>
    Public Shared Function ValidCCAindex(ByVal i As Integer) As Boolean
        Return ((i >= CCAindex.FIRST) And (i <= CCAindex.LAST))
    End Function

    ''' <summary>
    ''' Writes to the dtDLP device, either the first nBytes of abData or, when nOffset is positive,
    ''' a copy of the nBytes starting at nOffset. With nOffset = 3 and nBytes = 4, bytes 3 to 6 are
    ''' copied into a new 4-byte array and sent.
    ''' </summary>
    Public Function i2cWriteDLP(ByVal nBytes As Integer, _
        ByVal abData() As Byte, _
        Optional ByVal nOffset As Integer = 0) As Boolean

        On Error GoTo err_handler

        ' A zero or negative offset skips the copy and passes abData straight through with nBytes.
        If nOffset > 0 Then
            Dim abDLP(nBytes - 1) As Byte
            Array.Copy(abData, nOffset, abDLP, 0, nBytes)
            Return i2cWrite(dtDLP, nBytes, abDLP)

        Else
            Return i2cWrite(dtDLP, nBytes, abData)
        End If

err_handler:
        Return False

    End Function

    ''' <summary>
    ''' Reads one color's desired target from the device, stores it in CCA(i) and returns it as
    ''' strings. Returns False without touching the outputs when the connection is closed, the index
    ''' is out of range, the reply is short, or cmderr is set.
    ''' </summary>
    Public Function GetCCAdesired(ByVal i As Integer, _
        ByRef sx As String, ByRef sy As String, ByRef sGain As String) As Boolean

        On Error GoTo err_handler

        ' Check that the i index is within the valid range of color indexes.
        If Me.ConnectionIsOpen And ValidCCAindex(i) Then
            ' Nine-byte request (indexes 0 to 8): two command bytes, the color index in byte 2,
            ' and the remaining bytes left at zero.
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HCB
            abReq(2) = CByte(i)

            Me.LogMark("GetCCAdesired")

            ' Each exchange is a write followed by a separate read of the reply; the read length
            ' must match exactly or the reply is ignored.
            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 8
                Dim ab() As Byte = i2cRead(dtDLP, nBytes)

                ' Reply layout: status MSB and LSB, then gain, x and y, each as an MSB/LSB pair.
                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    If UpdateSystemStatus(ab(0), ab(1)) Then
                        Dim gainMSB As Byte = ab(2)
                        Dim gainLSB As Byte = ab(3)
                        Dim xMSB As Byte = ab(4)
                        Dim xLSB As Byte = ab(5)
                        Dim yMSB As Byte = ab(6)
                        Dim yLSB As Byte = ab(7)

                        ' Each pair is an unsigned 16-bit value with 15 fraction bits: &H8000
                        ' divided by 32768 gives 1.0, and &H4000 gives 0.5, so gain can reach just
                        ' under 2.0.
                        Dim gainFixed15 As UShort = (CUShort(gainMSB) << 8) + gainLSB
                        Dim xFixed15 As UShort = xMSB
                        xFixed15 = (xFixed15 << 8) + xLSB
                        Dim yFixed15 As UShort = (CUShort(yMSB) << 8) + yLSB
                        Dim gain As Double = gainFixed15 / 32768
                        Dim x As Double = xFixed15 / 32768
                        Dim y As Double = yFixed15 / 32768

                        ' Save the values in the local entry and return.
                        With Me.CCA(i)
                            .x = x
                            .y = y
                            .gain = gain
                        End With

                        ' ToString uses the current culture, so callers that pass these strings
                        ' back to SetCCAdesired parse them with the same culture through CDbl.
                        sx = x.ToString
                        sy = y.ToString
                        sGain = gain.ToString

                        Return True
                    End If
                End If
            End If
        End If

err_handler:
        Return False
    End Function

    ''' <summary>
    ''' Parses and range-checks x, y and gain, stores them in CCA(i), then sends them either as a
    ''' raw I2C frame (bUseI2ClistCmd) or through SetColorTarget. The table is updated even when the
    ''' connection is closed, in which case the result is False.
    ''' </summary>
    Public Function SetCCAdesired( _
        ByVal i As Integer, _
        ByVal sx As String, ByVal sy As String, ByVal sGain As String, _
        ByVal bUseI2ClistCmd As Boolean, Optional ByVal bQuick As Boolean = False) As Boolean

        ' A string that CDbl cannot parse raises an error that lands at err_handler, so the call
        ' returns False before anything is stored.
        On Error GoTo err_handler

        Dim x As Double = CDbl(sx)
        Dim y As Double = CDbl(sy)
        Dim gain As Double = CDbl(sGain)

        ' Perform range validation first.
        If (x <= 0) Or (x > 1) Then Return False
        ' Accepted ranges: x and y in (0, 1], gain in (0, 2). For example 0.313, 0.329, 1.0
        ' passes, while a gain of 2 or a y of 0 returns False.
        If (y <= 0) Or (y > 1) Then Return False
        If (gain <= 0) Or (gain >= 2) Then Return False

        ' OK, save the values in the table.

        With Me.CCA(i)
            .x = x
            .y = y
            .gain = gain
        End With

        ' Check that the i index is within the valid range.
        If Me.ConnectionIsOpen And ValidCCAindex(i) Then
            ' The mark is written to the display's IOLog, if one is set, before the I2C exchange
            ' so the log groups the following traffic under this name.
            Me.LogMark("SetCCAdesired")

            ' OK, well now let's convert to Fixed15, and send.

            If bUseI2ClistCmd Then
                ' Values are converted to fixed point and split MSB-first into bytes 3 to 8, with
                ' the color index in byte 2, matching the reply layout decoded by GetCCAdesired.
                Dim gainFixed15 As UShort = MathFunctions.dblToFixed15(gain)
                Dim xFixed15 As UShort = MathFunctions.dblToFixed15(x)
                Dim yFixed15 As UShort = MathFunctions.dblToFixed15(y)

                Dim NewCCA(8) As Byte
                NewCCA(0) = &H5E
                NewCCA(1) = &H1E
                NewCCA(2) = CByte(i)
                NewCCA(3) = MathFunctions.MSB(gainFixed15)
                NewCCA(4) = MathFunctions.LSB(gainFixed15)
                NewCCA(5) = MathFunctions.MSB(xFixed15)
                NewCCA(6) = MathFunctions.LSB(xFixed15)
                NewCCA(7) = MathFunctions.MSB(yFixed15)
                NewCCA(8) = MathFunctions.LSB(yFixed15)

                If Me.i2cWrite(dtDLP, NewCCA.Length, NewCCA) Then
                    ' bQuick skips reading the reply, so the stored system status is not refreshed
                    ' and cmderr is not checked for this write.
                    If bQuick Then Return True

                    ' The two-byte reply holds only the system status; the result is False when
                    ' its cmderr bit is set.
                    Dim nBytes As Integer = 2
                    Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                    If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                        Return UpdateSystemStatus(ab(0), ab(1))
                    End If
                End If

            Else
                ' The CCA index is cast directly to eCOLORTARGET and the values are packed as
                ' gain, x, y in that order for SetColorTarget.
                Dim whichColor As eCOLORTARGET = CType(i, eCOLORTARGET)
                Dim aGainXY(2) As Single
                aGainXY(0) = CSng(gain)
                aGainXY(1) = CSng(x)
                aGainXY(2) = CSng(y)
                Return SetColorTarget(whichColor, aGainXY)
            End If

        End If

err_handler:
        Return False

    End Function

    ''' <summary>
    ''' Offset counterpart of GetCCAdesired: same request shape with a different command byte,
    ''' results stored in the offset fields of CCA(i).
    ''' </summary>
    Public Function GetCCAoffset(ByVal i As Integer, _
        ByRef sx As String, ByRef sy As String, ByRef sGain As String) As Boolean

        On Error GoTo err_handler

        ' Check that the i index is within the valid range of color indexes.
        If Me.ConnectionIsOpen And ValidCCAindex(i) Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HAF
            abReq(2) = CByte(i)

            Me.LogMark("GetCCAoffset")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 8
                Dim ab() As Byte = i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    If UpdateSystemStatus(ab(0), ab(1)) Then
                        Dim gainMSB As Byte = ab(2)
                        Dim gainLSB As Byte = ab(3)
                        Dim xMSB As Byte = ab(4)
                        Dim xLSB As Byte = ab(5)
                        Dim yMSB As Byte = ab(6)
                        Dim yLSB As Byte = ab(7)

                        ' Gain is decoded unsigned as in GetCCAdesired, but x and y are built in
                        ' Short variables so their offsets are treated as signed values.
                        Dim gainFixed15 As UShort = (CUShort(gainMSB) << 8) + gainLSB
                        Dim xFixed15 As Short = xMSB
                        xFixed15 = (xFixed15 << 8) + xLSB
                        Dim yFixed15 As Short = (CShort(yMSB) << 8) + yLSB
                        Dim gain As Double = gainFixed15 / 32768
                        ' Dividing by 32768 scales the signed 15-fraction-bit values: 16384 gives
                        ' 0.5 and -16384 gives -0.5.
                        Dim x As Double = xFixed15 / 32768
                        Dim y As Double = yFixed15 / 32768

                        ' Save the values in the local entry and return.
                        With Me.CCA(i)
                            .offset_x = x
                            .offset_y = y
                            .offset_gain = gain
                        End With

                        sx = x.ToString
                        sy = y.ToString
                        sGain = gain.ToString

                        Return True
                    End If
                End If
            End If
        End If

err_handler:
        Return False
    End Function


    ''' <summary>
    ''' Offset counterpart of SetCCAdesired: x and y may be negative and are sent as signed
    ''' fixed-point values; there is no bQuick option, so the status reply is always read on the I2C
    ''' path.
    ''' </summary>
    Public Function SetCCAoffset( _
        ByVal i As Integer, _
        ByVal sx As String, ByVal sy As String, ByVal sGain As String, _
        ByVal bUseI2ClistCmd As Boolean) As Boolean

        On Error GoTo err_handler

        ' As in SetCCAdesired, an unparseable string sends control to err_handler and returns
        ' False.
        Dim x As Double = CDbl(sx)
        Dim y As Double = CDbl(sy)
        Dim gain As Double = CDbl(sGain)

        ' Perform range validation first.
        If (x <= -1) Or (x >= 1) Then Return False
        ' Offsets must lie strictly inside (-1, 1) and gain inside (0, 2); x = -0.02 passes, while
        ' x = -1 or x = 1 returns False.
        If (y <= -1) Or (y >= 1) Then Return False
        If (gain <= 0) Or (gain >= 2) Then Return False

        ' OK, save the values in the table.

        With Me.CCA(i)
            .offset_x = x
            .offset_y = y
            .offset_gain = gain
        End With

        ' Check that the i index is within the valid range.
        If Me.ConnectionIsOpen And ValidCCAindex(i) Then
            Me.LogMark("SetCCAoffset")

            ' OK, well now let's convert to Fixed15, and send.

            If bUseI2ClistCmd Then
                ' The signed conversion and the MSBsigned/LSBsigned helpers carry the sign of x
                ' and y into bytes 5 to 8.
                Dim gainFixed15 As UShort = MathFunctions.dblToFixed15(gain)
                Dim xFixed15 As Short = MathFunctions.dblToFixed15signed(x)
                Dim yFixed15 As Short = MathFunctions.dblToFixed15signed(y)

                Dim NewCCA(8) As Byte
                NewCCA(0) = &H5E
                NewCCA(1) = &H1F
                NewCCA(2) = CByte(i)
                NewCCA(3) = MathFunctions.MSB(gainFixed15)
                NewCCA(4) = MathFunctions.LSB(gainFixed15)
                NewCCA(5) = MathFunctions.MSBsigned(xFixed15)
                NewCCA(6) = MathFunctions.LSBsigned(xFixed15)
                NewCCA(7) = MathFunctions.MSBsigned(yFixed15)
                NewCCA(8) = MathFunctions.LSBsigned(yFixed15)

                If Me.i2cWrite(dtDLP, NewCCA.Length, NewCCA) Then
                    Dim nBytes As Integer = 2
                    Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                    If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                        Return UpdateSystemStatus(ab(0), ab(1))
                    End If
                End If

            Else
                ' When not using the raw frame, the offsets go through SetColorOffset with the
                ' same gain, x, y order as SetColorTarget.
                Dim whichColor As eCOLORTARGET = CType(i, eCOLORTARGET)
                Dim aGainXY(2) As Single
                aGainXY(0) = CSng(gain)
                aGainXY(1) = CSng(x)
                aGainXY(2) = CSng(y)
                Return SetColorOffset(whichColor, aGainXY)
            End If

        End If


err_handler:
        Return False

    End Function

    ''' <summary>
    ''' Sends a function selector in the last byte of a nine-byte frame; values outside 0 to 2 or a
    ''' closed connection return False without writing. No error handler is present, so a raised
    ''' error reaches the caller.
    ''' </summary>
    Public Function SetCCAfunction(ByVal nFunc As Integer) As Boolean

        If Me.ConnectionIsOpen And (nFunc >= 0) And (nFunc <= 2) Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H27

            ' Bytes 2 to 7 stay zero; only byte 8 carries the selector.
            abReq(8) = CByte(nFunc)

            Me.LogMark("SetCCAfunction")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Clears the running sums and count but leaves m_bAveraging as it is.
    ''' </summary>
    Public Sub ResetAverageCounters()
        Me.m_nAvgCounter = 0
        Me.m_lRedTotal = 0
        Me.m_lGreenTotal = 0
        Me.m_lBlueTotal = 0
    End Sub

    ''' <summary>
    ''' Turning averaging on clears the totals so a new average starts from zero; turning it off
    ''' keeps the totals but the Average properties then return only the latest measurement.
    ''' </summary>
    Public Property AverageMeasurements() As Boolean
        Get
            Return Me.m_bAveraging
        End Get
        Set(ByVal value As Boolean)
            Me.m_bAveraging = value
            If value = True Then Me.ResetAverageCounters()
        End Set
    End Property

    ''' <summary>
    ''' Number of successful measurements summed since the last reset.
    ''' </summary>
    Public ReadOnly Property AverageCount() As Integer
        Get
            Return Me.m_nAvgCounter
        End Get
    End Property

    ''' <summary>
    ''' Needs SystemStatusLSB to be read first: the INVALID value 255 has every bit set, so without
    ''' the sentinel check the unlk bit would appear set before any status arrives.
    ''' </summary>
    Public ReadOnly Property CalUnlocked() As Boolean
        Get
            Return Not (Me.SystemStatusLSB = INVALID) And ((Me.SystemStatusLSB And SysStat.unlk) > 0)
        End Get
    End Property

    ''' <summary>
    ''' OK only when DSPstatusB0 and DSPstatusB1 are both zero and the err bit of DSPstatusB2 is
    ''' clear. Before GetDSPstatus runs, all three hold 255, so this returns False.
    ''' </summary>
    Public ReadOnly Property DSPstatusOK() As Boolean
        Get
            If (Me.DSPstatusB0 = 0) And (Me.DSPstatusB1 = 0) Then
                Return (Me.DSPstatusB2 And DSPstat.err) = 0
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like CalUnlocked, the INVALID check keeps the all-ones sentinel from reading as the cal_en
    ''' bit being set.
    ''' </summary>
    Public ReadOnly Property CalibrationMode() As Boolean
        Get
            Return Not (Me.DSPstatusB2 = INVALID) And ((Me.DSPstatusB2 And DSPstat.cal_en) > 0)
        End Get
    End Property

    Public ReadOnly Property WhiteProcessingMode() As Boolean
        Get
            Return Not (Me.DSPstatusB2 = INVALID) And ((Me.DSPstatusB2 And DSPstat.wp_en) > 0)
        End Get
    End Property

    ''' <summary>
    ''' Central status parser for every reply: stores both bytes, raises UpdatedSystemStatus so
    ''' handlers see the new values, and reports success as the cmderr bit being clear.
    ''' </summary>
    Private Function UpdateSystemStatus(ByVal msb As Byte, ByVal lsb As Byte) As Boolean
        Me.SystemStatusMSB = msb
        Me.SystemStatusLSB = lsb
        RaiseEvent UpdatedSystemStatus()
        ' Only cmderr decides the result; other bits such as ssfail or rdy do not affect it.
        Return Not Me.SystemStatus(SysStat.cmderr)
    End Function

    ''' <summary>
    ''' Tests one SysStat bit against the stored bytes. ug (&amp;H800) is above &amp;H80, so
    ''' &amp;H08 is tested in SystemStatusMSB; rmbs (&amp;H80) is not above &amp;H80 and is tested
    ''' in SystemStatusLSB.
    ''' </summary>
    Public Function SystemStatus(ByVal bit As SysStat) As Boolean
        If CInt(bit) > &H80 Then
            Return (Me.SystemStatusMSB And (CInt(bit) >> 8)) > 0
        Else
            Return (Me.SystemStatusLSB And bit) > 0
        End If
    End Function

    ''' <summary>
    ''' Reads the two status bytes without sending a request first, used after commands that return
    ''' no reply of their own.
    ''' </summary>
    Public Function ReadSystemStatus() As Boolean

        If Not Me.ConnectionIsOpen Then Return False

        Dim ab() As Byte = Me.i2cRead(dtDLP, 2)

        If (ab Is Nothing) Then Return False
        If (ab.Length <> 2) Then Return False

        ' The cmderr result is discarded: True here means only that two bytes were read, while the
        ' status itself is stored and the event is raised.
        Me.UpdateSystemStatus(ab(0), ab(1))

        Return True

    End Function

    ''' <summary>
    ''' Maps a DSPstat mask to its byte: ser_r (&amp;H10000) shifted right by 16 tests bit 0 of
    ''' DSPstatusB0; temp_b (&amp;H400) is not above &amp;H400, so it is shifted by 8 and tests
    ''' &amp;H04 in DSPstatusB1; err (&amp;H80) tests DSPstatusB2 directly.
    ''' </summary>
    Public Function DSPstatus(ByVal bit As DSPstat) As Boolean
        If CInt(bit) > &H400 Then
            Return (Me.DSPstatusB0 And (CInt(bit) >> 16)) > 0
        ElseIf CInt(bit) > &H80 Then
            Return (Me.DSPstatusB1 And (CInt(bit) >> 8)) > 0
        Else
            Return (Me.DSPstatusB2 And bit) > 0
        End If
    End Function

    ''' <summary>
    ''' Five-byte reply: two status bytes, then DSPstatusB0 to B2. The DSP bytes are stored before
    ''' the status is parsed, so they are kept even when the result is False because of cmderr.
    ''' </summary>
    Public Function GetDSPstatus() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &H43

            Me.LogMark("GetDSPstatus")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim ab() As Byte = i2cRead(dtDLP, 5)

                If (ab IsNot Nothing) AndAlso (ab.Length = 5) Then
                    Me.DSPstatusB0 = ab(2)
                    Me.DSPstatusB1 = ab(3)
                    Me.DSPstatusB2 = ab(4)

                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the color in both bytes 2 and 3 and stores the returned 16-bit DAC value for the DAC
    ''' property; the result reflects only the status bytes.
    ''' </summary>
    Public Function GetDACReading(ByVal clr As ReqColor) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HB1
            ' Bytes 2 and 3 both receive the color here, whereas GetDACSetting puts a DACChannel
            ' selector in byte 3 of the same command.
            abReq(2) = CByte(clr)
            abReq(3) = CByte(clr)

            Me.LogMark("Get DAC")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 4
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.dacMSB = ab(2)
                    Me.dacLSB = ab(3)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Temperature counterpart of GetDACReading: byte 2 is fixed at zero and byte 3 carries the
    ''' color; the two data bytes feed the TEMP property.
    ''' </summary>
    Public Function GetLEDTemp(ByVal clr As ReqColor) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HB7
            abReq(2) = &H0
            abReq(3) = CByte(clr)

            Me.LogMark("Get LED Temps")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 4
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.TempMSB = ab(2)
                    Me.TempLSB = ab(3)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads one DAC channel for a color and returns its 16-bit value through the ByRef parameter
    ''' as well as DACSetting.
    ''' </summary>
    Public Function GetDACSetting(ByVal clr As ReqColor, ByVal dacSelector As DACChannel, ByRef value As UShort) As Boolean
        Dim bStatus As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HB1
            abReq(2) = CByte(clr)
            abReq(3) = CByte(dacSelector)

            Me.LogMark("GetDACSetting")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 4
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    bStatus = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.dacSettingMSB = ab(2)
                    Me.dacSettingLSB = ab(3)
                    ' value is written only when a full reply arrives; on a short or missing reply
                    ' it keeps whatever the caller passed in.
                    value = Me.DACSetting
                End If

                ' bStatus starts False and is set only by a full reply, so a successful write
                ' followed by a failed read returns False.
                Return bStatus
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Writes a 16-bit override for one color and DAC channel, with the value split MSB-first into
    ''' bytes 7 and 8; returns the cmderr check of the two-byte status reply.
    ''' </summary>
    Public Function SetDACOverride(ByVal clr As ReqColor, ByVal dacSelector As DACChannel, ByVal value As UShort) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H91
            abReq(2) = CByte(clr)
            abReq(3) = CByte(dacSelector)
            abReq(7) = MathFunctions.MSB(value)
            abReq(8) = MathFunctions.LSB(value)

            Me.LogMark("SetDACOverride")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Six-byte reply: two status bytes, then delay, red, green and blue durations, each a single
    ''' byte returned through the ByRef parameters.
    ''' </summary>
    Public Function GetInternalSensorDuration(ByRef delay As Byte, ByRef red As Byte, ByRef green As Byte, ByRef blue As Byte) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HB9

            Me.LogMark("GetInternalSensorDuration")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 6
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    delay = ab(2)
                    red = ab(3)
                    green = ab(4)
                    blue = ab(5)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Counterpart of GetInternalSensorDuration; the four values go into bytes 5 to 8 of the frame
    ''' with bytes 2 to 4 left at zero.
    ''' </summary>
    Public Function SetInternalSensorDuration(ByVal delay As Byte, ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H89
            abReq(5) = delay
            abReq(6) = red
            abReq(7) = green
            abReq(8) = blue

            Me.LogMark("SetInternalSensorDuration")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Stores the two gain bytes for the LEDGain property, which decodes them with 15 fraction
    ''' bits.
    ''' </summary>
    Public Function GetLEDGain() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HA6

            Me.LogMark("GetLEDGain")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 4
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.LEDgainMSB = ab(2)
                    Me.LEDgainLSB = ab(3)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The gain is converted before the connection is checked, so the conversion runs even when the
    ''' call then returns False.
    ''' </summary>
    Public Function SetLEDGain(ByVal gain As Double) As Boolean
        Dim gainFixed15 As UShort = MathFunctions.xyToFixed15(gain)

        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H35
            abReq(7) = MathFunctions.MSB(gainFixed15)
            abReq(8) = MathFunctions.LSB(gainFixed15)

            Me.LogMark("SetLEDGain")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Treats the pair as an unsigned 16-bit value with 15 fraction bits: msb &amp;H60, lsb
    ''' &amp;H00 gives 24576 / 32768 = 0.75. Any error returns 0.
    ''' </summary>
    Private Function BytesTo_U1_15(ByVal msb As Byte, ByVal lsb As Byte) As Double
        On Error GoTo err_handler

        Dim ui16 As UInt16 = (CUShort(msb) << 8) + lsb
        Return ui16 / _
                (2 ^ 15)

err_handler:
        Return 0
    End Function

    ''' <summary>
    ''' Integer percent in msb plus lsb/256 as the fraction: msb 50, lsb 128 gives 50.5. With both
    ''' at INVALID it gives 255 + 255/256, about 255.996.
    ''' </summary>
    Private Function BytesToPercent(ByVal msb As Byte, ByVal lsb As Byte) As Double
        On Error GoTo err_handler

        Dim i As Byte = msb
        Dim d As Double = lsb / 256
        Return i + d

err_handler:
        Return 0
    End Function

    ''' <summary>
    ''' Valid only after GetSequenceDutyCycles has filled the actual duty bytes.
    ''' </summary>
    Public ReadOnly Property DutyActualRed() As Double
        Get
            Return Me.BytesToPercent(Me.dutyActualRedMSB, Me.dutyActualRedLSB)
        End Get
    End Property

    Public ReadOnly Property DutyActualGreen() As Double
        Get
            Return Me.BytesToPercent(Me.dutyActualGreenMSB, Me.dutyActualGreenLSB)
        End Get
    End Property

    Public ReadOnly Property DutyActualBlue() As Double
        Get
            Return Me.BytesToPercent(Me.dutyActualBlueMSB, Me.dutyActualBlueLSB)
        End Get
    End Property

    ''' <summary>
    ''' Valid only after GetXYZ; the same applies to Y and Z below.
    ''' </summary>
    Public ReadOnly Property X() As Double
        Get
            Return Me.BytesTo_U1_15(Me.X_MSB, Me.X_LSB)
        End Get
    End Property

    Public ReadOnly Property Y() As Double
        Get
            Return Me.BytesTo_U1_15(Me.Y_MSB, Me.Y_LSB)
        End Get
    End Property

    Public ReadOnly Property Z() As Double
        Get
            Return Me.BytesTo_U1_15(Me.Z_MSB, Me.Z_LSB)
        End Get
    End Property

    ''' <summary>
    ''' Decoded from the bytes stored by GetLEDGain, not from the last value passed to SetLEDGain.
    ''' </summary>
    Public ReadOnly Property LEDGain() As Double
        Get
            Return Me.BytesTo_U1_15(Me.LEDgainMSB, Me.LEDgainLSB)
        End Get
    End Property

    ''' <summary>
    ''' Desired duty cycles come from the first of the two requests in GetSequenceDutyCycles.
    ''' </summary>
    Public ReadOnly Property DutyDesiredRed() As Double
        Get
            Return Me.BytesToPercent(Me.dutyDesiredRedMSB, Me.dutyDesiredRedLSB)
        End Get
    End Property

    Public ReadOnly Property DutyDesiredGreen() As Double
        Get
            Return Me.BytesToPercent(Me.dutyDesiredGreenMSB, Me.dutyDesiredGreenLSB)
        End Get
    End Property

    Public ReadOnly Property DutyDesiredBlue() As Double
        Get
            Return Me.BytesToPercent(Me.dutyDesiredBlueMSB, Me.dutyDesiredBlueLSB)
        End Get
    End Property

    ''' <summary>
    ''' Sends two requests with the same frame, changing only byte 1, to read desired and then
    ''' actual duty cycles for red, green and blue. The second request is sent even when the first
    ''' fails, and the result is True only if both replies arrive with cmderr clear.
    ''' </summary>
    Public Function GetSequenceDutyCycles() As Boolean
        Dim DesiredStatus As Boolean
        Dim ActualStatus As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReqD(8) As Byte
            abReqD(0) = &HDE
            abReqD(1) = &HA3

            Me.LogMark("Get sequence duty cycles (desired)")

            If Me.i2cWrite(dtDLP, abReqD.Length, abReqD) Then
                Dim nBytesD As Integer = 8
                Dim abD() As Byte = i2cRead(dtDLP, nBytesD)

                If (abD IsNot Nothing) AndAlso (abD.Length = nBytesD) Then
                    DesiredStatus = Me.UpdateSystemStatus(abD(0), abD(1))

                    Me.dutyDesiredRedMSB = abD(2)
                    Me.dutyDesiredRedLSB = abD(3)
                    Me.dutyDesiredGreenMSB = abD(4)
                    Me.dutyDesiredGreenLSB = abD(5)
                    Me.dutyDesiredBlueMSB = abD(6)
                    Me.dutyDesiredBlueLSB = abD(7)
                End If
            End If

            ' Reuses the request array; only the command byte changes between the desired and
            ' actual reads.
            abReqD(1) = &HA4

            Me.LogMark("Get sequence duty cycles (actual)")

            If Me.i2cWrite(dtDLP, abReqD.Length, abReqD) Then
                Dim nBytesA As Integer = 8
                Dim abA() As Byte = i2cRead(dtDLP, nBytesA)

                If (abA IsNot Nothing) AndAlso (abA.Length = nBytesA) Then
                    ActualStatus = Me.UpdateSystemStatus(abA(0), abA(1))

                    Me.dutyActualRedMSB = abA(2)
                    Me.dutyActualRedLSB = abA(3)
                    Me.dutyActualGreenMSB = abA(4)
                    Me.dutyActualGreenLSB = abA(5)
                    Me.dutyActualBlueMSB = abA(6)
                    Me.dutyActualBlueLSB = abA(7)
                End If
            End If

            Return DesiredStatus And ActualStatus
        End If

        Return False
    End Function

    ''' <summary>
    ''' Requests the X, Y and Z values for one CCA color; byte 2 is the color index plus 64, so
    ''' White (6) sends 70. The result reflects only the status bytes.
    ''' </summary>
    Public Function GetXYZ(ByVal clr As CCAindex) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HA1
            abReq(2) = CByte(64 + clr)

            Me.LogMark("Request X,Y,Z")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 8
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean
                    bStatus = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.X_MSB = ab(2)
                    Me.X_LSB = ab(3)
                    Me.Y_MSB = ab(4)
                    Me.Y_LSB = ab(5)
                    Me.Z_MSB = ab(6)
                    Me.Z_LSB = ab(7)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads raw or processed sensor values for one color into the red/green/blue byte fields and,
    ''' when averaging is on and the status is good, adds them to the running totals.
    ''' </summary>
    Public Function GetInternalMeasuredColor( _
        ByVal clr As ReqColor, _
        Optional ByVal typ As MeasType = MeasType.SENSOR_RAW, _
        Optional ByVal bInvert As Boolean = False) As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HA2
            abReq(2) = CByte(clr)
            ' Bit 7 carries the invert flag and the low bits the measurement type: inverted
            ' BLACK_LEVEL gives &H80 + 3 = &H83.
            abReq(3) = IIf(bInvert, &H80, 0) + typ

            Me.LogMark("GetInternalMeasuredColor")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 8
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean
                    bStatus = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.redMSB = ab(2)
                    Me.redLSB = ab(3)
                    Me.greenMSB = ab(4)
                    Me.greenLSB = ab(5)
                    Me.blueMSB = ab(6)
                    Me.blueLSB = ab(7)

                    ' Add the measurement to the running total for averaging purposes.
                    If bStatus And Me.m_bAveraging Then
                        ' Totals are Long, so many 16-bit readings can be summed; a reply with
                        ' cmderr set is stored in the byte fields but not added.
                        Me.m_nAvgCounter += 1
                        Me.m_lRedTotal += Me.MeasuredRed
                        Me.m_lGreenTotal += Me.MeasuredGreen
                        Me.m_lBlueTotal += Me.MeasuredBlue
                    End If

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Rounded mean of the summed readings when averaging is on and at least one reading was added;
    ''' otherwise the latest raw value. Totals 1000 and 1003 over 2 give 1001.5, which CUShort
    ''' rounds to 1002.
    ''' </summary>
    Public ReadOnly Property AverageRed() As UShort
        Get
            ' A zero count falls back to MeasuredRed, so there is no division by zero right after
            ' a reset.
            If Me.m_bAveraging And (Me.m_nAvgCounter > 0) Then
                Return CUShort(Me.m_lRedTotal / Me.m_nAvgCounter)
            Else
                Return Me.MeasuredRed
            End If
        End Get
    End Property

    Public ReadOnly Property AverageGreen() As UShort
        Get
            If Me.m_bAveraging And (Me.m_nAvgCounter > 0) Then
                Return CUShort(Me.m_lGreenTotal / Me.m_nAvgCounter)
            Else
                Return Me.MeasuredGreen
            End If
        End Get
    End Property

    Public ReadOnly Property AverageBlue() As UShort
        Get
            If Me.m_bAveraging And (Me.m_nAvgCounter > 0) Then
                Return CUShort(Me.m_lBlueTotal / Me.m_nAvgCounter)
            Else
                Return Me.MeasuredBlue
            End If
        End Get
    End Property

    ''' <summary>
    ''' MSB-first 16-bit combination of the stored bytes: dacMSB &amp;H12, dacLSB &amp;H34 gives
    ''' &amp;H1234 (4660).
    ''' </summary>
    Public ReadOnly Property DAC() As UInt16
        Get
            Return (CUShort(Me.dacMSB) << 8) + Me.dacLSB
        End Get
    End Property

    Public ReadOnly Property TEMP() As UInt16
        Get
            Return (CUShort(Me.TempMSB) << 8) + Me.TempLSB
        End Get
    End Property


    Public ReadOnly Property DACSetting() As UInt16
        Get
            Return (CUShort(Me.dacSettingMSB) << 8) + Me.dacSettingLSB
        End Get
    End Property

    ''' <summary>
    ''' Latest raw reading only, independent of averaging; GetInternalMeasuredColor refreshes it.
    ''' </summary>
    Public ReadOnly Property MeasuredRed() As UInt16
        Get
            Return (CUShort(Me.redMSB) << 8) + Me.redLSB
        End Get
    End Property

    Public ReadOnly Property MeasuredGreen() As UInt16
        Get
            Return (CUShort(Me.greenMSB) << 8) + Me.greenLSB
        End Get
    End Property

    Public ReadOnly Property MeasuredBlue() As UInt16
        Get
            Return (CUShort(Me.blueMSB) << 8) + Me.blueLSB
        End Get
    End Property

#Region " SetExternalMeasuredColor, SetInternalMeasuredColor "

    ' Make color sensor track changes for this color.
    Public Function SetExternalMeasuredColor(ByVal reqClr As ReqColor, ByVal cieClr As ColorSpace.TypeYxy) As Boolean

        ' Sends an externally measured CIE color as the sensor's set point for one primary, so the
        ' sensor tracks changes relative to it.
        If Me.ConnectionIsOpen Then
            ' x and y (taken from the y2 field) are converted to fixed point before being split
            ' MSB-first into bytes 3 to 6.
            Dim xf1524 As UInt16 = MathFunctions.xyToFixed15(cieClr.x)
            Dim yf1524 As UInt16 = MathFunctions.xyToFixed15(cieClr.y2)
            ' Luminance is scaled by 50 and rounded into 16 bits: Y1 = 12.345 gives 617.25, stored
            ' as 617. Y1 must stay within 0 to 1310.7 for the product to fit a UInt16.
            Dim Yf1006 As UInt16 = CUShort(cieClr.Y1 * 50)

            Dim abSetSetPoint(8) As Byte
            abSetSetPoint(0) = &H5E ' set
            ' Unlike the other set frames, the second byte carries the color and the third is
            ' zero.
            abSetSetPoint(1) = CByte(reqClr)
            abSetSetPoint(2) = &H0 ' sensor
            abSetSetPoint(3) = MathFunctions.MSB(xf1524)
            abSetSetPoint(4) = MathFunctions.LSB(xf1524)
            abSetSetPoint(5) = MathFunctions.MSB(yf1524)
            abSetSetPoint(6) = MathFunctions.LSB(yf1524)
            abSetSetPoint(7) = MathFunctions.MSB(Yf1006)
            abSetSetPoint(8) = MathFunctions.LSB(Yf1006)

            Me.LogMark("SetExternalMeasuredColor")

            If Me.i2cWrite(dtDLP, abSetSetPoint.Length, abSetSetPoint) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False

    End Function

    ' Make color sensor track changes for this color.
    Public Function SetInternalMeasuredColor(ByVal reqClr As ReqColor, ByVal u16Clr As ColorSpace.u16Color) As Boolean

        ' Sends raw 16-bit red, green and blue sensor values as the set point for one color, split
        ' MSB-first into bytes 3 to 8.
        If Me.ConnectionIsOpen Then
            Dim rs16 As UInt16 = u16Clr.red
            Dim gs16 As UInt16 = u16Clr.green
            Dim bs16 As UInt16 = u16Clr.blue

            Dim abSetSetPoint(8) As Byte
            abSetSetPoint(0) = &H5E ' set
            abSetSetPoint(1) = &H17 ' FN_SETSETPOINT_LL
            abSetSetPoint(2) = CByte(reqClr)
            abSetSetPoint(3) = MathFunctions.MSB(rs16)
            abSetSetPoint(4) = MathFunctions.LSB(rs16)
            abSetSetPoint(5) = MathFunctions.MSB(gs16)
            abSetSetPoint(6) = MathFunctions.LSB(gs16)
            abSetSetPoint(7) = MathFunctions.MSB(bs16)
            abSetSetPoint(8) = MathFunctions.LSB(bs16)

            Me.LogMark("SetInternalMeasuredColor")

            If Me.i2cWrite(dtDLP, abSetSetPoint.Length, abSetSetPoint) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False

    End Function

#End Region

#Region " EEPROM recording (ReadEEPROMdata, SetEEPROMrecording) "

    ''' <summary>
    ''' Three-byte request and six-byte reply; the four data bytes are copied to the outputs before
    ''' the status is parsed, so they are set even when cmderr makes the result False.
    ''' </summary>
    Public Function ReadEEPROMdata(ByRef b1 As Byte, ByRef b2 As Byte, ByRef b3 As Byte, ByRef b4 As Byte) As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(2) As Byte
            abReq(0) = &H15
            abReq(1) = &H37
            abReq(2) = &H1

            Me.LogMark("ReadEEPROMdata")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 6
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    b1 = ab(2)
                    b2 = ab(3)
                    b3 = ab(4)
                    b4 = ab(5)
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Two-byte command with no reply of its own; the status is refreshed with ReadSystemStatus but
    ''' the result depends only on the write succeeding.
    ''' </summary>
    Public Function SetEEPROMrecording(ByVal bStart As Boolean) As Boolean

        If Me.ConnectionIsOpen Then
            Dim ab(1) As Byte
            ab(0) = &H37
            ab(1) = IIf(bStart, 1, 0)

            Me.LogMark("SetEEPROMrecording")

            If Me.i2cWrite(dtDLP, ab.Length, ab) Then
                Me.ReadSystemStatus()
                Return True
            End If
        End If

        Return False
    End Function

#End Region

    ''' <summary>
    ''' Packs four bytes big-endian into one UInt32: 1, 2, 3, 4 gives &amp;H01020304. On error the
    ''' handler returns Nothing, which is 0 for UInt32.
    ''' </summary>
    Public Function BytesToDWord( _
        ByVal b1 As Byte, _
        ByVal b2 As Byte, _
        ByVal b3 As Byte, _
        ByVal b4 As Byte) As UInt32

        On Error GoTo err_handler

        Dim uiBuildNo As UInt32
        uiBuildNo = CUInt(b1) << 24
        uiBuildNo += CUInt(b2) << 16
        uiBuildNo += CUInt(b3) << 8
        uiBuildNo += b4

        Return uiBuildNo

err_handler:
        Return Nothing

    End Function

    ''' <summary>
    ''' Packed in major, minor, patch1, patch2 order, so a larger major always compares greater.
    ''' </summary>
    Public ReadOnly Property VersionARM() As UInt32
        Get
            Return BytesToDWord(verARMmaj, verARMmin, verARMpatch1, verARMpatch2)
        End Get
    End Property

    Public ReadOnly Property VersionAPI() As UInt32
        Get
            Return BytesToDWord(verAPImaj, verAPImin, verAPIpatch1, verAPIpatch2)
        End Get
    End Property

    Public ReadOnly Property VersionOEM() As UInt32
        Get
            Return BytesToDWord(verOEMb1, verOEMb2, verOEMb3, verOEMb4)
        End Get
    End Property

    ''' <summary>
    ''' The DSP version has only three parts, so the top byte is 0 and the value stays below
    ''' &amp;H01000000.
    ''' </summary>
    Public ReadOnly Property VersionDSP() As UInt32
        Get
            Return BytesToDWord(0, verDSPmaj, verDSPmin, verDSPpatch)
        End Get
    End Property

    ''' <summary>
    ''' Five-byte reply: status plus major, minor and patch bytes for VersionDSP.
    ''' </summary>
    Public Function GetDSPSoftwareVersion() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &HDE
            abReq(1) = &HA8

            Me.LogMark("GetDSPSoftwareVersion")
            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 5
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.verDSPmaj = ab(2)
                    Me.verDSPmin = ab(3)
                    Me.verDSPpatch = ab(4)

                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Fourteen-byte reply carrying three four-byte versions after the status bytes: ARM in bytes 2
    ''' to 5, API in 6 to 9 and OEM in 10 to 13.
    ''' </summary>
    Public Function GetARMSoftwareVersions() As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H15
            abReq(1) = &H9C

            Me.LogMark("GetARMSoftwareVersions")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 14
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Me.verARMmaj = ab(2)
                    Me.verARMmin = ab(3)
                    Me.verARMpatch1 = ab(4)
                    Me.verARMpatch2 = ab(5)
                    Me.verAPImaj = ab(6)
                    Me.verAPImin = ab(7)
                    Me.verAPIpatch1 = ab(8)
                    Me.verAPIpatch2 = ab(9)
                    Me.verOEMb1 = ab(10)
                    Me.verOEMb2 = ab(11)
                    Me.verOEMb3 = ab(12)
                    Me.verOEMb4 = ab(13)
                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads a single byte and splits it into the enable flag (bit 7) and a five-bit look number (0
    ''' to 31).
    ''' </summary>
    Public Function GetBrilliantColorLook() As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H15
            abReq(1) = &HD

            Me.LogMark("GetBrilliantColorLook")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 3
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Dim byLook As Byte = ab(2)
                    ' A byte of &H85 gives bcEnable True and bcLook 5.
                    Me.bcEnable = CBool(byLook And &H80)
                    Me.bcLook = CByte(byLook And &H1F)
                    Return bStatus
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Inverse of GetBrilliantColorLook: bit 7 is the enable flag and only the low five bits of
    ''' byLook are kept, so a look of 37 is sent as 5.
    ''' </summary>
    Public Function SetBrilliantColorLook(ByVal bEnable As Boolean, ByVal byLook As Byte) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &HD
            abReq(1) = IIf(bEnable, &H80, 0) + (byLook And &H1F)

            Me.LogMark("SetBrilliantColorLook")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Me.ReadSystemStatus()
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Two-byte command with no reply; as with the other short commands, the status is refreshed
    ''' but only the write result is returned.
    ''' </summary>
    Public Function UndocumentedToggleReset() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H30
            abReq(1) = &H1

            Me.LogMark("UndocumentedToggleReset")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Me.ReadSystemStatus()
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sends a single lock frame; the CalUnlocked property reflects the new state only through the
    ''' status bytes read afterwards.
    ''' </summary>
    Public Function LockCalibration() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H20
            abReq(1) = &HFF

            Me.LogMark("LockCalibration")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Me.ReadSystemStatus()
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Unlocking takes two writes in this order, the first with &amp;HA5 and the second with
    ''' &amp;H5A in byte 1; if the first fails the second is not sent.
    ''' </summary>
    Public Function UnlockCalibration() As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H20
            abReq(1) = &HA5

            Me.LogMark("UnlockCalibration")

            If Me.i2cWrite(dtDLP, 2, abReq) Then
                ' The same array is reused, so the second write differs from the first only in
                ' byte 1.
                abReq(1) = &H5A

                If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                    Me.ReadSystemStatus()
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Shares its command bytes with SetWhiteProcessingMode; here byte 8 is 2 to enable and 0 to
    ''' disable, while that method uses 1 to enable.
    ''' </summary>
    Public Function SetCalibrationMode(ByVal bEnable As Boolean) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H87

            abReq(8) = IIf(bEnable, 2, 0)

            Me.LogMark("SetCalibrationMode")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (Not ab Is Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Values 0 to 6 are stored in the top three bits of the mode byte by SetProjectionMode and
    ''' GetProjectionMode.
    ''' </summary>
    Public Enum ProjectionMode
        Curtain ' 0
        Pattern ' 1
        Blank ' 2
        IlluminationOff ' 3
        Freeze ' 4
        CustomPattern ' 5
        Normal ' 6
    End Enum

    ''' <summary>
    ''' Returns the mode decoded from the top three bits of the third reply byte, ignoring the lower
    ''' five bits.
    ''' </summary>
    Public Function GetProjectionMode(ByRef mode As ProjectionMode) As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H15
            abReq(1) = &H2

            Me.LogMark("GetProjectionMode")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 3
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (ab IsNot Nothing) AndAlso (ab.Length = nBytes) Then
                    Dim bStatus As Boolean = Me.UpdateSystemStatus(ab(0), ab(1))
                    Dim byMode As Byte = ab(2)
                    ' A byte of &HC0 shifts down to 6, which is Normal; &H80 gives 4, Freeze.
                    mode = CType(byMode >> 5, ProjectionMode)
                    Return bStatus
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Accepts only 0 to 3, sent as one byte; other values return False without writing.
    ''' </summary>
    Public Function SetFlip(ByVal Flip As Integer) As Boolean

        If Me.ConnectionIsOpen And _
            (Flip >= 0) And _
            (Flip <= 3) Then

            Dim abReq(1) As Byte
            abReq(0) = &H3
            abReq(1) = CByte(Flip)

            Me.LogMark("SetFlip")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Me.ReadSystemStatus()
                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Shifts the mode into the top three bits: Normal (6) is sent as &amp;HC0, Curtain (0) as
    ''' &amp;H00.
    ''' </summary>
    Public Function SetProjectionMode(ByVal mode As ProjectionMode) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(1) As Byte
            abReq(0) = &H2
            abReq(1) = CByte(CInt(mode) << 5)

            Me.LogMark("SetProjectionMode")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Me.ReadSystemStatus()
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Non-negative values are pattern numbers sent to the device by SetPattern; negative values
    ''' are handled only in ShowCurtain and ShowPattern, which turn the four color entries into
    ''' foreground colors.
    ''' </summary>
    Public Enum Pattern3021
        Solid = 0
        Ramp_H = 1
        Ramp_V = 2

        ' Special entries
        NONE = -1
        WHITE = -2
        RED = -3
        GREEN = -4
        BLUE = -5
    End Enum

    ''' <summary>
    ''' Negative (special) patterns are refused; the write is not followed by a status read.
    ''' </summary>
    Public Function SetPattern(ByVal pattern As Pattern3021) As Boolean

        If Me.ConnectionIsOpen And (pattern >= Pattern3021.Solid) Then
            Dim abReq(2) As Byte
            abReq(0) = &H33
            abReq(1) = CByte(pattern)
            abReq(2) = &H0

            Me.LogMark("SetPattern")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Green is nine bits wide (0 to 511) while red and blue are eight bits; the green high bit
    ''' goes in byte 1 and its low eight bits in byte 2.
    ''' </summary>
    Public Function SetForeColor(ByVal red As Byte, ByVal green As UInt16, ByVal blue As Byte) As Boolean

        If Me.ConnectionIsOpen Then
            Dim abReq(4) As Byte
            abReq(0) = &H12
            ' For green = 511, green \ 256 is 1 and green Mod 256 is 255, giving bytes 1 and 255.
            abReq(1) = CByte(green \ 256 And &H1)
            abReq(2) = CByte(green Mod 256)
            abReq(3) = red
            abReq(4) = blue

            Me.LogMark("SetForeColor")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Maps the four special color entries to foreground colors at full scale, using 511 for green
    ''' because of its nine-bit range; any other pattern returns False.
    ''' </summary>
    Public Function SetPatternForeColor(ByVal p As Pattern3021) As Boolean

        Select Case p
            Case Pattern3021.BLUE
                Return Me.SetForeColor(0, 0, 255)
            Case Pattern3021.GREEN
                Return Me.SetForeColor(0, 511, 0)
            Case Pattern3021.RED
                Return Me.SetForeColor(255, 0, 0)
            Case Pattern3021.WHITE
                Return Me.SetForeColor(255, 511, 255)
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' NONE returns to Normal mode; WHITE and below set the foreground color and switch to Curtain;
    ''' Solid and the ramps are loaded with SetPattern and shown in Pattern mode.
    ''' </summary>
    Public Function ShowCurtain(ByVal p As Pattern3021) As Boolean
        ' The special values compare by number: NONE is -1, and WHITE, RED, GREEN and BLUE are -2
        ' to -5, so the test below catches all four colors.
        If p = Pattern3021.NONE Then
            Return SetProjectionMode(ProjectionMode.Normal)

        ElseIf CType(p, Int32) <= CType(Pattern3021.WHITE, Int32) Then
            ' White, red, green, blue, and x_xx_green for color calibration, black screening, etc.
            If Not (SetPatternForeColor(p)) Then Return False

            Return SetProjectionMode(ProjectionMode.Curtain)

        Else
            ' Solid, ramps, etc.
            If SetPattern(p) Then
                Return SetProjectionMode(ProjectionMode.Pattern)
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same dispatch as ShowCurtain except that plain colors are shown as a Solid pattern with that
    ''' foreground color in Pattern mode rather than as a curtain.
    ''' </summary>
    Public Function ShowPattern(ByVal p As Pattern3021) As Boolean
        If p = Pattern3021.NONE Then
            Return SetProjectionMode(ProjectionMode.Normal)

        ElseIf CType(p, Int32) <= CType(Pattern3021.WHITE, Int32) Then
            ' White, red, green, blue, and x_xx_green for color calibration, black screening, etc.
            If Not (SetPattern(Pattern3021.Solid) AndAlso SetPatternForeColor(p)) Then Return False

            ' AndAlso stops at a failed SetPattern, so the foreground color is not changed when
            ' the pattern could not be loaded.
            Return SetProjectionMode(ProjectionMode.Pattern)

        Else
            ' Solid, ramps, etc.
            If SetPattern(p) Then
                Return SetProjectionMode(ProjectionMode.Pattern)
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Uses the same frame as SetCalibrationMode, differing only in the enable value of byte 8 (1
    ''' here, 2 there); disabling either one sends 0.
    ''' </summary>
    Public Function SetWhiteProcessingMode(ByVal bEnable As Boolean) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(8) As Byte
            abReq(0) = &H5E
            abReq(1) = &H87

            abReq(8) = IIf(bEnable, 1, 0)

            Me.LogMark("SetWhiteProcessingMode")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Dim nBytes As Integer = 2
                Dim ab() As Byte = Me.i2cRead(dtDLP, nBytes)

                If (Not ab Is Nothing) AndAlso (ab.Length = nBytes) Then
                    Return Me.UpdateSystemStatus(ab(0), ab(1))
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The strength byte is sent whether or not the feature is enabled; only byte 1 changes,
    ''' &amp;H80 when on and 0 when off. No status read follows the write.
    ''' </summary>
    Public Function SetDynamicBlack(ByVal bEnable As Boolean, ByVal strength As Byte) As Boolean
        If Me.ConnectionIsOpen Then
            Dim abReq(2) As Byte
            abReq(0) = &H55
            If bEnable Then
                abReq(1) = &H80
                abReq(2) = strength
            Else
                abReq(1) = &H0
                abReq(2) = strength
            End If

            Me.LogMark("Set Dynamic Black")

            If Me.i2cWrite(dtDLP, abReq.Length, abReq) Then
                Return True
            End If
        End If

        Return False
    End Function


#Region " LogMark "

    ''' <summary>
    ''' Writes a named mark to the display's IOLog when one is set; any error from the log is
    ''' swallowed so logging can never fail an I2C command.
    ''' </summary>
    Public Sub LogMark(ByVal sMark As String)

        On Error GoTo ErrorHandler

        If Me.Log IsNot Nothing Then
            Me.Log.RecordMark(sMark)
        End If

' Reached both after a normal record and after an error, and exits either way.
ErrorHandler:
        Exit Sub
    End Sub

#End Region

#Region " CCA entries "

    ''' <summary>
    ''' One row of the local CCA table: desired x, y and gain, plus the signed offset x, y and
    ''' offset gain, all as decoded doubles rather than the fixed-point values sent on the wire.
    ''' </summary>
    Public Structure CCAentry
        Public x As Double
        Public y As Double
        Public gain As Double
        Public offset_x As Double
        Public offset_y As Double
        Public offset_gain As Double
    End Structure

    ''' <summary>
    ''' Raised by UpdateSystemStatus after both status bytes are stored, on every parsed reply and
    ''' on each ReadSystemStatus.
    ''' </summary>
    Public Event UpdatedSystemStatus()

#End Region

#End Region

End Class
