<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WizardDialogBase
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
        Me.lblHeaderText = New System.Windows.Forms.Label()
        Me.lblContentText = New System.Windows.Forms.Label()
        Me.lblWarningText = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblBottomLine = New System.Windows.Forms.Label()
        Me.lblTopBorderLine = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblHeaderText
        '
        Me.lblHeaderText.BackColor = System.Drawing.Color.Transparent
        Me.lblHeaderText.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeaderText.Location = New System.Drawing.Point(9, 13)
        Me.lblHeaderText.Name = "lblHeaderText"
        Me.lblHeaderText.Size = New System.Drawing.Size(386, 54)
        Me.lblHeaderText.TabIndex = 4
        Me.lblHeaderText.Text = "Title Text Here"
        '
        'lblContentText
        '
        Me.lblContentText.BackColor = System.Drawing.Color.Transparent
        Me.lblContentText.Location = New System.Drawing.Point(11, 85)
        Me.lblContentText.Name = "lblContentText"
        Me.lblContentText.Size = New System.Drawing.Size(477, 158)
        Me.lblContentText.TabIndex = 0
        Me.lblContentText.Text = "Content Here"
        Me.lblContentText.Visible = False
        '
        'lblWarningText
        '
        Me.lblWarningText.BackColor = System.Drawing.Color.Transparent
        Me.lblWarningText.Location = New System.Drawing.Point(11, 249)
        Me.lblWarningText.Name = "lblWarningText"
        Me.lblWarningText.Size = New System.Drawing.Size(477, 81)
        Me.lblWarningText.TabIndex = 1
        Me.lblWarningText.Text = "Warning Stuff Here"
        Me.lblWarningText.Visible = False
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(401, 349)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(88, 24)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(305, 349)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(88, 24)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblBottomLine
        '
        Me.lblBottomLine.BackColor = System.Drawing.SystemColors.ControlDark
        Me.lblBottomLine.Location = New System.Drawing.Point(1, 337)
        Me.lblBottomLine.Name = "lblBottomLine"
        Me.lblBottomLine.Size = New System.Drawing.Size(498, 1)
        Me.lblBottomLine.TabIndex = 6
        '
        'lblTopBorderLine
        '
        Me.lblTopBorderLine.BackColor = System.Drawing.SystemColors.ControlDark
        Me.lblTopBorderLine.Location = New System.Drawing.Point(0, 69)
        Me.lblTopBorderLine.Name = "lblTopBorderLine"
        Me.lblTopBorderLine.Size = New System.Drawing.Size(500, 1)
        Me.lblTopBorderLine.TabIndex = 5
        '
        'WizardDialogBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.RecipeInstallBanner
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(500, 384)
        Me.Controls.Add(Me.lblTopBorderLine)
        Me.Controls.Add(Me.lblBottomLine)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblWarningText)
        Me.Controls.Add(Me.lblContentText)
        Me.Controls.Add(Me.lblHeaderText)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(506, 410)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(506, 410)
        Me.Name = "WizardDialogBase"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Recipe Dialog"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblHeaderText As System.Windows.Forms.Label
    Friend WithEvents lblContentText As System.Windows.Forms.Label
    Friend WithEvents lblWarningText As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblBottomLine As System.Windows.Forms.Label
    Friend WithEvents lblTopBorderLine As System.Windows.Forms.Label
End Class
