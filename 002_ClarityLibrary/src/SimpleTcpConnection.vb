' Wraps a TcpClient for line-oriented ASCII exchange with one host given as a literal IP address.
' Open first calls Close, then connects in one of two ways: a blocking connect, or an asynchronous
' connect that it polls against ConnectTimeout. _bConnected records whether the connect succeeded,
' and IsOpen reports it. WriteLine, ReadStringASCII and DiscardInput all work on the client's
' stream and pass exceptions to ReportException rather than throwing. Callers therefore learn of a
' failure only through return values or the report. Open must succeed before the read and write
' calls have a stream to use.
Option Strict On
Imports System.Net.Sockets
Imports System.Text
Public Class SimpleTcpConnection
    Private _client As TcpClient
    Private _ipAddress As System.Net.IPAddress
    ''' <summary>
    ''' Set only after a connect completes and cleared only by Close, so it stays true if the peer
    ''' later disconnects.
    ''' </summary>
    Private _bConnected As Boolean
    ''' <summary>
    ''' Milliseconds for Open to wait; zero selects a blocking connect with no limit.
    ''' </summary>
    Private _timeout As Integer

    ' The timeout support on this class is experimental.
    Public Property ConnectTimeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 0 to 119999 are ignored without error and the previous timeout stays,
            ' so setting 120000 keeps the old value.
            If Value >= 0 And Value < 120000 Then
                _timeout = Value
            End If
        End Set
    End Property
    Public ReadOnly Property DataAvailable() As Boolean
        Get
            ' A closed connection, or a stream that throws because the socket is gone, both read
            ' as no data.
            Try
                If IsOpen Then Return _client.GetStream().DataAvailable
            Catch
                Return False
            End Try
            Return False
        End Get
    End Property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _bConnected
        End Get
    End Property
    Public ReadOnly Property IpAddr() As String
        Get
            ' Throws if Open was never called, since _ipAddress is only set there; after a failed
            ' parse it still holds the previous address.
            Return _ipAddress.ToString()
        End Get
    End Property
    Public Function Open(ByVal ipAddr As String, ByVal port As Integer) As Boolean
        Dim iResult As IAsyncResult
        Dim i As Integer
        ' Dropping any earlier connection first means a repeated Open releases the previous client
        ' and starts with IsOpen false.
        Close()
        Try
            ' Only literal IP addresses are accepted; a host name makes Parse throw, which reaches
            ' the Catch and returns False.
            _ipAddress = Net.IPAddress.Parse(ipAddr)
            _client = New TcpClient()
            If _timeout = 0 Then
                Dim ep As New System.Net.IPEndPoint(_ipAddress, port)
                _client.Connect(ep)
                _bConnected = True
            Else
                ' This thread polls the pending connect every 50 ms and adds the elapsed time to
                ' i; with ConnectTimeout 200 it gives up after four sleeps, closes the client and
                ' returns False.
                iResult = _client.BeginConnect(_ipAddress, port, Nothing, Nothing)
                Do While Not iResult.IsCompleted
                    System.Threading.Thread.Sleep(50)
                    i += 50
                    If i >= _timeout Then
                        Close()
                        Return False
                    End If
                Loop
                ' EndConnect rethrows any connect error, such as a refused connection, so the
                ' Catch handles it and the connection is not marked open.
                _client.EndConnect(iResult)
                _bConnected = True
            End If
        Catch ex As Exception
            ReportException("Unable to open " & ipAddr & ":" & port.ToString, ex)
            Close()
        End Try
        Return _bConnected
    End Function
    Public Sub Close()
        Try
            ' With no client this throws and the empty Catch absorbs it. A client that never
            ' connected has no stream but is still closed. Finally always clears the state.
            If _client.Connected Then _client.GetStream().Close()
            _client.Close()
        Catch
        Finally
            _client = Nothing
            _bConnected = False
        End Try
    End Sub
    ''' <summary>
    ''' Drains the bytes already buffered on the stream and returns them as ASCII text; it never
    ''' waits for more data to arrive.
    ''' </summary>
    Public Function DiscardInput() As String
        Dim ns As NetworkStream
        Dim dataBytes() As Byte
        Dim nOffset As Integer
        Dim nLen As Integer
        Dim sb As StringBuilder
        ' Stays Nothing, not an empty string, when nothing is pending or the client is missing,
        ' unlike ReadStringASCII.
        DiscardInput = Nothing
        Try
            ns = _client.GetStream()
            If (ns.DataAvailable) Then
                sb = New StringBuilder(256)
                While ns.DataAvailable
                    ' The bound is an upper index, so the buffer holds ReceiveBufferSize plus one
                    ' bytes; it is rebuilt on each pass.
                    ReDim dataBytes(_client.ReceiveBufferSize)
                    nOffset = 0
                    nLen = ns.Read(dataBytes, nOffset, dataBytes.Length)
                    If nLen > 0 Then
                        sb.Append(System.Text.Encoding.ASCII.GetString(dataBytes, nOffset, nLen))
                    End If
                End While
                DiscardInput = sb.ToString
            End If
        Catch ex As Exception
            ReportException("Error while discarding input", ex)
        End Try
    End Function
    Public Sub WriteLine(ByVal sLine As String)
        Dim ns As NetworkStream
        Dim dataBytes() As Byte
        Dim nOffset As Integer
        Try
            ns = _client.GetStream
            nOffset = 0
            ' Each line ends with a single line feed and no carriage return; the ASCII encoder
            ' writes non-ASCII characters as question marks.
            sLine = sLine & ControlChars.Lf
            dataBytes = System.Text.Encoding.ASCII.GetBytes(sLine)
            ns.Write(dataBytes, nOffset, dataBytes.Length)
        Catch ex As Exception
            ReportException("Error while writing line", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Waits up to nMsTimeout milliseconds for the first data, then reads until the stream reports
    ''' none; returns an empty string when nothing came or on error.
    ''' </summary>
    Public Function ReadStringASCII(Optional ByVal nMsTimeout As Integer = 50) As String
        Dim ns As NetworkStream
        Dim dataBytes() As Byte
        Dim nOffset As Integer
        Dim nLen As Integer
        Dim sb As StringBuilder
        ReadStringASCII = ""
        Try
            ns = _client.GetStream()
            If Not ns.DataAvailable Then
                ' Polls in 50 ms steps, so the wait is rounded down to a multiple of 50. The
                ' default of 50 gives one check and one sleep, and a timeout below 50 skips
                ' waiting.
                For nLen = 50 To nMsTimeout Step 50
                    If ns.DataAvailable Then Exit For
                    System.Threading.Thread.Sleep(50)
                Next
            End If
            If (ns.DataAvailable) Then
                sb = New StringBuilder(256)
                ' Reading stops as soon as DataAvailable is false, so a reply that arrives in
                ' several packets may be split across calls.
                While ns.DataAvailable
                    ReDim dataBytes(_client.ReceiveBufferSize)
                    nOffset = 0
                    nLen = ns.Read(dataBytes, nOffset, dataBytes.Length)
                    sb.Append(System.Text.Encoding.ASCII.GetString(dataBytes, nOffset, nLen))
                End While
                ReadStringASCII = sb.ToString()
            End If
        Catch ex As Exception
            ReportException("Error while reading", ex)
        End Try
    End Function
    ' Generates an exception report.
    Private Sub ReportException(ByVal msg As String, ByVal ex As Exception)
        Util.ReportException(msg, ex)
    End Sub
End Class
