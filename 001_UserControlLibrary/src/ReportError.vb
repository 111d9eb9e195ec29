''' <summary>
''' Routes error reports to a delegate registered through SetErrorReporter or, when none is
''' registered, to a critical message box; any error raised while reporting is swallowed.
''' </summary>
Public Module ReportError

    Public Sub ReportErr(ByVal errNumber As Integer, ByVal sWhence As String, ByVal errDescription As String)
        On Error GoTo RethrowErr

        If s_ErrorReporter Is Nothing Then
            MsgBox("ERR: " & errNumber & vbCrLf & _
               "SRC: " & sWhence & vbCrLf & _
               "DESC: " & errDescription, MsgBoxStyle.Critical, _
               "ReportErr")
        Else
            s_ErrorReporter(errNumber, sWhence, errDescription)
        End If

RethrowErr:     'ignore errors
    End Sub

    Public Delegate Sub ErrorReporter(ByVal errNumber As Integer, ByVal sWhence As String, ByVal errDescription As String)

    Private s_ErrorReporter As ErrorReporter
    ''' <summary>
    ''' Passing Nothing restores the message box.
    ''' </summary>
    Public Sub SetErrorReporter(ByVal func As ErrorReporter)
        s_ErrorReporter = func
    End Sub

End Module
