<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SimpleGraph
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkPlotLogY = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'chkPlotLogY
        '
        Me.chkPlotLogY.AutoSize = True
        Me.chkPlotLogY.Location = New System.Drawing.Point(20, 3)
        Me.chkPlotLogY.Name = "chkPlotLogY"
        Me.chkPlotLogY.Size = New System.Drawing.Size(55, 17)
        Me.chkPlotLogY.TabIndex = 0
        Me.chkPlotLogY.Text = "Log(y)"
        Me.chkPlotLogY.UseVisualStyleBackColor = True
        Me.chkPlotLogY.Visible = False
        '
        'SimpleGraph
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.chkPlotLogY)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "SimpleGraph"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.Size = New System.Drawing.Size(162, 161)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkPlotLogY As System.Windows.Forms.CheckBox

End Class
