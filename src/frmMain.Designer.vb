<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.lbUserName = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.lbPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnLogon = New System.Windows.Forms.Button()
        Me.btnChangePassword = New System.Windows.Forms.Button()
        Me.grpLicence = New System.Windows.Forms.GroupBox()
        Me.lbShopName = New System.Windows.Forms.Label()
        Me.txtShopName = New System.Windows.Forms.TextBox()
        Me.lbAddress = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.lbComName = New System.Windows.Forms.Label()
        Me.txtComName = New System.Windows.Forms.TextBox()
        Me.lbLicenseType = New System.Windows.Forms.Label()
        Me.nudLicenseType = New System.Windows.Forms.NumericUpDown()
        Me.lbNumTerminal = New System.Windows.Forms.Label()
        Me.nudNumTerminal = New System.Windows.Forms.NumericUpDown()
        Me.lbNumMobile = New System.Windows.Forms.Label()
        Me.nudNumMobile = New System.Windows.Forms.NumericUpDown()
        Me.chkTry = New System.Windows.Forms.CheckBox()
        Me.dtpExpDate = New System.Windows.Forms.DateTimePicker()
        Me.lbStartupType = New System.Windows.Forms.Label()
        Me.cboStartupType = New System.Windows.Forms.ComboBox()
        Me.lbModuleType = New System.Windows.Forms.Label()
        Me.nudModuleType = New System.Windows.Forms.NumericUpDown()
        Me.lbEOrderMchtCode = New System.Windows.Forms.Label()
        Me.txtEOrderMchtCode = New System.Windows.Forms.TextBox()
        Me.btnGenerate = New System.Windows.Forms.Button()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.grpMail = New System.Windows.Forms.GroupBox()
        Me.lbTo = New System.Windows.Forms.Label()
        Me.txtTo = New System.Windows.Forms.TextBox()
        Me.lbFrom = New System.Windows.Forms.Label()
        Me.txtFrom = New System.Windows.Forms.TextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.grpLicence.SuspendLayout()
        Me.grpMail.SuspendLayout()
        CType(Me.nudLicenseType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNumTerminal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNumMobile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudModuleType, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbUserName
        '
        Me.lbUserName.Location = New System.Drawing.Point(12, 12)
        Me.lbUserName.Name = "lbUserName"
        Me.lbUserName.Size = New System.Drawing.Size(100, 20)
        Me.lbUserName.TabIndex = 0
        Me.lbUserName.Text = "User Name"
        Me.lbUserName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(118, 12)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(150, 20)
        Me.txtUserName.TabIndex = 1
        '
        'lbPassword
        '
        Me.lbPassword.Location = New System.Drawing.Point(12, 38)
        Me.lbPassword.Name = "lbPassword"
        Me.lbPassword.Size = New System.Drawing.Size(100, 20)
        Me.lbPassword.TabIndex = 2
        Me.lbPassword.Text = "Password"
        Me.lbPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(118, 38)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(150, 20)
        Me.txtPassword.TabIndex = 3
        '
        'btnLogon
        '
        Me.btnLogon.Location = New System.Drawing.Point(286, 11)
        Me.btnLogon.Name = "btnLogon"
        Me.btnLogon.Size = New System.Drawing.Size(75, 23)
        Me.btnLogon.TabIndex = 4
        Me.btnLogon.Text = "Logon"
        '
        'btnChangePassword
        '
        Me.btnChangePassword.Enabled = False
        Me.btnChangePassword.Location = New System.Drawing.Point(286, 37)
        Me.btnChangePassword.Name = "btnChangePassword"
        Me.btnChangePassword.Size = New System.Drawing.Size(120, 23)
        Me.btnChangePassword.TabIndex = 5
        Me.btnChangePassword.Text = "Change Password"
        '
        'grpLicence
        '
        Me.grpLicence.Controls.Add(Me.lbShopName)
        Me.grpLicence.Controls.Add(Me.txtShopName)
        Me.grpLicence.Controls.Add(Me.lbAddress)
        Me.grpLicence.Controls.Add(Me.txtAddress)
        Me.grpLicence.Controls.Add(Me.lbComName)
        Me.grpLicence.Controls.Add(Me.txtComName)
        Me.grpLicence.Controls.Add(Me.lbLicenseType)
        Me.grpLicence.Controls.Add(Me.nudLicenseType)
        Me.grpLicence.Controls.Add(Me.lbNumTerminal)
        Me.grpLicence.Controls.Add(Me.nudNumTerminal)
        Me.grpLicence.Controls.Add(Me.lbNumMobile)
        Me.grpLicence.Controls.Add(Me.nudNumMobile)
        Me.grpLicence.Controls.Add(Me.chkTry)
        Me.grpLicence.Controls.Add(Me.dtpExpDate)
        Me.grpLicence.Controls.Add(Me.lbStartupType)
        Me.grpLicence.Controls.Add(Me.cboStartupType)
        Me.grpLicence.Controls.Add(Me.lbModuleType)
        Me.grpLicence.Controls.Add(Me.nudModuleType)
        Me.grpLicence.Controls.Add(Me.lbEOrderMchtCode)
        Me.grpLicence.Controls.Add(Me.txtEOrderMchtCode)
        Me.grpLicence.Controls.Add(Me.btnGenerate)
        Me.grpLicence.Controls.Add(Me.txtCode)
        Me.grpLicence.Enabled = False
        Me.grpLicence.Location = New System.Drawing.Point(12, 70)
        Me.grpLicence.Name = "grpLicence"
        Me.grpLicence.Size = New System.Drawing.Size(436, 420)
        Me.grpLicence.TabIndex = 6
        Me.grpLicence.Text = "Licence Code"
        '
        'lbShopName
        '
        Me.lbShopName.Location = New System.Drawing.Point(12, 20)
        Me.lbShopName.Name = "lbShopName"
        Me.lbShopName.Size = New System.Drawing.Size(116, 20)
        Me.lbShopName.TabIndex = 0
        Me.lbShopName.Text = "Shop Name"
        Me.lbShopName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtShopName
        '
        Me.txtShopName.Location = New System.Drawing.Point(134, 20)
        Me.txtShopName.Name = "txtShopName"
        Me.txtShopName.Size = New System.Drawing.Size(290, 20)
        Me.txtShopName.TabIndex = 1
        '
        'lbAddress
        '
        Me.lbAddress.Location = New System.Drawing.Point(12, 46)
        Me.lbAddress.Name = "lbAddress"
        Me.lbAddress.Size = New System.Drawing.Size(116, 20)
        Me.lbAddress.TabIndex = 2
        Me.lbAddress.Text = "Address"
        Me.lbAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(134, 46)
        Me.txtAddress.Multiline = True
        Me.txtAddress.AcceptsReturn = True
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(290, 60)
        Me.txtAddress.TabIndex = 3
        '
        'lbComName
        '
        Me.lbComName.Location = New System.Drawing.Point(12, 112)
        Me.lbComName.Name = "lbComName"
        Me.lbComName.Size = New System.Drawing.Size(116, 20)
        Me.lbComName.TabIndex = 4
        Me.lbComName.Text = "Company Name"
        Me.lbComName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtComName
        '
        Me.txtComName.Location = New System.Drawing.Point(134, 112)
        Me.txtComName.Name = "txtComName"
        Me.txtComName.Size = New System.Drawing.Size(290, 20)
        Me.txtComName.TabIndex = 5
        '
        'lbLicenseType
        '
        Me.lbLicenseType.Location = New System.Drawing.Point(12, 138)
        Me.lbLicenseType.Name = "lbLicenseType"
        Me.lbLicenseType.Size = New System.Drawing.Size(116, 20)
        Me.lbLicenseType.TabIndex = 6
        Me.lbLicenseType.Text = "Licence Type"
        Me.lbLicenseType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudLicenseType
        '
        Me.nudLicenseType.Location = New System.Drawing.Point(134, 138)
        Me.nudLicenseType.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudLicenseType.Name = "nudLicenseType"
        Me.nudLicenseType.Size = New System.Drawing.Size(120, 20)
        Me.nudLicenseType.TabIndex = 7
        '
        'lbNumTerminal
        '
        Me.lbNumTerminal.Location = New System.Drawing.Point(12, 164)
        Me.lbNumTerminal.Name = "lbNumTerminal"
        Me.lbNumTerminal.Size = New System.Drawing.Size(116, 20)
        Me.lbNumTerminal.TabIndex = 8
        Me.lbNumTerminal.Text = "Terminals"
        Me.lbNumTerminal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudNumTerminal
        '
        Me.nudNumTerminal.Location = New System.Drawing.Point(134, 164)
        Me.nudNumTerminal.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudNumTerminal.Name = "nudNumTerminal"
        Me.nudNumTerminal.Size = New System.Drawing.Size(120, 20)
        Me.nudNumTerminal.TabIndex = 9
        '
        'lbNumMobile
        '
        Me.lbNumMobile.Location = New System.Drawing.Point(12, 190)
        Me.lbNumMobile.Name = "lbNumMobile"
        Me.lbNumMobile.Size = New System.Drawing.Size(116, 20)
        Me.lbNumMobile.TabIndex = 10
        Me.lbNumMobile.Text = "Mobiles"
        Me.lbNumMobile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudNumMobile
        '
        Me.nudNumMobile.Location = New System.Drawing.Point(134, 190)
        Me.nudNumMobile.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudNumMobile.Name = "nudNumMobile"
        Me.nudNumMobile.Size = New System.Drawing.Size(120, 20)
        Me.nudNumMobile.TabIndex = 11
        '
        'chkTry
        '
        Me.chkTry.Location = New System.Drawing.Point(12, 216)
        Me.chkTry.Name = "chkTry"
        Me.chkTry.Size = New System.Drawing.Size(120, 20)
        Me.chkTry.TabIndex = 12
        Me.chkTry.Text = "Trial, expires"
        '
        'dtpExpDate
        '
        Me.dtpExpDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        Me.dtpExpDate.Location = New System.Drawing.Point(134, 216)
        Me.dtpExpDate.Name = "dtpExpDate"
        Me.dtpExpDate.Size = New System.Drawing.Size(150, 20)
        Me.dtpExpDate.TabIndex = 13
        '
        'lbStartupType
        '
        Me.lbStartupType.Location = New System.Drawing.Point(12, 242)
        Me.lbStartupType.Name = "lbStartupType"
        Me.lbStartupType.Size = New System.Drawing.Size(116, 20)
        Me.lbStartupType.TabIndex = 14
        Me.lbStartupType.Text = "Startup Type"
        Me.lbStartupType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboStartupType
        '
        Me.cboStartupType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStartupType.Location = New System.Drawing.Point(134, 242)
        Me.cboStartupType.Name = "cboStartupType"
        Me.cboStartupType.Size = New System.Drawing.Size(150, 21)
        Me.cboStartupType.TabIndex = 15
        '
        'lbModuleType
        '
        Me.lbModuleType.Location = New System.Drawing.Point(12, 268)
        Me.lbModuleType.Name = "lbModuleType"
        Me.lbModuleType.Size = New System.Drawing.Size(116, 20)
        Me.lbModuleType.TabIndex = 16
        Me.lbModuleType.Text = "Module Type"
        Me.lbModuleType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'nudModuleType
        '
        Me.nudModuleType.Location = New System.Drawing.Point(134, 268)
        Me.nudModuleType.Maximum = Integer.MaxValue
        Me.nudModuleType.Name = "nudModuleType"
        Me.nudModuleType.Size = New System.Drawing.Size(120, 20)
        Me.nudModuleType.TabIndex = 17
        '
        'lbEOrderMchtCode
        '
        Me.lbEOrderMchtCode.Location = New System.Drawing.Point(12, 294)
        Me.lbEOrderMchtCode.Name = "lbEOrderMchtCode"
        Me.lbEOrderMchtCode.Size = New System.Drawing.Size(116, 20)
        Me.lbEOrderMchtCode.TabIndex = 18
        Me.lbEOrderMchtCode.Text = "E-Order Merchant"
        Me.lbEOrderMchtCode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtEOrderMchtCode
        '
        Me.txtEOrderMchtCode.Location = New System.Drawing.Point(134, 294)
        Me.txtEOrderMchtCode.Name = "txtEOrderMchtCode"
        Me.txtEOrderMchtCode.Size = New System.Drawing.Size(290, 20)
        Me.txtEOrderMchtCode.TabIndex = 19
        '
        'btnGenerate
        '
        Me.btnGenerate.Location = New System.Drawing.Point(349, 320)
        Me.btnGenerate.Name = "btnGenerate"
        Me.btnGenerate.Size = New System.Drawing.Size(75, 23)
        Me.btnGenerate.TabIndex = 20
        Me.btnGenerate.Text = "Generate"
        '
        'txtCode
        '
        Me.txtCode.Location = New System.Drawing.Point(12, 350)
        Me.txtCode.Multiline = True
        Me.txtCode.Name = "txtCode"
        Me.txtCode.ReadOnly = True
        Me.txtCode.Size = New System.Drawing.Size(412, 60)
        Me.txtCode.TabIndex = 21
        '
        'grpMail
        '
        Me.grpMail.Controls.Add(Me.lbTo)
        Me.grpMail.Controls.Add(Me.txtTo)
        Me.grpMail.Controls.Add(Me.lbFrom)
        Me.grpMail.Controls.Add(Me.txtFrom)
        Me.grpMail.Controls.Add(Me.btnSend)
        Me.grpMail.Enabled = False
        Me.grpMail.Location = New System.Drawing.Point(12, 498)
        Me.grpMail.Name = "grpMail"
        Me.grpMail.Size = New System.Drawing.Size(436, 78)
        Me.grpMail.TabIndex = 7
        Me.grpMail.Text = "Mail the Code"
        '
        'lbTo
        '
        Me.lbTo.Location = New System.Drawing.Point(12, 20)
        Me.lbTo.Name = "lbTo"
        Me.lbTo.Size = New System.Drawing.Size(116, 20)
        Me.lbTo.TabIndex = 0
        Me.lbTo.Text = "To"
        Me.lbTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtTo
        '
        Me.txtTo.Location = New System.Drawing.Point(134, 20)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(290, 20)
        Me.txtTo.TabIndex = 1
        '
        'lbFrom
        '
        Me.lbFrom.Location = New System.Drawing.Point(12, 46)
        Me.lbFrom.Name = "lbFrom"
        Me.lbFrom.Size = New System.Drawing.Size(116, 20)
        Me.lbFrom.TabIndex = 2
        Me.lbFrom.Text = "From"
        Me.lbFrom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(134, 46)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(200, 20)
        Me.txtFrom.TabIndex = 3
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(349, 45)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 4
        Me.btnSend.Text = "Send"
        '
        'frmMain
        '
        Me.AcceptButton = Me.btnLogon
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 588)
        Me.Controls.Add(Me.grpMail)
        Me.Controls.Add(Me.grpLicence)
        Me.Controls.Add(Me.btnChangePassword)
        Me.Controls.Add(Me.btnLogon)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lbPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.lbUserName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RegisterKey"
        Me.grpLicence.ResumeLayout(False)
        Me.grpLicence.PerformLayout()
        Me.grpMail.ResumeLayout(False)
        Me.grpMail.PerformLayout()
        CType(Me.nudLicenseType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNumTerminal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNumMobile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudModuleType, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbUserName As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents lbPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnLogon As System.Windows.Forms.Button
    Friend WithEvents btnChangePassword As System.Windows.Forms.Button
    Friend WithEvents grpLicence As System.Windows.Forms.GroupBox
    Friend WithEvents lbShopName As System.Windows.Forms.Label
    Friend WithEvents txtShopName As System.Windows.Forms.TextBox
    Friend WithEvents lbAddress As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents lbComName As System.Windows.Forms.Label
    Friend WithEvents txtComName As System.Windows.Forms.TextBox
    Friend WithEvents lbLicenseType As System.Windows.Forms.Label
    Friend WithEvents nudLicenseType As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbNumTerminal As System.Windows.Forms.Label
    Friend WithEvents nudNumTerminal As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbNumMobile As System.Windows.Forms.Label
    Friend WithEvents nudNumMobile As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkTry As System.Windows.Forms.CheckBox
    Friend WithEvents dtpExpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents lbStartupType As System.Windows.Forms.Label
    Friend WithEvents cboStartupType As System.Windows.Forms.ComboBox
    Friend WithEvents lbModuleType As System.Windows.Forms.Label
    Friend WithEvents nudModuleType As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbEOrderMchtCode As System.Windows.Forms.Label
    Friend WithEvents txtEOrderMchtCode As System.Windows.Forms.TextBox
    Friend WithEvents btnGenerate As System.Windows.Forms.Button
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents grpMail As System.Windows.Forms.GroupBox
    Friend WithEvents lbTo As System.Windows.Forms.Label
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents lbFrom As System.Windows.Forms.Label
    Friend WithEvents txtFrom As System.Windows.Forms.TextBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
End Class
