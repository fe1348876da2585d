<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMPEntreDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDMPEntreDataManager))
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtHostPort = New System.Windows.Forms.TextBox()
        Me.lblHostPort = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtHostAddress = New System.Windows.Forms.TextBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblBaseAddress = New System.Windows.Forms.Label()
        Me.lblUsersPerQuery = New System.Windows.Forms.Label()
        Me.nudUsersPerQuery = New System.Windows.Forms.NumericUpDown()
        Me.nudRetryAttempts = New System.Windows.Forms.NumericUpDown()
        Me.lRetryAttempts = New System.Windows.Forms.Label()
        Me.lRetryOffset = New System.Windows.Forms.Label()
        Me.nudRetryOffset = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRetryAttempts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRetryOffset, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 270)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(438, 124)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(105, 224)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 32)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(326, 224)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 32)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(12, 224)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 32)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtHostPort
        '
        Me.txtHostPort.Location = New System.Drawing.Point(105, 52)
        Me.txtHostPort.Name = "txtHostPort"
        Me.txtHostPort.Size = New System.Drawing.Size(321, 20)
        Me.txtHostPort.TabIndex = 76
        '
        'lblHostPort
        '
        Me.lblHostPort.AutoSize = True
        Me.lblHostPort.Location = New System.Drawing.Point(49, 52)
        Me.lblHostPort.Name = "lblHostPort"
        Me.lblHostPort.Size = New System.Drawing.Size(57, 13)
        Me.lblHostPort.TabIndex = 77
        Me.lblHostPort.Text = "Host Port: "
        Me.lblHostPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(105, 112)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(321, 20)
        Me.txtPassword.TabIndex = 72
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(105, 82)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(321, 20)
        Me.txtUserName.TabIndex = 71
        '
        'txtHostAddress
        '
        Me.txtHostAddress.Location = New System.Drawing.Point(105, 22)
        Me.txtHostAddress.Name = "txtHostAddress"
        Me.txtHostAddress.Size = New System.Drawing.Size(321, 20)
        Me.txtHostAddress.TabIndex = 70
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(40, 85)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(66, 13)
        Me.lblUserName.TabIndex = 73
        Me.lblUserName.Text = "User Name: "
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(47, 115)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(59, 13)
        Me.lblPassword.TabIndex = 74
        Me.lblPassword.Text = "Password: "
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBaseAddress
        '
        Me.lblBaseAddress.AutoSize = True
        Me.lblBaseAddress.Location = New System.Drawing.Point(30, 22)
        Me.lblBaseAddress.Name = "lblBaseAddress"
        Me.lblBaseAddress.Size = New System.Drawing.Size(76, 13)
        Me.lblBaseAddress.TabIndex = 75
        Me.lblBaseAddress.Text = "Host Address: "
        Me.lblBaseAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUsersPerQuery
        '
        Me.lblUsersPerQuery.AutoSize = True
        Me.lblUsersPerQuery.Location = New System.Drawing.Point(19, 144)
        Me.lblUsersPerQuery.Name = "lblUsersPerQuery"
        Me.lblUsersPerQuery.Size = New System.Drawing.Size(83, 13)
        Me.lblUsersPerQuery.TabIndex = 193
        Me.lblUsersPerQuery.Text = "Pagination Size:"
        '
        'nudUsersPerQuery
        '
        Me.nudUsersPerQuery.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.nudUsersPerQuery.Location = New System.Drawing.Point(105, 142)
        Me.nudUsersPerQuery.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudUsersPerQuery.Name = "nudUsersPerQuery"
        Me.nudUsersPerQuery.Size = New System.Drawing.Size(92, 20)
        Me.nudUsersPerQuery.TabIndex = 192
        Me.nudUsersPerQuery.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'nudRetryAttempts
        '
        Me.nudRetryAttempts.Location = New System.Drawing.Point(105, 169)
        Me.nudRetryAttempts.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudRetryAttempts.Name = "nudRetryAttempts"
        Me.nudRetryAttempts.Size = New System.Drawing.Size(92, 20)
        Me.nudRetryAttempts.TabIndex = 194
        Me.nudRetryAttempts.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'lRetryAttempts
        '
        Me.lRetryAttempts.AutoSize = True
        Me.lRetryAttempts.Location = New System.Drawing.Point(23, 171)
        Me.lRetryAttempts.Name = "lRetryAttempts"
        Me.lRetryAttempts.Size = New System.Drawing.Size(79, 13)
        Me.lRetryAttempts.TabIndex = 195
        Me.lRetryAttempts.Text = "Retry Attempts:"
        '
        'lRetryOffset
        '
        Me.lRetryOffset.AutoSize = True
        Me.lRetryOffset.Location = New System.Drawing.Point(12, 197)
        Me.lRetryOffset.Name = "lRetryOffset"
        Me.lRetryOffset.Size = New System.Drawing.Size(88, 13)
        Me.lRetryOffset.TabIndex = 198
        Me.lRetryOffset.Text = "Retry Offset (ms):"
        '
        'nudRetryOffset
        '
        Me.nudRetryOffset.Location = New System.Drawing.Point(105, 195)
        Me.nudRetryOffset.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudRetryOffset.Minimum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.nudRetryOffset.Name = "nudRetryOffset"
        Me.nudRetryOffset.Size = New System.Drawing.Size(92, 20)
        Me.nudRetryOffset.TabIndex = 197
        Me.nudRetryOffset.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'frmDMPEntreDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(438, 394)
        Me.Controls.Add(Me.lRetryOffset)
        Me.Controls.Add(Me.nudRetryOffset)
        Me.Controls.Add(Me.lRetryAttempts)
        Me.Controls.Add(Me.nudRetryAttempts)
        Me.Controls.Add(Me.lblUsersPerQuery)
        Me.Controls.Add(Me.nudUsersPerQuery)
        Me.Controls.Add(Me.txtHostPort)
        Me.Controls.Add(Me.lblHostPort)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtHostAddress)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblBaseAddress)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(380, 300)
        Me.Name = "frmDMPEntreDataManager"
        Me.Text = "Entre Data Manager Setup"
        CType(Me.nudUsersPerQuery, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRetryAttempts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRetryOffset, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblStatus As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Private WithEvents txtHostPort As TextBox
    Private WithEvents lblHostPort As Label
    Private WithEvents txtPassword As TextBox
    Private WithEvents txtUserName As TextBox
    Private WithEvents txtHostAddress As TextBox
    Private WithEvents lblUserName As Label
    Private WithEvents lblPassword As Label
    Private WithEvents lblBaseAddress As Label
    Friend WithEvents lblUsersPerQuery As Label
    Friend WithEvents nudUsersPerQuery As NumericUpDown
    Friend WithEvents nudRetryAttempts As NumericUpDown
    Friend WithEvents lRetryAttempts As Label
    Friend WithEvents lRetryOffset As Label
    Friend WithEvents nudRetryOffset As NumericUpDown
End Class
