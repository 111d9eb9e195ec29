' Stand-in for a wall of display cubes (devices), as a console program:
'   CubeStandIn --ids 01,02,03 [--tcp] [--udp] [--serial COM5] [--mosaic COM6]
'               [--zenrazo] [--alive multicrop_led] [--product 12] [--lamp 120] [--layout 2x2]
' It serves until it is stopped.
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim opt As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") Then
                opt(args(i).Substring(2)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--"), args(i + 1), "")
            End If
        Next
        If Not opt.ContainsKey("ids") Then
            Console.Error.WriteLine("usage: CubeStandIn --ids 01,02 [--tcp] [--udp] [--serial COM5] [--mosaic COM6] [--zenrazo] [--alive text] [--product 12] [--lamp 120] [--layout 2x2]")
            Return 2
        End If
        Dim wall As New CubeWall(opt("ids").Split(","c), CInt(If(opt.ContainsKey("product"), opt("product"), "12")), CInt(If(opt.ContainsKey("lamp"), opt("lamp"), "120")))
        If opt.ContainsKey("layout") Then
            Dim cr() As String = opt("layout").ToLowerInvariant().Split("x"c)
            wall.LayoutCols = CInt(cr(0))
            wall.LayoutRows = CInt(cr(1))
        End If
        If opt.ContainsKey("alive") Then wall.Cubes.ForEach(Sub(c) c.AliveText = opt("alive"))
        If opt.ContainsKey("tcp") Then wall.ServeClarityTcp()
        If opt.ContainsKey("zenrazo") Then wall.ServeZenrazoTcp()
        If opt.ContainsKey("udp") Then wall.ServeClarityUdp()
        If opt.ContainsKey("serial") Then wall.ServeSerial(opt("serial"))
        If opt.ContainsKey("mosaic") Then wall.ServeSerial(opt("mosaic"), True)
        Console.WriteLine("Cubes " & opt("ids") & " are up.")
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
