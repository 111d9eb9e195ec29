<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MeasureProceedForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.lblPreparing = New System.Windows.Forms.Label()
        Me.lblCubeID = New System.Windows.Forms.Label()
        Me.lblClickToProceed = New System.Windows.Forms.Label()
        Me.btnProceed = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblPreparing
        '
        Me.lblPreparing.AutoSize = True
        Me.lblPreparing.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreparing.Location = New System.Drawing.Point(138, 16)
        Me.lblPreparing.Name = "lblPreparing"
        Me.lblPreparing.Size = New System.Drawing.Size(163, 18)
        Me.lblPreparing.TabIndex = 0
        Me.lblPreparing.Text = "Ready to measure ID="
        '
        'lblCubeID
        '
        Me.lblCubeID.AutoSize = True
        Me.lblCubeID.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCubeID.Location = New System.Drawing.Point(199, 57)
        Me.lblCubeID.Name = "lblCubeID"
        Me.lblCubeID.Size = New System.Drawing.Size(38, 26)
        Me.lblCubeID.TabIndex = 0
        Me.lblCubeID.Text = "00"
        '
        'lblClickToProceed
        '
        Me.lblClickToProceed.AutoSize = True
        Me.lblClickToProceed.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClickToProceed.Location = New System.Drawing.Point(82, 106)
        Me.lblClickToProceed.Name = "lblClickToProceed"
        Me.lblClickToProceed.Size = New System.Drawing.Size(286, 18)
        Me.lblClickToProceed.TabIndex = 0
        Me.lblClickToProceed.Text = "Click Proceed when meter is in position."
        '
        'btnProceed
        '
        Me.btnProceed.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProceed.Location = New System.Drawing.Point(64, 169)
        Me.btnProceed.Name = "btnProceed"
        Me.btnProceed.Size = New System.Drawing.Size(137, 58)
        Me.btnProceed.TabIndex = 1
        Me.btnProceed.Text = "Proceed"
        Me.btnProceed.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(232, 169)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(137, 58)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(27, 131)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(393, 18)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "(or page down or 'next' button on presentation controller)"
        '
        'MeasureProceedForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 254)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnProceed)
        Me.Controls.Add(Me.lblClickToProceed)
        Me.Controls.Add(Me.lblCubeID)
        Me.Controls.Add(Me.lblPreparing)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MeasureProceedForm"
        Me.Text = "Position Meter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPreparing As System.Windows.Forms.Label
    Friend WithEvents lblCubeID As System.Windows.Forms.Label
    Friend WithEvents lblClickToProceed As System.Windows.Forms.Label
    Friend WithEvents btnProceed As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
