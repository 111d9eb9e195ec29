Imports System.Net.Sockets
Public Class IP

    ''' <summary>
    ''' True only when Parse returns the same text, ignoring case. Shorthand forms that Parse
    ''' accepts but rewrites are rejected. Nothing or empty input returns False.
    ''' </summary>
    Public Shared Function ValidIPAddress(ByVal testIPAddr As String) As Boolean
        On Error GoTo ErrorHandler
        If testIPAddr.Length > 0 Then
            'This function will throw exception if invalid
            'if no exception occurs we are OK
            Dim sTest As String = Net.IPAddress.Parse(testIPAddr).ToString
            If StrComp(testIPAddr, sTest, CompareMethod.Text) = 0 Then
                Return True
            End If
        End If

ErrorHandler:     'Exception ...oops parsing failed
        Return False
    End Function

End Class
