' Stand-in for the cubes' Clarity ASCII and Mosaic command interpreters: one request line in,
' one reply line out (Nothing when no cube answers), every answer read from the cubes' state.
Public Class ClarityProtocol
    Private ReadOnly m_wall As CubeWall

    Public Sub New(ByVal wall As CubeWall)
        m_wall = wall
    End Sub

    ''' <summary>
    ''' "PFX ADDR NAME[(TARGET)]?" queries, "PFX ADDR NAME[(TARGET)][=VALUE]" sets or commands.
    ''' </summary>
    Public Function Handle(ByVal line As String) As String
        line = line.Trim()
        If line.Length < 4 Then Return Nothing
        Dim pfx As String = line.Substring(0, 2).ToUpperInvariant()
        Dim rest As String = line.Substring(2).TrimStart()
        If rest.Length < 2 Then Return Nothing
        Dim addr As String = rest.Substring(0, 2)
        rest = rest.Substring(2).Trim()
        Dim cubes As List(Of Cube) = m_wall.Find(addr)
        If cubes.Count = 0 Then Return Nothing

        SyncLock m_wall
            If rest.EndsWith("?") Then
                Dim name As String = Normalize(rest.TrimEnd("?"c))
                Dim symbol As String = name
                Dim value As String = Query(cubes(0), pfx, name, symbol)
                If value Is Nothing Then Return "NAK"
                Return pfx & " " & addr & " " & symbol & "=" & value
            End If
            Dim eq As Integer = rest.IndexOf("="c)
            Dim cmd As String = Normalize(If(eq >= 0, rest.Substring(0, eq), rest))
            Dim val As String = If(eq >= 0, rest.Substring(eq + 1).Trim(), Nothing)
            Dim reply As String = Nothing
            For Each c As Cube In cubes
                reply = Apply(c, pfx, cmd, val)
            Next
            If reply Is Nothing Then Return "NAK"
            Return pfx & " " & addr & " " & cmd & If(reply = "", "", "=" & reply)
        End SyncLock
    End Function

    Private Shared Function Normalize(ByVal name As String) As String
        Return name.Replace(" ", "").ToUpperInvariant()
    End Function

    Private Function Query(ByVal c As Cube, ByVal pfx As String, ByVal name As String, ByRef symbol As String) As String
        Dim v As String = Nothing
        Select Case pfx
            Case "OP", "VR"
                If name.StartsWith("MATRIX.LAYOUT.") Then Return m_wall.Layout(name)
                c.Fields.TryGetValue(name, v)
            Case "LI"
                If name.StartsWith("CSB.MEASURE.RESULT") Then name = "CSB.MEASURE.RESULT"
                c.Lists.TryGetValue(name, v)
            Case "ST"
                If c.Strings.TryGetValue(name, v) Then v = """" & v & """"
            Case "SL"
                Dim n As Integer = SlotOf(name)
                Dim items As List(Of KeyValuePair(Of String, String)) = Nothing
                c.Slots.TryGetValue(n, items)
                If items Is Nothing Then items = New List(Of KeyValuePair(Of String, String))
                If name = "ITEM.COUNT" Then Return items.Count.ToString()
                If name.StartsWith("ITEM(") Then
                    Dim i As Integer = CInt(name.Substring(5).TrimEnd(")"c))
                    If i < 0 OrElse i >= items.Count Then Return Nothing
                    symbol = items(i).Key
                    Return items(i).Value
                End If
                Return items.Where(Function(kv) kv.Key = name).Select(Function(kv) kv.Value).FirstOrDefault()
        End Select
        Return v
    End Function

    ''' <summary>Takes "[n]" off the front of a slot name; no prefix is slot 0.</summary>
    Private Shared Function SlotOf(ByRef name As String) As Integer
        If Not name.StartsWith("[") Then Return 0
        Dim close As Integer = name.IndexOf("]"c)
        Dim n As Integer = CInt(name.Substring(1, close - 1))
        name = name.Substring(close + 1)
        Return n
    End Function

    ''' <summary>Returns the value to echo ("" for none), or Nothing for a NAK.</summary>
    Private Function Apply(ByVal c As Cube, ByVal pfx As String, ByVal name As String, ByVal value As String) As String
        Select Case pfx
            Case "KY"
                c.KeysPressed.Add(name)
                Return ""
            Case "ST"
                If value Is Nothing Then Return Nothing
                c.Strings(name) = value.Trim(""""c)
                Return value
            Case "LI"
                If value Is Nothing Then Return Nothing
                If name = "1" Then Return m_wall.I2C(c, Cube.ParseList(value))
                If name = "BULK.OP.SET" Then
                    Dim items() As String = value.Trim("{"c, "}"c).Split(","c)
                    For i As Integer = 0 To items.Length - 3 Step 3
                        c.Fields(Normalize(items(i)) & If(items(i + 1) = "", "", "(" & Normalize(items(i + 1)) & ")")) = items(i + 2).Trim()
                    Next
                End If
                c.Lists(name) = value
                Return value
            Case "SL"
                Dim n As Integer = SlotOf(name)
                If value Is Nothing Then Return If(c.Slots.ContainsKey(n), "", Nothing)
                If Not c.Slots.ContainsKey(n) Then c.Slots(n) = New List(Of KeyValuePair(Of String, String))
                c.Slots(n).RemoveAll(Function(kv) kv.Key = name)
                c.Slots(n).Add(New KeyValuePair(Of String, String)(name, value))
                Return value
            Case "OP", "VR"
                If value IsNot Nothing Then Return SetField(c, name, value)
                Select Case name
                    Case "CSB.MEASURE.BEGIN", "CSB.MEASURE.BEGIN(1)"
                        c.Lists("CSB.MEASURE.RESULT") = Cube.FormatList(c.MeasureCounts())
                    Case "CSB.MEASURE.CANCEL"
                        c.Lists.Remove("CSB.MEASURE.RESULT")
                    Case Else
                        If Not name.StartsWith("SLOT.DELETE(") Then Return Nothing
                        c.Slots.Remove(CInt(name.Substring(12).TrimEnd(")"c)))
                End Select
                Return ""
        End Select
        Return Nothing
    End Function

    Private Shared ReadOnly Profiles() As String = {"SIMULATION", "CONTROL.ROOM", "LOW.AMBIENT", "ON.CAMERA", "SECURITY", "STUDIO.MONITOR", "ECO"}

    Private Shared Function SetField(ByVal c As Cube, ByVal name As String, ByVal value As String) As String
        Select Case name
            Case "CCA.MAILBOX"
                c.MailboxWrite(CInt(value))
                Return value
            Case "CUSTOM.PATTERN(RED)", "CUSTOM.PATTERN(GREEN)", "CUSTOM.PATTERN(BLUE)"
                c.Custom({"RED", "GREEN", "BLUE"}.ToList().IndexOf(name.Substring(15).TrimEnd(")"c))) = CInt(value)
                c.CustomOnShow = True
            Case "PATTERN"
                c.CustomOnShow = False
            Case "DISPLAY.PROFILE"
                Dim n As Integer
                If Integer.TryParse(value, n) AndAlso n >= 0 AndAlso n < Profiles.Length Then value = Profiles(n)
        End Select
        c.Fields(name) = value
        Return value
    End Function

    ''' <summary>Mosaic: "[ADDR] NAME?" or "[ADDR] NAME=VALUE"; the address is not used.</summary>
    Public Function HandleMosaic(ByVal line As String) As String
        line = line.Trim()
        Dim sp As Integer = line.IndexOf(" "c)
        If sp >= 0 AndAlso sp < line.IndexOfAny({"="c, "?"c}) Then line = line.Substring(sp + 1).Trim()
        Dim c As Cube = m_wall.Cubes(0)
        SyncLock m_wall
            If line.EndsWith("?") Then
                Dim name As String = Normalize(line.TrimEnd("?"c))
                Dim v As String = Nothing
                If Not c.Fields.TryGetValue(name, v) Then Return "ERR"
                Return name & "=" & v
            End If
            Dim eq As Integer = line.IndexOf("="c)
            If eq < 0 Then Return "ERR"
            Dim key As String = Normalize(line.Substring(0, eq))
            Dim value As String = line.Substring(eq + 1).Trim()
            If key = "PATTERN" AndAlso value.ToUpperInvariant().StartsWith("CUSTOM ") Then
                Dim rgb() As String = value.Split(" "c)
                For i As Integer = 0 To 2
                    c.Custom(i) = CInt(rgb(i + 1))
                Next
                c.CustomOnShow = True
            ElseIf key = "PATTERN" Then
                c.CustomOnShow = False
            End If
            c.Fields(key) = value
            Return key & "=" & value
        End SyncLock
    End Function
End Class
