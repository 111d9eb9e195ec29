' Stand-in for one display cube (a device): the state a set stores and a query returns, the
' picture on show, and what its colour sensor (CSB) counts for that picture.
Public Class Cube
    Public ReadOnly ID As String
    Public ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Lists As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Strings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Slot number to its items (symbol, value), in the order they were set.</summary>
    Public ReadOnly Slots As New Dictionary(Of Integer, List(Of KeyValuePair(Of String, String)))
    Public ReadOnly KeysPressed As New List(Of String)
    Public ReadOnly Custom() As Integer = {0, 0, 0}
    Public CustomOnShow As Boolean
    ''' <summary>CIE XYZ of the red, green and blue primaries at full drive.</summary>
    Public ReadOnly Primaries(,) As Double = {{41.2, 21.3, 1.9}, {35.8, 71.5, 11.9}, {18.0, 7.2, 94.8}}
    Private m_mailbox As List(Of Integer)
    ''' <summary>Zenrazo fields by path (the CPU part of a path written as "&lt;cpu&gt;").</summary>
    Public ReadOnly Paths As New Dictionary(Of String, String)
    Public AliveText As String = "zenrazo"
    Public Reboots As Integer
    Public ReadOnly Engine As New LedEngine

    Public Sub New(ByVal sID As String, ByVal productType As Integer, ByVal lampMinutes As Integer)
        ID = sID
        Fields("PATTERN") = "NONE"
        Fields("DLP.TEST.PATTERN") = "NONE"
        Fields("PRODUCT.TYPE") = productType.ToString()
        Fields("LAMP.ON.MINUTES") = lampMinutes.ToString()
        Fields("1336") = "7"
        Fields("CCA.ENABLE") = "1"
        Fields("CSC.ENABLE") = "1"
        Fields("UNIFORMITY.CORRECTION") = "1"
        Fields("WHITE.BOOST") = "0"
        Fields("DISPLAY.PROFILE") = "SIMULATION"
        Fields("SLOT.COUNT") = "8"
        Fields("BACKLIGHT.INTENSITY") = "255"
        Strings("PRODUCT") = "Cube type " & productType
        Paths("/output/1/lamp_state") = "on"
        Paths("/color_sensor/1/balance_status") = "ok"
        Paths("/color_sensor/1/measure") = "none"
        Paths("/output/1/display/profile") = "simulation"
        ' Margay2 layout: an RGB matrix, then a CGY matrix, as IEEE-754 bit patterns.
        Dim cal() As Single = {0.01F, 0.001F, 0, 0, 0.01F, 0, 0, 0.002F, 0.01F,
                               0.011F, 0, 0.001F, 0, 0.0105F, 0, 0.001F, 0, 0.0095F}
        Lists("CSB.CALIBRATION") = FormatList(cal.Select(Function(f) BitConverter.ToInt32(BitConverter.GetBytes(f), 0)))
        Engine.Colours = AddressOf EngineColour
    End Sub

    Public Shared Function FormatList(ByVal values As IEnumerable(Of Integer), Optional ByVal digits As Integer = 8) As String
        Return "{" & String.Join(",", values.Select(Function(v) "0x" & v.ToString("X" & digits))) & "}"
    End Function

    Public Shared Function ParseList(ByVal s As String) As Integer()
        Dim inner As String = s.Trim().TrimStart("{"c).TrimEnd("}"c)
        If inner.Trim() = "" Then Return New Integer() {}
        Return inner.Split(","c).Select(Function(t) Convert.ToInt32(t.Trim(), 16)).ToArray()
    End Function

    ''' <summary>XYZ of a colour (red, green, blue, yellow, cyan, magenta, white) over white's Y.</summary>
    Private Function EngineColour(ByVal index As Integer) As Double()
        Dim drive(,) As Integer = {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}, {1, 1, 0}, {0, 1, 1}, {1, 0, 1}, {1, 1, 1}}
        Dim whiteY As Double = Primaries(0, 1) + Primaries(1, 1) + Primaries(2, 1)
        Return Enumerable.Range(0, 3).Select(Function(k) Enumerable.Range(0, 3).Sum(Function(p) drive(index, p) * Primaries(p, k)) / whiteY).ToArray()
    End Function

    ''' <summary>Drive levels 0..1 of red, green and blue for what is on show.</summary>
    Public Function Drive() As Double()
        Select Case Fields("DLP.TEST.PATTERN").ToUpperInvariant()
            Case "CYAN" : Return {0, 1, 1}
            Case "YELLOW" : Return {1, 1, 0}
        End Select
        If CustomOnShow Then Return Custom.Select(Function(v) v / 255.0).ToArray()
        Select Case Fields("PATTERN").ToUpperInvariant()
            Case "WHITE" : Return {1, 1, 1}
            Case "RED" : Return {1, 0, 0}
            Case "GREEN" : Return {0, 1, 0}
            Case "BLUE" : Return {0, 0, 1}
            Case "NONE", "BLACK" : Return {0, 0, 0}
            Case Else : Return {0.5, 0.5, 0.5}
        End Select
    End Function

    Public Function ShownXYZ() As Double()
        Dim d() As Double = Drive()
        Dim xyz(2) As Double
        For i As Integer = 0 To 2
            xyz(i) = d(0) * Primaries(0, i) + d(1) * Primaries(1, i) + d(2) * Primaries(2, i)
        Next
        Return xyz
    End Function

    ''' <summary>
    ''' The sensor counts {Fx1, Fx2, Fy, Fz} whose calibration (the matrix for the colour on show)
    ''' gives back the XYZ on show; Fx1 + 1.666 * Fx2 carries X.
    ''' </summary>
    Public Function MeasureCounts() As Integer()
        Dim cal() As Single = ParseList(Lists("CSB.CALIBRATION")).Select(Function(i) BitConverter.ToSingle(BitConverter.GetBytes(i), 0)).ToArray()
        Dim d() As Double = Drive()
        Dim lit As Integer = d.Count(Function(v) v > 0)
        Dim m(8) As Double
        For i As Integer = 0 To 8
            If cal.Length < 18 OrElse (lit = 1) Then
                m(i) = cal(i)
            ElseIf lit = 2 Then
                m(i) = cal(i + 9)
            Else
                m(i) = 0.5 * (cal(i) + cal(i + 9))
            End If
        Next
        Dim f() As Double = Solve(m, ShownXYZ())
        Dim fx2 As Integer = CInt(Math.Round(f(0) / 10))
        Return {CInt(Math.Round(f(0) - 1.666 * fx2)), fx2, CInt(Math.Round(f(1))), CInt(Math.Round(f(2)))}
    End Function

    ''' <summary>Solves m * f = v for f, m a 3x3 matrix by rows.</summary>
    Private Shared Function Solve(ByVal m() As Double, ByVal v() As Double) As Double()
        Dim det As Double = m(0) * (m(4) * m(8) - m(5) * m(7)) - m(1) * (m(3) * m(8) - m(5) * m(6)) + m(2) * (m(3) * m(7) - m(4) * m(6))
        Dim f(2) As Double
        For col As Integer = 0 To 2
            Dim a() As Double = CType(m.Clone(), Double())
            For row As Integer = 0 To 2
                a(row * 3 + col) = v(row)
            Next
            f(col) = (a(0) * (a(4) * a(8) - a(5) * a(7)) - a(1) * (a(3) * a(8) - a(5) * a(6)) + a(2) * (a(3) * a(7) - a(4) * a(6))) / det
        Next
        Return f
    End Function

    ''' <summary>CCA download: 65535 starts a table, then its values follow one by one.</summary>
    Public Sub MailboxWrite(ByVal value As Integer)
        If value = &HFFFF Then
            m_mailbox = New List(Of Integer)
        ElseIf m_mailbox IsNot Nothing Then
            m_mailbox.Add(value)
            Lists("CCA.VALUES(1)") = FormatList(m_mailbox, 4)
        End If
    End Sub
End Class
