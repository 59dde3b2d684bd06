Partial Class SignSubmit
  Inherits System.Windows.Forms.Form

  Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
  Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel

  'Form overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  Friend WithEvents txtUsername As System.Windows.Forms.TextBox
  Friend WithEvents lblUsername As System.Windows.Forms.Label
  Friend WithEvents txtPassword As System.Windows.Forms.TextBox
  Friend WithEvents lblPassword As System.Windows.Forms.Label
  Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
  Friend WithEvents btnSubmit As System.Windows.Forms.Button
  Friend WithEvents txtUser As System.Windows.Forms.TextBox
  Friend WithEvents lblFacilityId As System.Windows.Forms.Label
  Friend WithEvents txtFacilityId As System.Windows.Forms.TextBox
  Friend WithEvents btnSave As System.Windows.Forms.Button
  Friend WithEvents txtFacilityName As System.Windows.Forms.TextBox
  Friend WithEvents lblFacilityName As System.Windows.Forms.Label

  Friend WithEvents toolTip As System.Windows.Forms.ToolTip
  Friend WithEvents lblSubmitURL As System.Windows.Forms.Label
  Friend WithEvents cbSubmitURL As System.Windows.Forms.ComboBox

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.lblUsername = New System.Windows.Forms.Label
    Me.txtPassword = New System.Windows.Forms.TextBox
    Me.lblPassword = New System.Windows.Forms.Label
    Me.chkSavePassword = New System.Windows.Forms.CheckBox
    Me.btnSubmit = New System.Windows.Forms.Button
    Me.txtUser = New System.Windows.Forms.TextBox
    Me.lblFacilityId = New System.Windows.Forms.Label
    Me.txtFacilityId = New System.Windows.Forms.TextBox
    Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.txtFacilityName = New System.Windows.Forms.TextBox
    Me.btnSave = New System.Windows.Forms.Button
    Me.lblFacilityName = New System.Windows.Forms.Label
    Me.lblSubmitURL = New System.Windows.Forms.Label
    Me.cbSubmitURL = New System.Windows.Forms.ComboBox
    Me.StatusStrip = New System.Windows.Forms.StatusStrip
    Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
    Me.SuspendLayout()
    '
    'lblUsername
    '
    Me.lblUsername.AutoSize = True
    Me.lblUsername.Location = New System.Drawing.Point(23, 11)
    Me.lblUsername.Name = "lblUsername"
    Me.lblUsername.Size = New System.Drawing.Size(63, 13)
    Me.lblUsername.TabIndex = 0
    Me.lblUsername.Text = "User Name:"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(89, 40)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.txtPassword.Size = New System.Drawing.Size(210, 21)
    Me.txtPassword.TabIndex = 2
    Me.toolTip.SetToolTip(Me.txtPassword, "Enter the password for the data submitter")
    '
    'lblPassword
    '
    Me.lblPassword.AutoSize = True
    Me.lblPassword.Location = New System.Drawing.Point(29, 43)
    Me.lblPassword.Name = "lblPassword"
    Me.lblPassword.Size = New System.Drawing.Size(57, 13)
    Me.lblPassword.TabIndex = 0
    Me.lblPassword.Text = "Password:"
    '
    'chkSavePassword
    '
    Me.chkSavePassword.Location = New System.Drawing.Point(19, 196)
    Me.chkSavePassword.Name = "chkSavePassword"
    Me.chkSavePassword.Size = New System.Drawing.Size(104, 23)
    Me.chkSavePassword.TabIndex = 6
    Me.chkSavePassword.Text = "Save Password"
    '
    'btnSubmit
    '
    Me.btnSubmit.Location = New System.Drawing.Point(224, 195)
    Me.btnSubmit.Name = "btnSubmit"
    Me.btnSubmit.Size = New System.Drawing.Size(75, 22)
    Me.btnSubmit.TabIndex = 8
    Me.btnSubmit.Text = "Submit"
    '
    'txtUser
    '
    Me.txtUser.Location = New System.Drawing.Point(89, 8)
    Me.txtUser.Name = "txtUser"
    Me.txtUser.Size = New System.Drawing.Size(210, 21)
    Me.txtUser.TabIndex = 1
    Me.toolTip.SetToolTip(Me.txtUser, "Enter the username for the data submitter account")
    '
    'lblFacilityId
    '
    Me.lblFacilityId.AutoSize = True
    Me.lblFacilityId.Location = New System.Drawing.Point(28, 75)
    Me.lblFacilityId.Name = "lblFacilityId"
    Me.lblFacilityId.Size = New System.Drawing.Size(58, 13)
    Me.lblFacilityId.TabIndex = 0
    Me.lblFacilityId.Text = "Facility ID:"
    '
    'txtFacilityId
    '
    Me.txtFacilityId.Location = New System.Drawing.Point(89, 72)
    Me.txtFacilityId.Name = "txtFacilityId"
    Me.txtFacilityId.Size = New System.Drawing.Size(210, 21)
    Me.txtFacilityId.TabIndex = 3
    Me.txtFacilityId.Text = "GARMETIX"
    Me.toolTip.SetToolTip(Me.txtFacilityId, "Enter the facility code for the facility that this EDD will be submitted to")
    '
    'txtFacilityName
    '
    Me.txtFacilityName.Location = New System.Drawing.Point(89, 104)
    Me.txtFacilityName.Name = "txtFacilityName"
    Me.txtFacilityName.Size = New System.Drawing.Size(210, 21)
    Me.txtFacilityName.TabIndex = 4
    Me.txtFacilityName.Text = "GARMETIX"
    Me.toolTip.SetToolTip(Me.txtFacilityName, "Enter the facility name for the facility that this EDD will be submitted to")
    '
    'btnSave
    '
    Me.btnSave.Location = New System.Drawing.Point(143, 195)
    Me.btnSave.Name = "btnSave"
    Me.btnSave.Size = New System.Drawing.Size(75, 22)
    Me.btnSave.TabIndex = 7
    Me.btnSave.Text = "Save"
    Me.toolTip.SetToolTip(Me.btnSave, "Click to save EDD as a file.")
    '
    'lblFacilityName
    '
    Me.lblFacilityName.AutoSize = True
    Me.lblFacilityName.Location = New System.Drawing.Point(12, 107)
    Me.lblFacilityName.Name = "lblFacilityName"
    Me.lblFacilityName.Size = New System.Drawing.Size(74, 13)
    Me.lblFacilityName.TabIndex = 0
    Me.lblFacilityName.Text = "Facility Name:"
    '
    'lblSubmitURL
    '
    Me.lblSubmitURL.AutoSize = True
    Me.lblSubmitURL.Location = New System.Drawing.Point(21, 139)
    Me.lblSubmitURL.Name = "lblSubmitURL"
    Me.lblSubmitURL.Size = New System.Drawing.Size(65, 13)
    Me.lblSubmitURL.TabIndex = 0
    Me.lblSubmitURL.Text = "Submit URL:"
    '
    'cbSubmitURL
    '
    Me.cbSubmitURL.FormattingEnabled = True
    Me.cbSubmitURL.Items.AddRange(New Object() {"https://edp-submit.example/edpSubmit.asmx"})
    Me.cbSubmitURL.Location = New System.Drawing.Point(89, 136)
    Me.cbSubmitURL.Name = "cbSubmitURL"
    Me.cbSubmitURL.Size = New System.Drawing.Size(210, 21)
    Me.cbSubmitURL.TabIndex = 5
    Me.cbSubmitURL.Text = "https://edp-submit.example/edpSubmit.asmx"
    '
    'StatusStrip
    '
    Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
    Me.StatusStrip.Location = New System.Drawing.Point(0, 228)
    Me.StatusStrip.Name = "StatusStrip"
    Me.StatusStrip.Size = New System.Drawing.Size(311, 22)
    Me.StatusStrip.TabIndex = 9
    '
    'SignSubmit
    '
    Me.AcceptButton = Me.btnSubmit
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(311, 250)
    Me.Controls.Add(Me.StatusStrip)
    Me.Controls.Add(Me.cbSubmitURL)
    Me.Controls.Add(Me.lblSubmitURL)
    Me.Controls.Add(Me.lblFacilityName)
    Me.Controls.Add(Me.txtFacilityName)
    Me.Controls.Add(Me.btnSave)
    Me.Controls.Add(Me.txtFacilityId)
    Me.Controls.Add(Me.lblFacilityId)
    Me.Controls.Add(Me.btnSubmit)
    Me.Controls.Add(Me.chkSavePassword)
    Me.Controls.Add(Me.txtPassword)
    Me.Controls.Add(Me.lblUsername)
    Me.Controls.Add(Me.txtUser)
    Me.Controls.Add(Me.lblPassword)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "SignSubmit"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Sign and Submit"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
End Class
