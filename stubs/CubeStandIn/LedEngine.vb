' Stand-in for the LED 3021 engine (a device) behind a cube's I2C link: a command packet is
' written, then its reply is read, starting with the two status bytes.
Public Class LedEngine
    Public Const CmdErr As Byte = &H20
    Private m_reply() As Byte = {0, 0}

    Public Sub Write(ByVal packet() As Byte)
        m_reply = {0, CmdErr}
    End Sub

    ''' <summary>The reply to the last command, padded with zeros to n bytes.</summary>
    Public Function Read(ByVal n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(m_reply, r, Math.Min(n, m_reply.Length))
        Return r
    End Function
End Class
