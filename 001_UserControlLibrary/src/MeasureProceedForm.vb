''' <summary>
''' Shows a modal prompt with a cube ID and returns whether the user chose to proceed (OK) or
''' cancel. The buttons and keys only set DialogResult, which closes the modal form and becomes
''' ProceedToCube's return value.
''' </summary>
Public Class MeasureProceedForm
    Public Function ProceedToCube(ByVal CubeID As String, Optional ByVal owner As Form = Nothing) As DialogResult
        Me.lblCubeID.Text = CubeID
        ' Without an owner, ShowDialog makes the currently active window the owner.
        If owner Is Nothing Then
            Me.ShowDialog()
        Else
            Me.ShowDialog(owner)
        End If

        Return Me.DialogResult
    End Function


    Private Sub btnProceed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProceed.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub MeasureProceedForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            ' PageDown and Next are the same key value, so either name matches that one key.
            Case Keys.PageDown, Keys.Next
                e.Handled = True
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Case Keys.Escape, Keys.F5
                e.Handled = True
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Select
    End Sub


    Private Sub MeasureProceedForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Runs on every activation, so the Proceed button regains focus each time the form comes
        ' back to the front.
        btnProceed.Focus()
    End Sub
End Class
