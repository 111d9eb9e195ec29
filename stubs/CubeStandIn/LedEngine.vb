' Stand-in for the LED 3021 engine (a device) behind a cube's I2C link. A command packet is
' written, then its reply is read: the two status bytes, then the command's data. A value a set
' command writes is what the matching get command returns; status, projection mode, calibration
' lock and mode and EEPROM recording follow the commands sent. A command it doesn't know, or a
' calibration-mode change while calibration is locked, sets the command error bit.
Public Class LedEngine
    Public Const CmdErr As Byte = &H20
    Public Const Unlocked As Byte = &H4
    Public Const Ready As Byte = &H1
    Public Const Recording As Byte = &H4          ' status MSB (ee)
    Public Const CalEnabled As Byte = &H8         ' DSP status byte 2
    Public Const WhiteProcessing As Byte = &H4    ' DSP status byte 2

    Public ReadOnly CcaDesired(6, 2) As Integer   ' gain, x, y as unsigned fixed-15
    Public ReadOnly CcaOffset(6, 2) As Integer    ' gain, then signed x, y
    Public CcaFunction As Integer
    Public ReadOnly Dac(2, 9) As Integer          ' colour, DAC channel
    Public ReadOnly LedTemp() As Integer = {100, 110, 120}
    Public LedGain As Integer = &H4000
    Public ReadOnly SensorDuration() As Byte = {10, 20, 20, 20}
    Public ReadOnly DutyDesired() As Integer = {&H2100, &H2A80, &H1E40}
    Public ReadOnly DutyActual() As Integer = {&H2080, &H2A00, &H1E00}
    Public ReadOnly InternalMeasured(2, 2) As Integer
    Public ReadOnly ExternalMeasured(2, 2) As Integer
    Public ProjectionMode As Byte = 6 << 5
    Public Flip, Pattern, DynamicBlack, BrilliantColor As Byte
    Public ReadOnly ForeColor(3) As Byte
    Public IsUnlocked, IsRecording As Boolean
    Public DspMode As Byte
    Public EepromRecords As Integer
    ''' <summary>XYZ of the colours at full drive (CCA order), scaled so white's Y is 1.</summary>
    Public Colours As Func(Of Integer, Double())

    Private m_error As Boolean
    Private m_data() As Byte = {}
    Private m_unlockStarted As Boolean

    Public Sub New()
        For c As Integer = 0 To 2
            For ch As Integer = 0 To 9
                Dac(c, ch) = 500 + 10 * c + ch
            Next
        Next
        For i As Integer = 0 To 6
            CcaDesired(i, 0) = &H8000
            CcaOffset(i, 0) = &H8000
        Next
    End Sub

    Private Function Status() As Byte()
        Return {CByte(If(IsRecording, Recording, 0)), CByte(Ready Or If(IsUnlocked, Unlocked, 0) Or If(m_error, CmdErr, 0))}
    End Function

    Private Shared Function Word(ByVal v As Integer) As Byte()
        Return {CByte(v >> 8 And 255), CByte(v And 255)}
    End Function

    Private Shared Function WordAt(ByVal p() As Byte, ByVal i As Integer) As Integer
        Return p(i) * 256 + p(i + 1)
    End Function

    Public Sub Write(ByVal p() As Byte)
        m_error = False
        m_data = {}
        If p.Length >= 9 AndAlso p(0) = &HDE Then
            m_data = GetCommand(p)
        ElseIf p.Length >= 9 AndAlso p(0) = &H5E Then
            SetCommand(p)
        ElseIf p.Length >= 2 Then
            ShortCommand(p)
        Else
            m_error = True
        End If
        If m_data Is Nothing Then
            m_error = True
            m_data = {}
        End If
        If IsRecording AndAlso Not m_error AndAlso p(0) = &H5E Then EepromRecords += 1
        If p.Length < 1 OrElse p(0) <> &H20 Then m_unlockStarted = False
    End Sub

    Private Function GetCommand(ByVal p() As Byte) As Byte()
        Dim i As Integer = p(2)
        Select Case p(1)
            Case &H43 : Return {0, 0, DspMode}
            Case &HCB : Return Triple(CcaDesired, i)
            Case &HAF : Return Triple(CcaOffset, i)
            Case &HB1 : Return Word(Dac(i, p(3)))
            Case &HB7 : Return Word(LedTemp(p(3)))
            Case &HA6 : Return Word(LedGain)
            Case &HB9 : Return SensorDuration.ToArray()
            Case &HA3 : Return DutyDesired.SelectMany(AddressOf Word).ToArray()
            Case &HA4 : Return DutyActual.SelectMany(AddressOf Word).ToArray()
            Case &HA2 : Return Triple(InternalMeasured, i)
            Case &HA8 : Return {3, 2, 1}
            Case &HA1
                If Colours Is Nothing OrElse i < 64 OrElse i > 70 Then Return Nothing
                Return Colours(i - 64).SelectMany(Function(v) Word(CInt(Math.Round(v * 32768)))).ToArray()
        End Select
        Return Nothing
    End Function

    Private Shared Function Triple(ByVal table(,) As Integer, ByVal i As Integer) As Byte()
        If i > table.GetUpperBound(0) Then Return Nothing
        Return {table(i, 0), table(i, 1), table(i, 2)}.SelectMany(AddressOf Word).ToArray()
    End Function

    Private Sub SetCommand(ByVal p() As Byte)
        Select Case p(1)
            Case 0, 1, 2 : StoreTriple(ExternalMeasured, p(1), p)
            Case &H17 : StoreTriple(InternalMeasured, p(2), p)
            Case &H1E : StoreTriple(CcaDesired, p(2), p)
            Case &H1F : StoreTriple(CcaOffset, p(2), p)
            Case &H27 : CcaFunction = p(8)
            Case &H91 : Dac(p(2), p(3)) = WordAt(p, 7)
            Case &H35 : LedGain = WordAt(p, 7)
            Case &H89 : Array.Copy(p, 5, SensorDuration, 0, 4)
            Case &H87
                If IsUnlocked Then DspMode = CByte(If(p(8) = 2, CalEnabled, If(p(8) = 1, WhiteProcessing, 0))) Else m_error = True
            Case Else : m_error = True
        End Select
    End Sub

    Private Sub StoreTriple(ByVal table(,) As Integer, ByVal i As Integer, ByVal p() As Byte)
        If i > table.GetUpperBound(0) Then
            m_error = True
            Return
        End If
        For k As Integer = 0 To 2
            table(i, k) = WordAt(p, 3 + 2 * k)
        Next
    End Sub

    Private Sub ShortCommand(ByVal p() As Byte)
        Select Case p(0)
            Case &H15
                Select Case p(1)
                    Case &H37 : m_data = {CByte(EepromRecords >> 24 And 255), CByte(EepromRecords >> 16 And 255), CByte(EepromRecords >> 8 And 255), CByte(EepromRecords And 255)}
                    Case &H9C : m_data = {2, 1, 0, 7, 1, 4, 0, 2, 0, 0, 0, 9}
                    Case &HD : m_data = {BrilliantColor}
                    Case &H2 : m_data = {ProjectionMode}
                    Case Else : m_data = Nothing
                End Select
            Case &H37 : IsRecording = (p(1) = 1)
            Case &HD : BrilliantColor = p(1)
            Case &H2 : ProjectionMode = p(1)
            Case &H3 : Flip = p(1)
            Case &H33 : Pattern = p(1)
            Case &H12 : Array.Copy(p, 1, ForeColor, 0, Math.Min(4, p.Length - 1))
            Case &H55 : DynamicBlack = p(1)
            Case &H30
                ProjectionMode = 6 << 5
                DspMode = 0
                IsUnlocked = False
            Case &H20
                If p(1) = &HFF Then
                    IsUnlocked = False
                ElseIf p(1) = &HA5 Then
                    m_unlockStarted = True
                    Return
                ElseIf p(1) = &H5A AndAlso m_unlockStarted Then
                    IsUnlocked = True
                Else
                    m_error = True
                End If
            Case Else : m_error = True
        End Select
    End Sub

    ''' <summary>The reply to the last command, padded with zeros to n bytes.</summary>
    Public Function Read(ByVal n As Integer) As Byte()
        Dim reply() As Byte = Status().Concat(m_data).ToArray()
        Dim r(n - 1) As Byte
        Array.Copy(reply, r, Math.Min(n, reply.Length))
        Return r
    End Function
End Class
