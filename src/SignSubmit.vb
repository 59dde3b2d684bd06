Imports log4net
Imports EarthSoft.Common
Imports EarthSoft.enterprise.earthsoft.com
Imports EarthSoft.Common.Utilities

Imports System.Security

Public Class SignSubmit

  Inherits System.Windows.Forms.Form
  ''' <summary>
  ''' The format definition supplies the schema id that keys the saved settings and names files, and
  ''' its SignAndSave and CustomHandler do the packaging and sending.
  ''' </summary>
  Public EddSource As EarthSoft.EDP.EddFormatDefinition
  Dim resource As System.Resources.ResourceManager = Resources.GetResourceManager("")
  Private Shared log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(SignSubmit))
  ''' <summary>
  ''' UserName and Pwd are filled by SignSubmitEdd and read later by SubmitEdd, so SubmitEdd depends
  ''' on SignSubmitEdd having run first.
  ''' </summary>
  Private UserName As String = String.Empty
  Private Pwd As String = String.Empty

  Private Enum SignSubmitType
    Save
    Submit
  End Enum
  ''' <summary>
  ''' This is the credential passed to SignAndSave; SignSubmitEdd sets it from the password box
  ''' according to txtPassword.Tag.
  ''' </summary>
  Private HashedPwd As String = String.Empty
  ''' <summary>
  ''' Sign_Load reads EddSource.Schema.Id, so efd must not be Nothing when the form loads.
  ''' </summary>
  Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition)
    MyBase.New()

    InitializeComponent()
    AddHandler Me.HelpRequested, AddressOf Help.HelpRequested
    EddSource = efd
  End Sub

  Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
    SignSubmitEdd(SignSubmitType.Submit)
  End Sub
  Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
    SignSubmitEdd(SignSubmitType.Save)
  End Sub

  ''' <summary>
  ''' Both buttons run this shared path. It checks the user, then the password, then the facility
  ''' id, and returns with focus on the first empty one. It then stores or clears the remembered
  ''' login and branches on type. The Finally block resets the cursor and status label and disposes
  ''' the dialog, even after an early Return.
  ''' </summary>
  Private Sub SignSubmitEdd(ByVal type As SignSubmitType)
    Dim sfd As New SaveFileDialog
    Dim currUser As EarthSoft.Common.CurrentUser = CurrentUser.GetCurrentUser()
    Dim KeyPrefix As String = EddSource.Schema.Id
    Try
      Cursor.Current = Cursors.WaitCursor

      UserName = txtUser.Text.Trim
      Pwd = txtPassword.Text.Trim
      'validate the password and user
      If UserName.Length = 0 Then
        Message.Show("Invalid User name", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        txtUser.Focus()
        Return
      End If

      If Pwd.Length = 0 Then
        Message.Show("Invalid Password", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        txtPassword.Focus()
        Return
      End If

      If txtFacilityId.Text.Length = 0 Then
        ' The facility id box's tooltip text doubles as the validation message.
        Message.Show(toolTip.GetToolTip(txtFacilityId), Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        txtFacilityId.Focus()
        Return
      End If

      ' A Tag of Nothing means the password was typed, because KeyPress clears Tag, so it is
      ' hashed; any other Tag makes the text count as already hashed.
      If txtPassword.Tag Is Nothing Then
        HashedPwd = EarthSoft.Common.Utilities.[String].HashPassword(Pwd)
      Else
        HashedPwd = Pwd
      End If

      ' Keys are prefixed with the schema id, so each format remembers its own login; unchecking
      ' only writes "False" and leaves any stored user and password values as they were.
      If chkSavePassword.Checked Then
        currUser.SetValue(KeyPrefix & "_SignedEDDUser", UserName)
        If chkSavePassword.Checked Then
          currUser.SetValue(KeyPrefix & "_SignedEDDPassword", Encryption.EncryptStringBase64(Pwd))
        End If
        currUser.SetValue(KeyPrefix & "_SignedEDDSaveChecked", "True")
      Else
        currUser.SetValue(KeyPrefix & "_SignedEDDSaveChecked", "False")
      End If

      Select Case type
        Case SignSubmitType.Save
          With sfd
            .InitialDirectory = Settings.GetLocalWorkingFolder
            .AddExtension = True
            .Title = "Save Data File As"
            .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
            .DefaultExt = ".zip"
            ' With facility "F1" and schema "S", the default name is the minute timestamp followed
            ' by ".F1.S".
            .FileName = String.Format("{0:yyyyMMdd HHmm}.{1}.{2}", Date.Now, txtFacilityId.Text, EddSource.Schema.Id)
            ' Blanking FileName on Cancel makes the length check below skip saving.
            If .ShowDialog = Windows.Forms.DialogResult.Cancel Then
              .FileName = String.Empty
            End If
          End With
          If sfd.FileName.Length > 0 Then
            Dim dataFile As String = sfd.FileName
            ' Any other extension gets ".zip" appended, so "out.txt" becomes "out.txt.zip".
            If IO.Path.GetExtension(dataFile).ToLower <> ".zip" AndAlso IO.Path.GetExtension(dataFile).ToLower <> ".edd" Then
              dataFile = dataFile + ".zip"
            End If
            ' The form closes only when SignAndSave reports success; otherwise it stays open for
            ' another try.
            If EddSource.SignAndSave(dataFile, UserName, HashedPwd) Then
              Message.Show("EDD Signed and Saved", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
              Me.Close()
            End If
          End If
        Case SignSubmitType.Submit
          Dim SubmitURL As String = cbSubmitURL.Text
          If SubmitURL.Length = 0 Then
            Message.Show("Invalid URL", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
            cbSubmitURL.Focus()
            Return
          End If
          ' If CustomHandler is not a MILERENHandler, the cast throws, and the outer Catch shows
          ' the exception.
          CType(EddSource.CustomHandler, MILERENHandler).Url = SubmitURL
          SubmitEdd()
      End Select
    Catch ex As Exception
      Message.Show(ex)
    Finally
      Cursor.Current = Cursors.Default
      lblStatus.Text = String.Empty
      sfd.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' The server sequence is: authenticate for a token, sign the EDD into memory, send it in chunks
  ''' under that token, then finalize with the file name and a checksum. Each stage sets lblStatus
  ''' and calls DoEvents so the label repaints before the blocking call.
  ''' </summary>
  Private Sub SubmitEdd()
    Try
      ' The format string already ends in ".zip", so the check below leaves this name unchanged.
      Dim DataFilePath As String = String.Format("{0:yyyyMMdd HHmm}.{1}.{2}.zip", Date.Now, txtFacilityId.Text, EddSource.Schema.Id)
      If IO.Path.GetExtension(DataFilePath).ToLower <> ".zip" Then
        DataFilePath = DataFilePath + ".zip"
      End If

      Dim edpSubmit As edpSubmit = EddSource.CustomHandler.edpSubmit
      lblStatus.Text = "Authentication ...."
      Application.DoEvents()
      ' The server receives the trimmed password as entered, while signing below uses HashedPwd.
      Dim token As String = edpSubmit.authenticateUser(UserName, Pwd)
      If String.IsNullOrEmpty(token) Then
        Message.Show("Your Username and Password were not accepted by the server.  Please try again.", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        Return
      End If
      lblStatus.Text = "Packaging EDD ..."
      Application.DoEvents()

      Dim ms As New System.IO.MemoryStream
      If Not EddSource.SignAndSave(ms, UserName, HashedPwd) Then
        Message.Show("Unable to zip EDD.  Please try again.", Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        Return
      End If


      lblStatus.Text = "Sending EDD ..."
      Application.DoEvents()

      Dim EddData As Byte() = ms.ToArray()
      Dim size As Integer = 4096

      Dim i As Integer = 0

      ' A 10000-byte EDD goes out as 4096, 4096, then a 1808-byte tail copied into an exact-size
      ' buffer. An 8192-byte EDD sends two full chunks and ends with no tail, and an empty one
      ' sends nothing.
      While i < EddData.Length
        If EddData.Length - i < size Then
          Dim sendBuff((EddData.Length - i) - 1) As Byte
          Array.Copy(EddData, i, sendBuff, 0, EddData.Length - i)
          edpSubmit.sendBytes(token, 0, sendBuff.Length, sendBuff)
          Exit While
        End If
        Dim buff(size - 1) As Byte
        Array.Copy(EddData, i, buff, 0, size)
        edpSubmit.sendBytes(token, 0, buff.Length, buff)
        i = i + size
      End While

      ' The checksum is built from the same stream that was chunked and travels with the final
      ' call alongside the file name.
      Dim csum As New EarthSoft.Common.Utilities.Checksum(ms)
      Try
        edpSubmit.sendBytesFinal(token, DataFilePath, csum.ToString)
      Catch ex2 As Exception
        log.Error(ex2.Message, ex2)
        Message.Show("A failure occurred while transmitting the EDD, please try again." & Environment.NewLine & ex2.Message, Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
        Return
      End Try
      edpSubmit = Nothing
      Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", DataFilePath), Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
    Catch ex As Exception
      Message.Show(ex.Message, Message.Type.Information, "", MessageBoxButtons.OK, MessageBoxDefaultButton.Button1)
    Finally
      Cursor.Current = Cursors.Default
      lblStatus.Text = String.Empty
    End Try
  End Sub

  ''' <summary>
  ''' A saved login is restored only when the save flag is "True", and the user name is filled in
  ''' only if the decrypted password is non-empty.
  ''' </summary>
  Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    lblStatus.Text = String.Empty

    Dim currUser As CurrentUser = CurrentUser.GetCurrentUser()
    Dim KeyPrefix As String = EddSource.Schema.Id
    If currUser.GetValue(KeyPrefix & "_SignedEDDSaveChecked", String.Empty) = "True" Then
      Dim enc As String = currUser.GetValue(KeyPrefix & "_SignedEDDPassword", String.Empty)
      txtPassword.Text = Encryption.DecryptStringBase64(enc)
      If txtPassword.Text.Length > 0 Then
        txtUser.Text = currUser.GetValue(KeyPrefix & "_SignedEDDUser", String.Empty)
        chkSavePassword.Checked = True
      Else
        chkSavePassword.Checked = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Any keystroke clears Tag, so edited text is hashed on the next sign.
  ''' </summary>
  Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
    txtPassword.Tag = Nothing
  End Sub
End Class
