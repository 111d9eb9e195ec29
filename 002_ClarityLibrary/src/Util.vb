Public Class Util

   ''' <summary>
   ''' Late bound: any object with a Message(String) method works. Nothing disables reporting.
   ''' </summary>
   Private Shared m_MsgReporter As Object

   ' *** PURPOSE
   ' local wrapper provides for dynamic binding to Clarity class w/ no need for setting ref
   Public Shared Sub ReportException(ByVal msg As String, ByVal ex As System.Exception)
      ' Errors from the reporter, or a Nothing ex, are swallowed.
      Try
         If (m_MsgReporter IsNot Nothing) Then
            m_MsgReporter.Message(msg & " EXCEPTION: " & ex.Message)
         End If
      Catch
      End Try
   End Sub

   Public Shared Sub SetExceptionReporter(ByVal reporter As Object)
      m_MsgReporter = reporter
   End Sub

End Class
