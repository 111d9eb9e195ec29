' Stand-in for a wall of display cubes (devices) and the links that reach them: Clarity ASCII on
' TCP and UDP port 57 and on a serial line, Mosaic on a serial line. Serial lines are pseudo-
' terminal pairs made by socat: the library opens the "COM<n>" link, the stand-in the other end.
Public Class CubeWall
    Implements IDisposable

    Public ReadOnly Cubes As New List(Of Cube)
    ''' <summary>Matrix layout: columns and rows; the cubes fill it row by row.</summary>
    Public LayoutCols, LayoutRows As Integer
    Public ReadOnly Clarity As ClarityProtocol
    Public ReadOnly Zenrazo As ZenrazoInterpreter
    Private ReadOnly m_stop As New List(Of Action)

    Public Sub New(ByVal ids As IEnumerable(Of String), Optional ByVal productType As Integer = 12, Optional ByVal lampMinutes As Integer = 120)
        For Each id As String In ids
            Cubes.Add(New Cube(id, productType, lampMinutes))
        Next
        Clarity = New ClarityProtocol(Me)
        Zenrazo = New ZenrazoInterpreter(Me)
    End Sub

    Default Public ReadOnly Property Cube(ByVal id As String) As Cube
        Get
            Return Cubes.First(Function(c) String.Equals(c.ID, id, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    ''' <summary>"--" is the first cube; "*" matches any character; else the cube with that ID.</summary>
    Public Function Find(ByVal addr As String) As List(Of Cube)
        If addr = "--" Then Return Cubes.Take(1).ToList()
        Return Cubes.Where(Function(c) c.ID.Length = addr.Length AndAlso
            Enumerable.Range(0, addr.Length).All(Function(i) addr(i) = "*"c OrElse Char.ToUpperInvariant(addr(i)) = Char.ToUpperInvariant(c.ID(i)))).ToList()
    End Function

    Public Function Layout(ByVal name As String) As String
        If name = "MATRIX.LAYOUT.SIZE" Then Return (LayoutCols * 256 + LayoutRows).ToString()
        If Not name.StartsWith("MATRIX.LAYOUT.UNIT.AT(") Then Return Nothing
        Dim index As Integer = CInt(name.Substring(22).TrimEnd(")"c))
        Dim c As Integer = index \ 256, r As Integer = index Mod 256
        If c >= LayoutCols OrElse r >= LayoutRows OrElse r * LayoutCols + c >= Cubes.Count Then Return Nothing
        Return Cubes(r * LayoutCols + c).ID
    End Function

    ''' <summary>
    ''' Clarity list "1", the I2C pass-through to the LED engine (device &amp;H214):
    ''' {1,HI,LO,N} reads N bytes, {0,HI,LO,data...} writes them.
    ''' </summary>
    Public Function I2C(ByVal c As Cube, ByVal request() As Integer) As String
        If request.Length < 4 OrElse request(1) * 256 + request(2) <> &H214 Then Return Nothing
        If request(0) = 1 Then
            Return CubeStandIn.Cube.FormatList(request.Take(4).Concat(c.Engine.Read(request(3)).Select(Function(b) CInt(b))), 2)
        End If
        c.Engine.Write(request.Skip(3).Select(Function(b) CByte(b)).ToArray())
        Return CubeStandIn.Cube.FormatList({0, request(1), request(2), request.Length - 3}, 2)
    End Function

    ''' <summary>
    ''' Zenrazo on TCP port 7090 of every local address: the cube is the one whose ID is the last
    ''' number of the address the connection reached; with no such cube the link is dropped.
    ''' </summary>
    Public Sub ServeZenrazoTcp(Optional ByVal port As Integer = 7090)
        Listen(New IPEndPoint(IPAddress.Any, port),
               Sub(client)
                   Dim local As Byte() = CType(client.Client.LocalEndPoint, IPEndPoint).Address.GetAddressBytes()
                   Dim c As Cube = Cubes.FirstOrDefault(Function(k) k.ID.TrimStart("0"c) = local(3).ToString())
                   If c Is Nothing Then
                       client.Close()
                   Else
                       ServeStream(client.GetStream(), client.GetStream(), Function(line) Zenrazo.Handle(c, line), vbLf, vbLf)
                   End If
               End Sub)
    End Sub

    ''' <summary>Clarity ASCII on TCP port 57 of the address: LF-ended requests, one reply per write.</summary>
    Public Sub ServeClarityTcp(Optional ByVal address As String = "127.0.0.1", Optional ByVal port As Integer = 57)
        Listen(New IPEndPoint(IPAddress.Parse(address), port),
               Sub(client) ServeStream(client.GetStream(), client.GetStream(), AddressOf Clarity.Handle, vbLf, vbCrLf))
    End Sub

    ''' <summary>Accepts TCP links on the end point, each served on a thread of its own.</summary>
    Private Sub Listen(ByVal endPoint As IPEndPoint, ByVal serve As Action(Of TcpClient))
        Dim listener As New TcpListener(endPoint)
        listener.Start()
        m_stop.Add(AddressOf listener.Stop)
        Background(Sub()
                       Do
                           Dim client As TcpClient = listener.AcceptTcpClient()
                           Background(Sub() serve(client))
                       Loop
                   End Sub)
    End Sub

    ''' <summary>Clarity ASCII on UDP port 57: one datagram in, one back to the sender.</summary>
    Public Sub ServeClarityUdp(Optional ByVal address As String = "127.0.0.1", Optional ByVal port As Integer = 57)
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Parse(address), port))
        m_stop.Add(AddressOf udp.Close)
        Background(Sub()
                       Do
                           Dim from As New IPEndPoint(IPAddress.Any, 0)
                           Dim reply As String
                           Try
                               reply = Clarity.Handle(Encoding.ASCII.GetString(udp.Receive(from)))
                           Catch ex As SocketException
                               Exit Do
                           Catch ex As Exception
                               reply = "ERR"
                           End Try
                           If reply IsNot Nothing Then
                               Dim bytes() As Byte = Encoding.ASCII.GetBytes(reply & vbCrLf)
                               udp.Send(bytes, Math.Min(bytes.Length, 256), from)
                           End If
                       Loop
                   End Sub)
    End Sub

    ''' <summary>Clarity ASCII, or Mosaic, on a serial line whose far end is linked as comPath.</summary>
    Public Sub ServeSerial(ByVal comPath As String, Optional ByVal mosaic As Boolean = False)
        Dim ourPath As String = comPath & ".cube"
        File.Delete(comPath)
        File.Delete(ourPath)
        Dim socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & comPath & " pty,raw,echo=0,link=" & ourPath) With {.UseShellExecute = False})
        m_stop.Add(Sub()
                       If Not socat.HasExited Then socat.Kill()
                   End Sub)
        For i As Integer = 1 To 100
            If File.Exists(comPath) AndAlso File.Exists(ourPath) Then Exit For
            Thread.Sleep(50)
        Next
        ' Held open so the line stays up (socat ends when a side is left with no one on it)
        ' while the library, or stty below, closes its end. Reads and writes go through
        ' separate streams: a FileStream used both ways writes its read buffer back out.
        Dim hold As New FileStream(comPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        Dim input As New FileStream(ourPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim output As New FileStream(ourPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        m_stop.Add(AddressOf hold.Dispose)
        m_stop.Add(AddressOf input.Dispose)
        m_stop.Add(AddressOf output.Dispose)
        ' No echo and no line editing on either end.
        For Each p As String In {comPath, ourPath}
            Process.Start(New ProcessStartInfo("stty", "-F " & p & " raw -echo") With {.UseShellExecute = False}).WaitForExit()
        Next
        Dim handler As Func(Of String, String) = AddressOf Clarity.Handle
        If mosaic Then handler = AddressOf Clarity.HandleMosaic
        Background(Sub() ServeStream(input, output, handler, vbCr, vbCrLf))
    End Sub

    Protected Shared Sub ServeStream(ByVal s As Stream, ByVal out As Stream, ByVal handler As Func(Of String, String), ByVal eol As String, ByVal replyEol As String)
        Dim sb As New StringBuilder
        Dim buffer(4095) As Byte
        Do
            Dim n As Integer = s.Read(buffer, 0, buffer.Length)
            If n <= 0 Then Exit Do
            For i As Integer = 0 To n - 1
                Dim ch As Char = ChrW(buffer(i))
                If ch = eol Then
                    Dim reply As String
                    Try
                        reply = handler(sb.ToString())
                    Catch ex As Exception
                        reply = "ERR"
                    End Try
                    sb.Length = 0
                    If reply IsNot Nothing Then
                        Dim bytes() As Byte = Encoding.ASCII.GetBytes(reply & replyEol)
                        out.Write(bytes, 0, bytes.Length)
                        out.Flush()
                    End If
                ElseIf ch <> vbCr AndAlso ch <> vbLf Then
                    sb.Append(ch)
                End If
            Next
        Loop
    End Sub

    Protected Shared Sub Background(ByVal work As Action)
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                End Try
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each a As Action In m_stop
            Try
                a()
            Catch ex As Exception
            End Try
        Next
        m_stop.Clear()
    End Sub
End Class
