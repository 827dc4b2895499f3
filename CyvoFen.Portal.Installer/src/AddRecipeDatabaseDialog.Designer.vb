<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddRecipeDatabaseDialog
    Inherits WizardDialogBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlBackPanel = New System.Windows.Forms.Panel
        Me.lblSQLPassword = New System.Windows.Forms.Label
        Me.lblSQLUserName = New System.Windows.Forms.Label
        Me.txtSQLPassword = New System.Windows.Forms.TextBox
        Me.txtSQLUserName = New System.Windows.Forms.TextBox
        Me.optSQLAuthentication = New System.Windows.Forms.RadioButton
        Me.optWindowsAuth = New System.Windows.Forms.RadioButton
        Me.lblRecipeDatabases = New System.Windows.Forms.Label
        Me.cmbRecipeDatabases = New System.Windows.Forms.ComboBox
        Me.lblPortalDatabases = New System.Windows.Forms.Label
        Me.lblServers = New System.Windows.Forms.Label
        Me.cmbPortalDatabases = New System.Windows.Forms.ComboBox
        Me.cmbServers = New System.Windows.Forms.ComboBox
        Me.pnlBackPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBackPanel
        '
        Me.pnlBackPanel.Controls.Add(Me.cmbRecipeDatabases)
        Me.pnlBackPanel.Controls.Add(Me.cmbPortalDatabases)
        Me.pnlBackPanel.Controls.Add(Me.txtSQLPassword)
        Me.pnlBackPanel.Controls.Add(Me.txtSQLUserName)
        Me.pnlBackPanel.Controls.Add(Me.cmbServers)
        Me.pnlBackPanel.Controls.Add(Me.optSQLAuthentication)
        Me.pnlBackPanel.Controls.Add(Me.optWindowsAuth)
        Me.pnlBackPanel.Controls.Add(Me.lblServers)
        Me.pnlBackPanel.Controls.Add(Me.lblSQLUserName)
        Me.pnlBackPanel.Controls.Add(Me.lblSQLPassword)
        Me.pnlBackPanel.Controls.Add(Me.lblPortalDatabases)
        Me.pnlBackPanel.Controls.Add(Me.lblRecipeDatabases)
        Me.pnlBackPanel.Location = New System.Drawing.Point(11, 85)
        Me.pnlBackPanel.Name = "pnlBackPanel"
        Me.pnlBackPanel.Size = New System.Drawing.Size(477, 242)
        Me.pnlBackPanel.TabIndex = 7
        '
        'lblSQLPassword
        '
        Me.lblSQLPassword.AutoSize = True
        Me.lblSQLPassword.Enabled = False
        Me.lblSQLPassword.Location = New System.Drawing.Point(86, 122)
        Me.lblSQLPassword.Name = "lblSQLPassword"
        Me.lblSQLPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblSQLPassword.TabIndex = 11
        Me.lblSQLPassword.Text = "Password"
        Me.lblSQLPassword.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblSQLUserName
        '
        Me.lblSQLUserName.AutoSize = True
        Me.lblSQLUserName.Enabled = False
        Me.lblSQLUserName.Location = New System.Drawing.Point(78, 96)
        Me.lblSQLUserName.Name = "lblSQLUserName"
        Me.lblSQLUserName.Size = New System.Drawing.Size(61, 13)
        Me.lblSQLUserName.TabIndex = 10
        Me.lblSQLUserName.Text = "User name:"
        Me.lblSQLUserName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtSQLPassword
        '
        Me.txtSQLPassword.Enabled = False
        Me.txtSQLPassword.Location = New System.Drawing.Point(145, 119)
        Me.txtSQLPassword.Name = "txtSQLPassword"
        Me.txtSQLPassword.Size = New System.Drawing.Size(329, 20)
        Me.txtSQLPassword.TabIndex = 9
        Me.txtSQLPassword.UseSystemPasswordChar = True
        '
        'txtSQLUserName
        '
        Me.txtSQLUserName.Enabled = False
        Me.txtSQLUserName.Location = New System.Drawing.Point(145, 93)
        Me.txtSQLUserName.Name = "txtSQLUserName"
        Me.txtSQLUserName.Size = New System.Drawing.Size(329, 20)
        Me.txtSQLUserName.TabIndex = 8
        '
        'optSQLAuthentication
        '
        Me.optSQLAuthentication.AutoSize = True
        Me.optSQLAuthentication.Location = New System.Drawing.Point(7, 70)
        Me.optSQLAuthentication.Name = "optSQLAuthentication"
        Me.optSQLAuthentication.Size = New System.Drawing.Size(151, 17)
        Me.optSQLAuthentication.TabIndex = 7
        Me.optSQLAuthentication.Text = "SQL Server Authentication"
        Me.optSQLAuthentication.UseVisualStyleBackColor = True
        '
        'optWindowsAuth
        '
        Me.optWindowsAuth.AutoSize = True
        Me.optWindowsAuth.Checked = True
        Me.optWindowsAuth.Location = New System.Drawing.Point(7, 47)
        Me.optWindowsAuth.Name = "optWindowsAuth"
        Me.optWindowsAuth.Size = New System.Drawing.Size(140, 17)
        Me.optWindowsAuth.TabIndex = 6
        Me.optWindowsAuth.TabStop = True
        Me.optWindowsAuth.Text = "Windows Authentication"
        Me.optWindowsAuth.UseVisualStyleBackColor = True
        '
        'lblRecipeDatabases
        '
        Me.lblRecipeDatabases.AutoSize = True
        Me.lblRecipeDatabases.Location = New System.Drawing.Point(4, 202)
        Me.lblRecipeDatabases.Name = "lblRecipeDatabases"
        Me.lblRecipeDatabases.Size = New System.Drawing.Size(279, 13)
        Me.lblRecipeDatabases.TabIndex = 5
        Me.lblRecipeDatabases.Text = "Select a recipe database or type in a new database name"
        '
        'cmbRecipeDatabases
        '
        Me.cmbRecipeDatabases.FormattingEnabled = True
        Me.cmbRecipeDatabases.Location = New System.Drawing.Point(3, 218)
        Me.cmbRecipeDatabases.Name = "cmbRecipeDatabases"
        Me.cmbRecipeDatabases.Size = New System.Drawing.Size(471, 21)
        Me.cmbRecipeDatabases.TabIndex = 4
        '
        'lblPortalDatabases
        '
        Me.lblPortalDatabases.AutoSize = True
        Me.lblPortalDatabases.Location = New System.Drawing.Point(4, 162)
        Me.lblPortalDatabases.Name = "lblPortalDatabases"
        Me.lblPortalDatabases.Size = New System.Drawing.Size(276, 13)
        Me.lblPortalDatabases.TabIndex = 3
        Me.lblPortalDatabases.Text = "Select a portal database or type in a new database name"
        '
        'lblServers
        '
        Me.lblServers.AutoSize = True
        Me.lblServers.Location = New System.Drawing.Point(4, 4)
        Me.lblServers.Name = "lblServers"
        Me.lblServers.Size = New System.Drawing.Size(316, 13)
        Me.lblServers.TabIndex = 2
        Me.lblServers.Text = "Select a sql server or manually type in the server name if not listed"
        '
        'cmbPortalDatabases
        '
        Me.cmbPortalDatabases.FormattingEnabled = True
        Me.cmbPortalDatabases.Location = New System.Drawing.Point(3, 178)
        Me.cmbPortalDatabases.Name = "cmbPortalDatabases"
        Me.cmbPortalDatabases.Size = New System.Drawing.Size(471, 21)
        Me.cmbPortalDatabases.TabIndex = 1
        '
        'cmbServers
        '
        Me.cmbServers.FormattingEnabled = True
        Me.cmbServers.Location = New System.Drawing.Point(3, 20)
        Me.cmbServers.Name = "cmbServers"
        Me.cmbServers.Size = New System.Drawing.Size(471, 21)
        Me.cmbServers.TabIndex = 0
        '
        'AddRecipeDatabaseDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(500, 384)
        Me.Controls.Add(Me.pnlBackPanel)
        Me.HeaderText = "Configure your new recipe databases."
        Me.Name = "AddRecipeDatabaseDialog"
        Me.Text = "Add New Recipe Database"
        Me.Controls.SetChildIndex(Me.pnlBackPanel, 0)
        Me.pnlBackPanel.ResumeLayout(False)
        Me.pnlBackPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBackPanel As System.Windows.Forms.Panel
    Friend WithEvents cmbPortalDatabases As System.Windows.Forms.ComboBox
    Friend WithEvents cmbServers As System.Windows.Forms.ComboBox
    Friend WithEvents lblServers As System.Windows.Forms.Label
    Friend WithEvents lblPortalDatabases As System.Windows.Forms.Label
    Friend WithEvents lblRecipeDatabases As System.Windows.Forms.Label
    Friend WithEvents cmbRecipeDatabases As System.Windows.Forms.ComboBox
    Friend WithEvents optSQLAuthentication As System.Windows.Forms.RadioButton
    Friend WithEvents optWindowsAuth As System.Windows.Forms.RadioButton
    Friend WithEvents txtSQLPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtSQLUserName As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLPassword As System.Windows.Forms.Label
    Friend WithEvents lblSQLUserName As System.Windows.Forms.Label
End Class
