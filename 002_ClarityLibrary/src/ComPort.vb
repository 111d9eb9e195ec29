' Wraps a SerialPort that the constructor fixes at 8 data bits, no parity, one stop bit, no
' handshake, a CR line end and 1-second timeouts. The port number and the port name are kept in
' step, so either one can be set. The line readers pull one byte at a time, skip zero bytes, and
' end on CR or LF. A read timeout throws inside ReadByte and is caught by On Error, so readers
' return instead of raising. The shared helpers fill a ComboBox or ListBox with the names of the
' ports present.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.IO.Ports
Imports System.Windows.Forms

Public Class ComPort
    Private m_port As SerialPort

    ''' <summary>
    ''' Any failure to list ports, including there being none, leaves the combo empty without
    ''' raising.
    ''' </summary>
    Public Shared Sub InitCombo(ByVal cbo As ComboBox)
        Try
            cbo.Items.Clear()

            Dim ports As String() = SerialPort.GetPortNames()
            If ports IsNot Nothing AndAlso ports.Length > 0 Then cbo.Items.AddRange(ports)
        Catch
        End Try
    End Sub

    Public Shared Sub InitList(ByVal lst As ListBox)
        Try
            lst.Items.Clear()

            Dim ports As String() = SerialPort.GetPortNames()
            If ports IsNot Nothing AndAlso ports.Length > 0 Then lst.Items.AddRange(ports)
        Catch
        End Try
    End Sub

    'One time init of internal SerialPort object with default settings.
    Public Sub New()
        m_port = New SerialPort()
        m_port.DataBits = 8
        m_port.Parity = Parity.None
        m_port.StopBits = StopBits.One
        m_port.Handshake = Handshake.None
        ' The port drops NUL bytes where it can (Mono doesn't implement it), and the read loops
        ' also skip any zero byte, so a zero never appears in a returned line.
        Try : m_port.DiscardNull = True : Catch ex As NotImplementedException : End Try
        m_port.NewLine = vbCr

        m_port.WriteBufferSize = 2048
        m_port.ReadBufferSize = 4096

        ' On these timeouts ReadByte throws, and the read loops rely on that throw to stop
        ' waiting.
        m_port.ReadTimeout = 1000
        m_port.WriteTimeout = 1000
    End Sub

    'Time to send one char at current baud rate
    Public ReadOnly Property uSecsPerChar() As Integer
        Get
            ' Values are microseconds for 10 bits (start, 8 data, stop). For example, 10/9600 s is
            ' about 1042 µs. Any rate not listed falls out of the Select and yields 0.
            Select Case m_port.BaudRate
                Case 2400
                    Return 4167
                Case 4800
                    Return 2083
                Case 9600
                    Return 1042
                Case 19200
                    Return 521
                Case 38400
                    Return 260
                Case 57600
                    Return 174
                Case 115200
                    Return 87
            End Select
        End Get
    End Property

    'Keep Clarity display hardware happy if it needs Hardware Handshaking
    Public Sub EnableDtrRts()
        m_port.DtrEnable = True
        m_port.RtsEnable = True
    End Sub

    '
    ' Auto-converting Port name/number properties
    '
    Private m_nPort As Integer 'equivalent port number of current portname

    Public Property BaudRate() As Integer
        Get
            Return m_port.BaudRate
        End Get
        Set(ByVal Rate As Integer)
            m_port.BaudRate = Rate
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return m_nPort
        End Get
        Set(ByVal nPort As Integer)
            ' Builds a Windows-style name, so Port = 3 selects "COM3".
            m_nPort = nPort
            m_port.PortName = "COM" & m_nPort.ToString()
        End Set
    End Property

    Public Property PortName() As String
        Get
            Return m_port.PortName
        End Get
        Set(ByVal value As String)
            m_port.PortName = value
            Dim bParsed As Boolean
            ' A bare number becomes a COM name: "5" sets PortName to "COM5". "COM5", or a name
            ' with no number, is kept as given.
            m_nPort = PortNameToNumber(value, bParsed)
            If Not bParsed AndAlso m_nPort > 0 Then Port = m_nPort
        End Set
    End Property

    ''' <summary>
    ''' "COM12" gives 12 with the flag set, and "7" gives 7 with the flag clear. "COMx" or "abc"
    ''' gives 0 with the flag clear, because the conversion throws before the flag is set. Negative
    ''' numbers are clamped to 0.
    ''' </summary>
    Public Shared Function PortNameToNumber(ByVal portName As String, ByRef bStartsWithCOM As Boolean) As Integer
        Dim nPort As Integer = 0
        bStartsWithCOM = False

        Try
            If portName.ToUpper().StartsWith("COM") Then
                nPort = System.Convert.ToInt32(portName.Substring(3))
                bStartsWithCOM = True
            Else
                nPort = System.Convert.ToInt32(portName)
            End If
        Catch ex As Exception
        End Try

        If nPort < 0 Then nPort = 0

        Return nPort
    End Function

    Public Property Handshake() As Handshake
        Get
            Return m_port.Handshake
        End Get
        Set(ByVal hs As Handshake)
            m_port.Handshake = hs
        End Set
    End Property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_port.IsOpen
        End Get
    End Property
    Public Property NewLine() As String
        Get
            Return m_port.NewLine
        End Get
        Set(ByVal value As String)
            m_port.NewLine = value
        End Set
    End Property

    Public Sub Close()
        m_port.Close()
    End Sub

    Public Sub Open()
        m_port.Open()
    End Sub

    Public Function ReadLine() As String
        On Error GoTo DoneOrDead 'return what we can in case of timeout

        Dim b As New Text.StringBuilder()
        Dim bDone As Boolean = False
        Dim ch As Int32

        While Not bDone
            ' A CR or LF ends the line and is not included, so a leading CR or LF returns an empty
            ' string. On timeout, the loop ends through On Error with whatever was gathered.
            ch = m_port.ReadByte()
            If ch > 0 Then
                If ch <> 13 And ch <> 10 Then
                    b.Append(Chr(ch))
                Else
                    bDone = True
                End If
            End If
        End While

        Return b.ToString()
DoneOrDead:
        If b.Length > 0 Then Return b.ToString()
        Return ""
    End Function

    'Variant used when things like this are dumped out the serial port:
    '
    '0:[NAME] CarbMon
    '[CarbMon]0:[BLANK.0] "           "
    '
    Public Function ReadLineContinuing() As String
        ' Unlike ReadLine, leading CR, LF and zero bytes are skipped, so it waits for real text. A
        ' timeout at any point discards any partial text and returns "".
        On Error GoTo DoneOrDead 'return what we can in case of timeout

        Dim b As New Text.StringBuilder()
        Dim bDone As Boolean = False
        Dim ch As Int32

        'Skip to first good CHAR while WAITING lots of chars
        While Not bDone
            ch = m_port.ReadByte()
            If ch > 0 AndAlso (ch <> 13 And ch <> 10) Then
                b.Append(Chr(ch))
                bDone = True
            End If
        End While

        'Skip to first CR or LF while WAITING lots of chars
        bDone = False
        While Not bDone
            ch = m_port.ReadByte()
            If ch > 0 Then
                If ch <> 13 And ch <> 10 Then
                    b.Append(Chr(ch))
                Else
                    bDone = True
                End If
            End If
        End While

        Return b.ToString()
DoneOrDead:
        Return ""
    End Function

    Public Sub ClearInputBuffer()
        m_port.DiscardInBuffer()
    End Sub

    Public Sub Write(ByVal sBuf As String)
        m_port.Write(sBuf)
    End Sub
    Public Sub Write(ByVal Buffer() As Byte)
        m_port.Write(Buffer, 0, Buffer.Length)
    End Sub
    Public Sub Write(ByVal Buffer() As Byte, ByVal offset As Int32, ByVal length As Int32)
        m_port.Write(Buffer, offset, length)
    End Sub

    Public Sub WriteLine(ByVal sBuf As String)
        ' Appends NewLine, which the constructor sets to a single CR.
        m_port.WriteLine(sBuf)
    End Sub

    ''' <summary>
    ''' Covers only the read timeout; the write timeout stays at the 1000 ms set in the constructor.
    ''' </summary>
    Public Property Timeout() As Int32
        Get
            Return m_port.ReadTimeout
        End Get
        Set(ByVal value As Int32)
            m_port.ReadTimeout = value
        End Set
    End Property
End Class
