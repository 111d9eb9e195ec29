' Drives a device through ASCII command lines addressed by a two-character cube address, over a
' serial port, a UDP socket or a TCP connection. Each Open method first closes whatever is open,
' and IsOpenRs232, IsOpenUDP and IsOpenTCP choose the path WriteLine and ReadReply take. The
' prefix wrappers build lines such as "OP 01 NAME(X)=5" through XX_Send or XX_Get, which call
' WriteLine and then ReadReply, so each reply is read straight after its command. Over UDP the
' reply is fetched inside WriteLine and parked in s_LastReply until it is read. Most members trap
' errors and return an empty string or False.
Option Explicit On
Option Strict On 

Imports System
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO.Ports

Public Class ClarityASCII

    ''' <summary>
    ''' Latest reply line. WriteLine clears it, the UDP path fills it during WriteLine, and serial
    ''' reads store the raw line here; UDP reads consume and clear it.
    ''' </summary>
    Dim s_LastReply As String
    ''' <summary>
    ''' ID and symbol parsed by ReadReply from the part of a reply left of "=", cleared on each
    ''' ReadReply.
    ''' </summary>
    Dim s_LastID As String
    Dim s_LastSymbol As String

    Public Const MIN_DELAY_MS As Integer = 50
    Public Const MIN_TIMEOUT_MS As Integer = 50
    Public Const MAX_TIMEOUT_MS As Integer = 10000

    Private s_Port As New ComPort           ' serial port comms
    Private s_UDP As UDP_Helper             ' IP/UDP socket
    Private s_TCP As SimpleTcpConnection    ' TCP connection
    Private m_Addr As String
    Private m_bHasReplied As Boolean        '  set true when cube has ever sent a valid reply
    ''' <summary>
    ''' Post-write pause and serial timeout; both start at their minimums.
    ''' </summary>
    Private m_nDelayMs As Integer = MIN_DELAY_MS
    Private m_nTimeoutMs As Integer = MIN_TIMEOUT_MS
    Public Log As IOLog
    ''' <summary>
    ''' Length of the last line written, including CR LF, which SleepBeforeRead uses as its minimum
    ''' reply size.
    ''' </summary>
    Private s_LastNwritten As Integer

    '''' sleep for nMs milliseconds
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    '''' sleep for nMs milliseconds (async), returns when specified
    Private Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    ''' <summary>
    ''' True only for exactly two characters that are "--" or that each pass ValidCubeAddrChar. For
    ''' example, "0*" is valid while "A" and "ABC" fail the length test; Nothing has length 0 and
    ''' fails too.
    ''' </summary>
    Shared Function ValidCubeAddress(ByVal sAddr As String) As Boolean
        On Error GoTo ErrorHandler
        If Len(sAddr) = 2 Then
            If StrComp(sAddr, "--", vbTextCompare) = 0 Then Return True
            Dim sUp As String = sAddr.ToUpper         'letters must be uppercase
            Dim ch As Char = sUp.Chars(0)
            Dim dh As Char = sUp.Chars(1)
            Return ValidCubeAddrChar(ch) AndAlso ValidCubeAddrChar(dh)
        End If
ErrorHandler:
        Return False
    End Function

    Private Shared Function ValidCubeAddrChar(ByVal ch As Char) As Boolean
        On Error GoTo ErrorHandler
        ' Letters, digits and "*" are accepted; "*" marks a wildcard address.
        Return Char.IsLetterOrDigit(ch) OrElse ch = "*"c
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' Compares without regard to case against the nine ROW.COLUMN names; anything else, including
    ''' Nothing, falls through and returns the default False.
    ''' </summary>
    Shared Function ValidPosition(ByVal sPos As String) As Boolean
        On Error GoTo ErrorHandler
        If StrComp(sPos, "UPPER.LEFT", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "UPPER.CENTER", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "UPPER.RIGHT", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "MID.LEFT", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "MID.CENTER", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "MID.RIGHT", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "LOWER.LEFT", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "LOWER.CENTER", vbTextCompare) = 0 Then Return True
        If StrComp(sPos, "LOWER.RIGHT", vbTextCompare) = 0 Then Return True
ErrorHandler:
    End Function

    '''' EVENTS

    Public Event Wrote(ByVal sWrote As String)
    Public Event Reply(ByVal sReply As String)
    Public Event Discarded(ByVal sDiscarded As String)

    Public Sub New()
        MyBase.New()
        m_Addr = "--"
        m_bHasReplied = False                   ' default
    End Sub


    '''' PROPERTIES - PUBLIC 

    ReadOnly Property Baud() As Integer
        Get
            Baud = s_Port.BaudRate
        End Get
    End Property

    ReadOnly Property Port() As Integer
        Get
            Port = s_Port.Port
        End Get
    End Property

    ReadOnly Property IsOpen() As Boolean
        Get
            ' Or evaluates both sides, so IsOpenRs232 and IsOpenWallNet are both checked on every
            ' call.
            IsOpen = IsOpenRs232 Or IsOpenWallNet
        End Get
    End Property

    ReadOnly Property IsOpenRs232() As Boolean
        Get
            IsOpenRs232 = s_Port.IsOpen
        End Get
    End Property

    ReadOnly Property IsOpenWallNet() As Boolean
        Get
            IsOpenWallNet = IsOpenUDP OrElse IsOpenTCP
        End Get
    End Property

    ReadOnly Property IsOpenUDP() As Boolean
        Get
            ' The UDP link counts as open as soon as the helper object exists, since opening it
            ' sends nothing.
            IsOpenUDP = (Not s_UDP Is Nothing)
        End Get
    End Property

    ReadOnly Property IsOpenTCP() As Boolean
        Get
            IsOpenTCP = (Not s_TCP Is Nothing)
        End Get
    End Property

    ReadOnly Property LastID() As String
        Get
            On Error GoTo ErrorHandler
            Return s_LastID
ErrorHandler:
        End Get
    End Property

    ReadOnly Property LastSymbol() As String
        Get
            On Error GoTo ErrorHandler
            Return s_LastSymbol
ErrorHandler:
        End Get
    End Property

    Property Timeout() As Integer
        Get
            Return m_nTimeoutMs
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values are replaced by MIN_TIMEOUT_MS rather than clamped, so 20000
            ' becomes 50, not 10000. The result is always pushed to the serial port.
            If value >= MIN_TIMEOUT_MS AndAlso value <= MAX_TIMEOUT_MS Then
                m_nTimeoutMs = value
            Else
                m_nTimeoutMs = MIN_TIMEOUT_MS
            End If
            s_Port.Timeout = m_nTimeoutMs
        End Set
    End Property

    ReadOnly Property WallNetIP() As String
        Get
            On Error GoTo ErrorHandler
            ' With neither network link open, the getter returns Nothing.
            If IsOpenUDP Then
                Return s_UDP.toAddr.ToString
            ElseIf IsOpenTCP Then
                WallNetIP = s_TCP.IpAddr
            End If
ErrorHandler:
        End Get
    End Property


    Property DelayMs() As Integer
        Get
            Return m_nDelayMs
        End Get
        Set(ByVal value As Integer)
            ' Values at or below MIN_DELAY_MS become MIN_DELAY_MS, so 10 becomes 50.
            If value > MIN_DELAY_MS Then
                m_nDelayMs = value
            Else
                m_nDelayMs = MIN_DELAY_MS
            End If
        End Set
    End Property

    Property HasReplied() As Boolean
        Get
            Return m_bHasReplied
        End Get
        Set(ByVal value As Boolean)
            ' Assigning either True or False clears the flag.
            m_bHasReplied = False
        End Set
    End Property

    Property CubeAddress() As String
        Get
            Return m_Addr
        End Get
        Set(ByVal value As String)
            ' Only the length is checked, not ValidCubeAddress; a new address clears m_bHasReplied
            ' so the flag refers to the device at that address.
            If Len(value) = 2 Then           'ignore invalid inputs
                m_Addr = value
                m_bHasReplied = False        'reset status
            End If
        End Set
    End Property

    '''' METHODS - PUBLIC

    '''' close whichever port is open
    Public Sub Close()
        On Error GoTo ErrorHandler
        ' At most one transport is open, so closing serial or both network links covers every
        ' case.
        If IsOpenRs232 Then
            CloseSerialPort()
        Else
            CloseWallNet()
        End If
ErrorHandler:
    End Sub

    '''' close the serial port 
    Public Sub CloseSerialPort()
        On Error GoTo ErrorHandler
        s_Port.Close()
        m_bHasReplied = False
ErrorHandler:
    End Sub

    '''' close any ethernet port 
    Public Sub CloseWallNet()
        On Error GoTo ErrorHandler
        ' In a single-line If, the statements after the colon are also conditional, so the field
        ' is set to Nothing only when it was set.
        If Not s_UDP Is Nothing Then s_UDP.Close() : s_UDP = Nothing
        If Not s_TCP Is Nothing Then s_TCP.Close() : s_TCP = Nothing
        m_bHasReplied = False
ErrorHandler:
    End Sub

    '''' open the communications port at rate iBaud, for syncing sender timing
    Public Function OpenSerialPort(ByVal iPort As Integer, ByVal iBaud As Integer) As Boolean
        On Error GoTo ErrorHandler
        ' Any open link is closed first, so serial and network are never open together.
        If IsOpen Then Close() : Debug.Print("")
        s_Port.Port = iPort
        s_Port.BaudRate = iBaud
        s_Port.Open()
        Return s_Port.IsOpen
ErrorHandler:
        Return False
    End Function

    '''' open port to a Clarity over Ethernet
    Public Function OpenWallNetTCP(ByVal strIPAddress As String) As Boolean
        Dim b As Boolean
        On Error GoTo ErrorHandler
        If IsOpen Then Close()

        s_TCP = New SimpleTcpConnection
        ' TCP port 57 is the same port UDP_Helper uses by default; a failed open leaves s_TCP
        ' Nothing, so IsOpenTCP stays False.
        b = s_TCP.Open(strIPAddress, 57)
        If Not b Then s_TCP = Nothing
        Return b
ErrorHandler:
        If Not s_TCP Is Nothing Then s_TCP.Close() : s_TCP = Nothing
        Return False
    End Function

    Public Function OpenWallNetUDP(ByVal strIPAddress As String) As Boolean
        On Error GoTo ErrorHandler
        If IsOpen Then Close()

        s_UDP = New UDP_Helper
        ' No packet is sent here. Success only means the address parsed. An unparsable address
        ' lands at ErrorHandler and returns False.
        s_UDP.toAddr = System.Net.IPAddress.Parse(strIPAddress)
        Return True
ErrorHandler:
        If Not s_UDP Is Nothing Then s_UDP.Close() : s_UDP = Nothing
        Return False
    End Function

    Public Function KY_Send(ByVal sKeyName As String) As String
        Return XX_Send("KY", sKeyName)
    End Function

    Public Function OP_Send(ByVal sOpName As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
        Return XX_Send("OP", sOpName, sTarget, sValue)
    End Function

    Public Function OP_Get(ByVal sOpName As String, Optional ByVal sTarget As String = "") As String
        Return XX_Get("OP", sOpName, sTarget)
    End Function


    Public Function LI_Get(ByVal sOpName As String, Optional ByVal sTarget As String = "") As String
        Return XX_Get("LI", sOpName, sTarget)
    End Function

    Public Function LI_Send(ByVal sOpName As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
        Return XX_Send("LI", sOpName, sTarget, sValue)
    End Function

    Public Function SL_Send(ByVal sOpName As String, ByVal nSlot As Integer) As String
        On Error GoTo ErrorHandler
        ' The slot number goes in brackets before the op name, so slot 3 and "PLAY" at address 01
        ' send "SL 01 [3]PLAY".
        Return XX_Send("SL", "[" & nSlot.ToString & "]" & sOpName)
ErrorHandler:
        Return ""
    End Function

    Public Function SL_Get(ByVal sOpName As String, Optional ByVal nSlot As Integer = 0, Optional ByVal nItem As Integer = 0, Optional ByRef sSymbol As String = Nothing) As String
        On Error GoTo ErrorHandler

        Dim sTarget As String
        ' A slot of 0 or less sends the bare op name as the target.
        If nSlot > 0 Then sTarget = "[" & nSlot.ToString & "]" & sOpName Else sTarget = sOpName

        Dim sItem As String
        ' The item number is sent as the parenthesized argument when it is positive, or always for
        ' "ITEM". For example, SL_Get("ITEM", 2) sends "SL 01 [2]ITEM(0)?".
        If nItem > 0 Or sOpName.ToUpper = "ITEM" Then sItem = nItem.ToString Else sItem = ""
        Dim s As String = XX_Get("SL", sTarget, sItem)
        ' sSymbol is filled only when the caller passes a non-Nothing string, so omitting it skips
        ' the copy.
        If Not (sSymbol Is Nothing) Then
            sSymbol = s_LastSymbol
        End If
        Return s
ErrorHandler:
        Return ""
    End Function


    Public Function VR_Get(ByVal sVarName As String) As String
        Return XX_Get("VR", sVarName)
    End Function

    '''' send a generic get
    Public Function XX_Get(ByVal sPrefix As String, ByVal sOpName As String, Optional ByVal sTarget As String = "") As String
        On Error GoTo ErrorHandler
        Dim sAddr As String
        ' A query must come from one device, so a wildcard address is replaced by "--"; sends keep
        ' the wildcard.
        If InStr(m_Addr, "*") > 0 Then
            sAddr = "--"                             ' never query a wildcard
        Else
            sAddr = m_Addr
        End If

        ' For example, XX_Get("OP", "NAME", "X") at address 01 writes "OP 01 NAME(X)?".
        Dim strWrite As String = sPrefix & " " & sAddr & " " & sOpName
        If Len(sTarget) > 0 Then strWrite = strWrite & "(" & sTarget & ")"
        strWrite = strWrite & "?"

        WriteLine(strWrite)
        Return ReadReply()
ErrorHandler:
        Return ""
    End Function

    '''' send a generic op
    Public Function XX_Send(ByVal sPrefix As String, ByVal sOpName As String, Optional ByVal sTarget As String = "", Optional ByVal sValue As String = "") As String
        On Error GoTo ErrorHandler
        ' Unlike XX_Get, the address is used as set, wildcards included; XX_Send("OP", "NAME",
        ' "X", "5") writes "OP 01 NAME(X)=5", and an empty value omits "=".
        Dim sWrite As String = sPrefix & " " & m_Addr & " " & sOpName
        If Len(sTarget) > 0 Then sWrite = sWrite & "(" & sTarget & ")"
        If Len(sValue) > 0 Then sWrite = sWrite & "=" & sValue

        WriteLine(sWrite)
        Return ReadReply()
ErrorHandler:
        Return ""
    End Function

    ''' <summary>
    ''' Reads one raw line, trimmed, with no ID, symbol or quote parsing. TCP waits only
    ''' MIN_TIMEOUT_MS here, while ReadReply uses Timeout.
    ''' </summary>
    Public Function ReadLine() As String
        Try
            ReadLine = ""
            If IsOpen Then
                '   read one line
                Dim sResult As String = ""
                If IsOpenRs232() Then
                    sResult = s_Port.ReadLine().Trim        ' trim leading blanks
                ElseIf IsOpenUDP() Then
                    sResult = s_LastReply.Trim          ' grab last dgam, clean up, and clear
                    s_LastReply = ""
                ElseIf IsOpenTCP Then
                    sResult = s_TCP.ReadStringASCII(MIN_TIMEOUT_MS)
                End If

                '   watch for has ever responded
                If Not Log Is Nothing Then Log.RecordInput(sResult)
                If Not m_bHasReplied Then m_bHasReplied = (sResult.Length > 0)
                RaiseEvent Reply(sResult)
                ReadLine = sResult
            End If
        Catch ex As Exception
            ReadLine = ""
        End Try
    End Function

    '''' read until a <cr><lf> chars are received
    Public Function ReadReply(Optional ByVal nCharsExpected As Integer = 0) As String
        ' Reads one reply from the open transport and splits "prefix address symbol=value" into
        ' LastID, LastSymbol and the value, then strips surrounding quotes from the value. Any
        ' exception gives an empty string.
        Try
            ReadReply = ""
            If IsOpen Then
                '   read a line, if possible
                Dim sResult As String = ""
                Dim sWhole As String
                Dim nEqual As Integer
                Dim sLeft As String
                Dim sQuote As String = """"

                If IsOpenRs232() Then
                    ' Serial and TCP wait out the estimated transfer time first; UDP already holds
                    ' its reply from WriteLine.
                    SleepBeforeRead(nCharsExpected)
                    sResult = s_Port.ReadLine()
                    s_LastReply = sResult
                ElseIf IsOpenUDP() Then
                    sResult = s_LastReply           ' grab last dgam and clear
                    s_LastReply = ""
                ElseIf IsOpenTCP Then
                    SleepBeforeRead(nCharsExpected)
                    sResult = s_TCP.ReadStringASCII(m_nTimeoutMs)
                End If


                If Not Log Is Nothing Then Log.RecordInput(sResult)

                ' parse and save the ID and SYMBOL
                s_LastID = ""
                s_LastSymbol = ""

                sWhole = sResult

                ' parse the equals
                nEqual = InStr(sWhole, "=")
                ' Trace for "OP 01 NAME=5": sLeft is "OP 01 NAME", which becomes "OP01NAME"
                ' without blanks; chars 3-4 give ID "01", the rest gives symbol "NAME", and the
                ' value "5" is kept. A left part of four characters or fewer leaves the ID and
                ' symbol empty.
                If nEqual > 0 Then
                    sLeft = Left(sWhole, nEqual - 1)
                    Dim sRight As String = Mid(sWhole, nEqual + 1)
                    If sLeft.Length > 4 Then
                        Dim sNoBlanks As String = sLeft.Replace(" ", "")
                        s_LastID = Mid(sNoBlanks, 3, 2)         '  3rd and 4th char
                        s_LastSymbol = Mid(sNoBlanks, 5)        ' rest
                    End If
                    sWhole = sRight
                End If

                'lop off any echo
                sWhole = sWhole.Trim
                ' A value such as "abc" in double quotes comes back as abc; a lone leading quote
                ' is kept, since InStrRev then returns 1. An empty value makes Substring throw, so
                ' the Catch returns an empty string and Reply is not raised.
                If sWhole.Substring(0, 1) = sQuote Then
                    nEqual = InStrRev(sWhole, sQuote)
                    If nEqual > 1 Then
                        sWhole = sWhole.Substring(1, nEqual - 2)
                    End If
                End If
                If Not m_bHasReplied Then m_bHasReplied = (sWhole.Length > 0)
                ' Listeners get the raw line, while the caller gets the parsed value.
                RaiseEvent Reply(sResult)
                ReadReply = sWhole
            End If
        Catch ex As Exception
            Debug.Print("Exception in ReadReply : " + ex.Message)
            ReadReply = ""
        End Try
    End Function

    ''' <summary>
    ''' A case-insensitive text match on sValue wins first; otherwise the reply must convert with
    ''' CInt to nValue. A non-numeric reply jumps to the handler and returns False, and so does an
    ''' empty one.
    ''' </summary>
    Public Function ReplyIs(ByVal sReply As String, ByVal nValue As Integer, Optional ByVal sValue As String = "") As Boolean
        On Error GoTo ErrorHandler
        If Len(sReply) > 0 Then
            If Len(sValue) > 0 Then
                If StrComp(sReply, sValue, vbTextCompare) = 0 Then Return True
            End If
            Return CInt(sReply) = nValue
        End If
ErrorHandler:
    End Function

    Public Function ReplyIsNot(ByVal sReply As String, ByVal nValue As Integer, Optional ByVal sValue As String = "") As Boolean
        ' An empty reply is neither "is" nor "is not", so both return False for it.
        Return (sReply.Length > 0) AndAlso Not ReplyIs(sReply, nValue, sValue)
    End Function

    '''' send a generic str get
    Public Function ST_Get(ByVal sStrName As String) As String
        On Error GoTo ErrorHandler
        Dim sAddr As String
        ' Same wildcard rule as XX_Get.
        If InStr(m_Addr, "*") > 0 Then
            sAddr = "--"                             ' never query a wildcard
        Else
            sAddr = m_Addr
        End If

        Dim sWrite As String = "ST " & sAddr & " " & sStrName & "?"
        WriteLine(sWrite)
        Return ReadReply()
ErrorHandler:
    End Function

    Public Sub setAddress(ByVal newAddress As String)
        m_Addr = newAddress
    End Sub

    '''' send a generic str set
    Public Function ST_Set(ByVal sStrName As String, ByVal sString As String) As String
        On Error GoTo ErrorHandler
        ' exchange inner quotes for a ' chars
        Dim sTemp As String
        ' Embedded double quotes become apostrophes so the value stays one quoted string: "say
        ' "hi"" is sent as ST 01 TITLE="say 'hi'".
        If InStr(sString, """") > 0 Then
            sTemp = sString
            sTemp = sTemp.Replace(""""c, "'"c)
        Else
            sTemp = sString
        End If

        Dim sWrite As String = "ST " & m_Addr & " " & sStrName & "=""" & sTemp & """"
        WriteLine(sWrite)
        Return ReadReply()
ErrorHandler:
    End Function

    '''' sleep a short time after write
    Private Sub SleepAfterWrite(ByVal nCharsWritten As Integer)
        s_LastNwritten = nCharsWritten
        ' The wait is twice the line's transfer time at the serial port's per-character rate, but
        ' never less than m_nDelayMs or MIN_DELAY_MS. If uSecsPerChar were 1000, a 12-char line
        ' would give 24 ms and the sleep would be 50 ms. The TCP path also uses this serial-based
        ' estimate.
        Dim uSecs As Integer = s_Port.uSecsPerChar * nCharsWritten  ' compute bits' time
        Dim nMs As Integer = CInt(2 * uSecs / 1000)                 ' add 1 bit buffer at each end
        Dim nDelay As Integer = CInt(IIf(nMs > m_nDelayMs, nMs, m_nDelayMs))
        If nDelay < MIN_DELAY_MS Then nDelay = MIN_DELAY_MS
        System.Threading.Thread.Sleep(nDelay)
    End Sub

    '''' sleep a short time before reading reply 
    Private Sub SleepBeforeRead(ByVal nCharsExpected As Integer)
        ' The larger of the last write length and the expected reply size is used, so a reply is
        ' assumed at least as long as its command.
        Dim nReply As Integer = CInt(IIf(s_LastNwritten > nCharsExpected, s_LastNwritten, nCharsExpected))
        Dim uSecs As Integer = s_Port.uSecsPerChar * nReply      ' compute bits' time
        Dim nMs As Integer = CInt(2 * uSecs / 1000)              ' add 1 each char at each end
        If nMs > 0 Then
            System.Threading.Thread.Sleep(nMs)
        End If
    End Sub

    '''' write a command line string to serial port, with returnd and time delay
    Public Sub WriteLine(ByVal sStr As String)
        On Error GoTo ErrorHandler
        If IsOpen Then
            ' Clearing here stops an old reply from being taken as the answer to this command.
            s_LastReply = ""        ' reset

            If Not Log Is Nothing Then Log.RecordOutput(sStr)

            If IsOpenRs232() Then
                ' Stale input is dropped so the next ReadLine returns the reply to this command.
                s_Port.ClearInputBuffer()
                s_Port.Write(sStr & vbCrLf)
                SleepAfterWrite(sStr.Length + 2)        ' bytes sent

            ElseIf IsOpenUDP() Then
                Dim sRecv As String = ""
                ' The UDP reply arrives inside RoundTrip. A reply starting with "# ERR" clears
                ' HasReplied and leaves s_LastReply empty, so the following read returns an empty
                ' string.
                If s_UDP.RoundTrip(sStr & vbCrLf, sRecv) Then
                    ' catch and handle spaerate errors for ui
                    If InStr(sRecv, "# ERR") = 1 Then
                        m_bHasReplied = False
                    Else
                        s_LastReply = sRecv
                    End If

                End If

            ElseIf IsOpenTCP() Then
                ' Unread TCP input is drained and reported through Discarded before the command is
                ' written.
                Dim sDiscarded As String = s_TCP.DiscardInput()
                If sDiscarded <> Nothing Then
                    If sDiscarded.Length > 0 Then RaiseEvent Discarded(sDiscarded)
                End If
                s_TCP.WriteLine(sStr)
                SleepAfterWrite(sStr.Length + 2)        ' bytes sent

            End If
            ' Raised once for each line written, on every transport.
            RaiseEvent Wrote(sStr)
        End If
ErrorHandler:
    End Sub

    '''' HELPER CLASS FOR UDP I/O

    Private Class UDP_Helper
        ''' <summary>
        ''' The helper's timeout is separate from the outer Timeout property and bounds both the
        ''' send wait and the reply wait.
        ''' </summary>
        Public nTimeoutMs As Integer
        Public toAddr As IPAddress      ' remote address
        Public toPort As Integer        ' usuually 57
        ''' <summary>
        ''' The socket is created and bound when the helper is constructed, so it exists before any
        ''' send.
        ''' </summary>
        Private s_sock As Socket = New Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Dgram, Sockets.ProtocolType.Udp)
        ''' <summary>
        ''' Shared by every helper instance and reset after each wait.
        ''' </summary>
        Private Shared sendDone As New ManualResetEvent(False)
        ''' <summary>
        ''' A receive left pending by a call that timed out; the next call waits on it.
        ''' </summary>
        Private s_rsPending As ReadState

        ''' async callback and helper class
        Private Shared Sub RecvFromCallback(ByVal ar As IAsyncResult)
            ' Runs when a datagram arrives. The reply is decoded as ASCII, and recvDone is set in
            ' Finally so a waiter is released even if EndReceiveFrom throws.
            Dim rs As ReadState = CType(ar.AsyncState, ReadState)
            Try
                Dim remoteEP As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim numBytesRead As Integer = rs.sock.EndReceiveFrom(ar, remoteEP)
                If numBytesRead > 0 Then
                    rs.strReply = System.Text.Encoding.ASCII.GetString(rs.buffer, 0, numBytesRead)
                End If
            Catch ex As Exception
            Finally
                rs.recvDone.Set()
            End Try
        End Sub

        '''' async callback and helper class
        Private Shared Sub SendToCallback(ByVal ar As IAsyncResult)
            Try
                Dim sock As Socket = CType(ar.AsyncState, Socket)
                sock.EndSend(ar)
                ' The shared event is set only after EndSend succeeds, so a failed send lets
                ' RoundTrip time out.
                sendDone.Set()
            Catch ex As Exception
            End Try
        End Sub

        ''' class to manage reply
        Private Class ReadState
            Public sock As Socket
            ''' <summary>
            ''' Receive buffer for one datagram, 256 bytes long.
            ''' </summary>
            Public buffer(255) As Byte
            Public strReply As String
            Public recvDone As New ManualResetEvent(False)
        End Class

        Public Sub Close()
            On Error GoTo ErrorHandler
            s_sock.Close()
ErrorHandler:
        End Sub

        Public Sub New()
            On Error GoTo ErrorHandler
            ' Defaults are a 1000 ms wait and port 57. Broadcast is enabled so toAddr may be a
            ' broadcast address, and binding to port 0 lets the system pick a local port.
            nTimeoutMs = 1000
            toPort = 57
            s_sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            Dim epLocal As EndPoint = New IPEndPoint(IPAddress.Any, 0)   ' pick one for us
            s_sock.Bind(epLocal)
ErrorHandler:
        End Sub

        Public Function RoundTrip(ByVal strSend As String, ByRef strRecv As String) As Boolean
            Try
                ' point to the REMOTE device that originally sent it and set up to receive it back from 
                Dim remoteEP As EndPoint = New IPEndPoint(toAddr, toPort)
                Dim toEP As EndPoint = New IPEndPoint(IPAddress.Any, 0)   ' first from anyone

                ' setup to receive answer. A receive that a late reply completed is dropped, with
                ' any other pending input, so each command reads its own answer.
                If s_rsPending Is Nothing OrElse s_rsPending.recvDone.WaitOne(0, False) Then
                    While s_sock.Available > 0
                        s_sock.Receive(New Byte(255) {})
                    End While
                    s_rsPending = New ReadState
                    s_rsPending.sock = s_sock
                    s_sock.BeginReceiveFrom(s_rsPending.buffer, 0, s_rsPending.buffer.Length, SocketFlags.None, toEP, AddressOf RecvFromCallback, s_rsPending)
                End If
                Dim rs As ReadState = s_rsPending

                '''' write - send cmd async and wait for it to send (short time o/w)
                Dim abSend() As Byte = System.Text.Encoding.ASCII.GetBytes(strSend)
                s_sock.BeginSendTo(abSend, 0, abSend.Length, SocketFlags.None, remoteEP, AddressOf SendToCallback, s_sock)
                ' The event is reset right after the wait, so the next call, even from another
                ' helper, starts from unsignalled.
                Dim bSendOk As Boolean = sendDone.WaitOne(nTimeoutMs, False) : sendDone.Reset()
                If bSendOk Then
                    '''' read - wait until we get the reply, or time out
                    Dim bRecvOk As Boolean = rs.recvDone.WaitOne(nTimeoutMs, False)
                    ' A receive that timed out stays in s_rsPending, so the next call waits on it
                    ' instead of starting another.
                    If bRecvOk Then s_rsPending = Nothing
                    If bRecvOk AndAlso Not rs.strReply Is Nothing Then
                        If rs.strReply.Length > 0 Then
                            strRecv = rs.strReply
                            Return True
                        End If
                    End If
                    ' Reached when no reply came within nTimeoutMs or the reply was empty; an
                    ' exception also returns False through the default result.
                    Return False        ' some kind of processing issue
                End If
                Return False  ' couln't send
            Catch ex As Exception

            End Try
        End Function

    End Class

End Class
