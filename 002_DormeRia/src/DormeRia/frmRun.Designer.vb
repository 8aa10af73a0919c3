Namespace DormeRia
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun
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
        Me.ProgressBarControl = New System.Windows.Forms.ProgressBar()
        Me.ProgressLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ProgressBarControl
        '
        Me.ProgressBarControl.Location = New System.Drawing.Point(12, 112)
        Me.ProgressBarControl.Name = "pBar"
        Me.ProgressBarControl.Size = New System.Drawing.Size(272, 23)
        Me.ProgressBarControl.TabIndex = 2
        '
        'ProgressLabel
        '
        Me.ProgressLabel.Location = New System.Drawing.Point(12, 90)
        Me.ProgressLabel.Name = "labProgress"
        Me.ProgressLabel.Size = New System.Drawing.Size(272, 13)
        Me.ProgressLabel.TabIndex = 3
        Me.ProgressLabel.Text = "Progress..."
        Me.ProgressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionLabel.Location = New System.Drawing.Point(12, 60)
        Me.DescriptionLabel.Name = "labDesc"
        Me.DescriptionLabel.Size = New System.Drawing.Size(272, 20)
        Me.DescriptionLabel.TabIndex = 4
        Me.DescriptionLabel.Text = "modify or request buttons "
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(115, 150)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(76, 23)
        Me.CancelButton.TabIndex = 5
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'frmRun
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(296, 186)
        Me.ControlBox = False
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.ProgressLabel)
        Me.Controls.Add(Me.ProgressBarControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(306, 222)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(306, 222)
        Me.Name = "frmRun"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Run ..."
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ProgressBarControl As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
End Class
End Namespace
