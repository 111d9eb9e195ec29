' Example: opens a wall, confirms its cubes, shows a pattern and prints each cube's answer.
'   ClarityExample [tcp|udp|serial|mosaic] [address or COM port number] [IDs, e.g. 01,02]
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim transport As String = If(args.Length > 0, args(0).ToLowerInvariant(), "tcp")
        Dim address As String = If(args.Length > 1, args(1), "127.0.0.1")
        Dim ids As String = If(args.Length > 2, args(2), "01,02")
        ' Turns off the modal error dialog so a console run is not blocked by errors the library
        ' reports.
        ErrorReport.ShowMsgBox = False

        Dim wall As New Wall
        Dim opened As Boolean
        Select Case transport
            Case "udp" : opened = wall.OpenWallNetUDP(address)
            ' For serial and mosaic the address argument is read as a COM port number with CInt,
            ' so a non-numeric value throws here.
            Case "serial" : opened = wall.OpenSerialPort(CInt(address), 9600)
            Case "mosaic" : opened = wall.OpenSerialPort(CInt(address), 115200, bMosaic:=True)
            Case Else : opened = wall.OpenWallNetTCP(address)
        End Select
        If Not opened Then
            Console.WriteLine("Could not open the wall over " & transport & " at " & address & ".")
            Return 1
        End If
        wall.SetIDsFromText(ids)

        Dim noResponse As String = ""
        ' Only non-Mosaic links run the confirm step; noResponse comes back holding the IDs that
        ' gave no answer and is printed in brackets only when it is not empty.
        If transport <> "mosaic" Then
            Console.WriteLine("Confirm: " & wall.ConfirmDisplayConnections(noResponse).ToString() &
                              If(noResponse = "", "", " (no answer from " & noResponse & ")"))
        End If
        wall.Pattern("**", Display.ePatterns.patWhite)
        ' Each listed ID is made the current address in turn before its PATTERN field is queried.
        For Each id As String In wall.IDList.Split(","c)
            wall.Display.Address = id
            Console.WriteLine(id & ": PATTERN = " & wall.Display.GetField("PATTERN"))
        Next
        wall.DisplayConnectionClose()
        Return 0
    End Function
End Module
