''' <summary>
''' The cube stand-ins the device tests share: a Clarity wall 01-03 on TCP and UDP port 57 of
''' 127.0.0.1 and on serial COM57, a Mosaic cube on COM58, a 2x2 matrix wall on 127.0.0.2, and
''' Zenrazo cubes 1-4 on port 7090 of 127.0.0.1-4.
''' </summary>
Public Class Cubes
    Implements IDisposable
    Public ReadOnly Clarity As New CubeWall({"01", "02", "03"})
    Public ReadOnly Matrix As New CubeWall({"A1", "A2", "B1", "B2"}) With {.LayoutCols = 2, .LayoutRows = 2}
    Public ReadOnly Zenrazo As New CubeWall({"1", "2", "3", "4"})

    Public Sub New()
        ErrorReport.ShowMsgBox = False
        Clarity.ServeClarityTcp()
        Clarity.ServeClarityUdp()
        Clarity.ServeSerial("COM57")
        Clarity.ServeSerial("COM58", mosaic:=True)
        Matrix.ServeClarityTcp("127.0.0.2")
        Zenrazo.ServeZenrazoTcp()
        ' Mono sets up its socket poller on the first asynchronous connect, which can outlast a
        ' link's 300 ms connect timeout; one connect here, waited out, does that first.
        Using warm As New Net.Sockets.TcpClient
            warm.BeginConnect("127.0.0.1", 7090, Nothing, Nothing).AsyncWaitHandle.WaitOne(5000)
        End Using
        For Each c As Cube In Matrix.Cubes
            c.Fields("1416") = "9"
        Next
    End Sub

    ''' <summary>A Clarity wall opened over TCP on the given IDs, with a short I/O delay.</summary>
    Public Shared Function OpenTcp(ByVal ids As String) As Wall
        Dim w As New Wall
        Assert.True(w.OpenWallNetTCP("127.0.0.1"))
        w.Display.IODelayMs = 100
        w.SetIDsFromText(ids)
        Return w
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clarity.Dispose()
        Matrix.Dispose()
        Zenrazo.Dispose()
    End Sub
End Class

<CollectionDefinition("Cubes")>
Public Class CubesCollection
    Implements ICollectionFixture(Of Cubes)
End Class
