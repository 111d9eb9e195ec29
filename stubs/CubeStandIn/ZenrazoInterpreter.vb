' Stand-in for the Zenrazo cubes' command interpreter: "Word[from,to,conn,data]" requests in,
' "FieldIs[...]", "Alive[...]" or "I2CTransaction[...]" out, every answer read from the cube's
' state. Each cube is reached on its own address (<prefix>.<ID>), port 7090.
Public Class ZenrazoInterpreter
    Private ReadOnly m_wall As CubeWall

    Public Sub New(ByVal wall As CubeWall)
        m_wall = wall
    End Sub

    ''' <summary>Field paths under /cpu/1/ or /hardware/i2c_project/ are the same fields.</summary>
    Private Shared Function Key(ByVal path As String) As String
        For Each cpu As String In {"/cpu/1/", "/hardware/i2c_project/"}
            If path.StartsWith(cpu) Then Return "<cpu>" & path.Substring(cpu.Length)
        Next
        Return path
    End Function

    Public Function Handle(ByVal c As Cube, ByVal line As String) As String
        line = line.Trim()
        Dim open As Integer = line.IndexOf("["c)
        If open < 0 OrElse Not line.EndsWith("]") Then Return Nothing
        Dim word As String = line.Substring(0, open)
        Dim args() As String = line.Substring(open + 1, line.Length - open - 2).Split(","c)
        Dim route As String = c.ID & "," & c.ID & ",0"
        SyncLock m_wall
            Select Case word
                Case "Null"
                    Return "OkNull[" & route & "]"
                Case "IsAlive"
                    Return "Alive[" & route & "," & c.AliveText & "]"
                Case "Reset"
                    c.Reboots += 1
                    c.Paths("/output/1/output_mode") = "input"
                    Return Nothing
                Case "GetField"
                    Dim path As String = args(3).Trim("{"c, "}"c)
                    Dim v As String = GetPath(c, Key(path))
                    If v Is Nothing Then Return "Error[" & route & ",{" & path & "},no such field]"
                    Return "FieldIs[" & route & ",{" & path & "}," & v & "]"
                Case "SetField"
                    Dim path As String = args(3).Trim("{"c, "}"c)
                    Dim v As String = String.Join(",", args.Skip(4))
                    SetPath(c, Key(path), v)
                    Return "FieldIs[" & route & ",{" & path & "}," & GetPath(c, Key(path)) & "]"
                Case "TransactionI2C"
                    Dim dev As Integer = Convert.ToInt32(args(4), 16)
                    If args.Length = 6 Then
                        Dim n As Integer = CInt(args(5))
                        Dim data() As Byte = c.Engine.Read(n)
                        Return "I2CTransaction[" & route & ",0,0," & dev & "," & String.Join(",", data) & "]"
                    End If
                    c.Engine.Write(args.Skip(6).Select(Function(b) Convert.ToByte(b, 16)).ToArray())
                    Return "I2CTransaction[" & route & ",0,0," & dev & "]"
            End Select
        End SyncLock
        Return Nothing
    End Function

    Private Shared ReadOnly Targets() As String = {"red", "green", "blue"}

    Private Shared Function GetPath(ByVal c As Cube, ByVal path As String) As String
        Select Case path
            Case "<cpu>sensor_color_eeprom_read"
                Return ByteList(Cube.ParseList(c.Lists("CSB.CALIBRATION")))
            Case "<cpu>sensor_color_version"
                Return c.Fields("1336")
            Case "/output/1/display/color_target_all", "/output/1/display/color_target_offset_all"
                Dim one As String = path.Replace("_all", "_")
                Return "(" & String.Join(";", Targets.Select(Function(t) GetPath(c, one & t).Trim("("c, ")"c))) & ")"
        End Select
        Dim v As String = Nothing
        If c.Paths.TryGetValue(path, v) Then Return v
        If path.Contains("/color_target_") Then Return "(0x00;0x00;0x00;0x00;0x00;0x00)"
        Return Nothing
    End Function

    Private Shared Sub SetPath(ByVal c As Cube, ByVal path As String, ByVal v As String)
        Select Case path
            Case "<cpu>sensor_color_eeprom_write"
                Dim b() As Integer = ZenrazoBytes(v)
                c.Lists("CSB.CALIBRATION") = Cube.FormatList(Enumerable.Range(0, b.Length \ 4).Select(Function(i) b(4 * i) Or b(4 * i + 1) << 8 Or b(4 * i + 2) << 16 Or b(4 * i + 3) << 24))
                Return
            Case "/output/1/pattern"
                c.Fields("PATTERN") = v.ToUpperInvariant()
                c.CustomOnShow = False
            Case "/output/1/output_mode"
                If v = "input" Then c.Fields("PATTERN") = "NONE"
            Case "<cpu>output_pattern_color"
                Dim rgb As Integer = Convert.ToInt32(v, 16)
                c.Custom(0) = rgb >> 16 And 255 : c.Custom(1) = rgb >> 8 And 255 : c.Custom(2) = rgb And 255
                c.CustomOnShow = True
            Case "/color_sensor/1/measure"
                If v = "start" Then
                    c.Paths("<cpu>sensor_color_read_measure") = ByteList(c.MeasureCounts())
                    v = "none"
                End If
        End Select
        c.Paths(path) = v
    End Sub

    ''' <summary>"(0xLL;...;0xHH;...)": each Int32 as four bytes, low byte first.</summary>
    Private Shared Function ByteList(ByVal ints As IEnumerable(Of Integer)) As String
        Return "(" & String.Join(";", ints.SelectMany(Function(i) BitConverter.GetBytes(i)).Select(Function(b) "0x" & b.ToString("X2"))) & ")"
    End Function

    Private Shared Function ZenrazoBytes(ByVal list As String) As Integer()
        Return list.Trim("("c, ")"c).Split(";"c).Select(Function(t) Convert.ToInt32(t.Trim(), 16)).ToArray()
    End Function
End Class
