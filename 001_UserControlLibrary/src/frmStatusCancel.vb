''' <summary>
''' Modeless progress window with a Cancel button. Go shows it over an owner form; the caller then
''' polls Canceled between steps, which processes pending messages so a Cancel click can be
''' recorded.
''' </summary>
Public Class frmStatusCancel

    Public Sub Go(ByVal parentForm As Form, ByVal sTitle As String, ByVal sMessage As String)
        Me.Text = sTitle
        SetStatusMessage(sMessage)
        ' Cleared so that a form reused after a cancel does not report it at once.
        DialogResult = Windows.Forms.DialogResult.None

        Me.Show(parentForm)
        ClarityLibrary.Utilities.EnsureFormInWorkingArea(Me, parentForm)  'this form is not MDI child, so we do not check for popup menus, etc.
    End Sub

    Public Function Canceled(ByVal sNextMessage As String) As Boolean

        ' With a message, messages are processed before the check and the text changes only if the
        ' work goes on; without one, the stored result is read as it stands.
        If Not sNextMessage Is Nothing AndAlso sNextMessage <> "" Then
            Try
                Show(Owner)
                ClarityLibrary.Utilities.EnsureFormInWorkingArea(Me, Owner)
            Catch
                'ensure that form shows up on top, but ignore problems
            End Try
            BringToFront()
            Application.DoEvents()
            If DialogResult = Windows.Forms.DialogResult.Cancel Then
                Return True
            Else
                SetStatusMessage(sNextMessage)
                Return False
            End If
        Else
            Return DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Function

    Public Sub SetStatusMessage(ByVal sMessage As String)
        lblStatus.Text = "Status:" & vbCrLf & vbCrLf & "  " & sMessage
        lblStatus.Refresh()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
