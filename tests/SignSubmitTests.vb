Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>J6 and J7: the sign-and-submit dialog through its own buttons.</summary>
Public Class SignSubmitTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit constructs a new instance for each test and calls Dispose afterwards, so every test
    ''' gets its own Edd, dialog, inbox and server.
    ''' </summary>
    Private ReadOnly edd As New Edd()
    Private ReadOnly dialog As SignSubmit
    ''' <summary>
    ''' A unique folder holds the files the server stores for this test and the per-user settings.
    ''' </summary>
    Private ReadOnly inbox As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private server As Process

    Public Sub New()
        edd.Add("EPAR2SMP_v1", "sys_sample_code=S1", "sample_type_code=N", "sys_loc_code=MW-01")
        ' Clearing the shown messages lets Click report only messages raised during this test.
        EarthSoft.Common.Message.Shown.Clear()
        ' Pointing the user configuration folder inside the test's own folder keeps remembered
        ' credentials from passing between tests.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(inbox, "user"))
        dialog = Show()
    End Sub

    Private Function Show() As SignSubmit
        Dim form As New SignSubmit(edd.Efd)
        form.Show()
        Return form
    End Function

    Private Function Find(Of T As Control)(name As String, Optional form As Form = Nothing) As T
        ' The search also covers nested controls. Index 0 throws if no control has the name.
        Return CType(If(form, dialog).Controls.Find(name, True)(0), T)
    End Function

    Private Function Click(button As String) As String
        ' PerformClick runs the handler before returning, so the last shown message, or Nothing,
        ' belongs to this click.
        Find(Of Button)(button).PerformClick()
        Return EarthSoft.Common.Message.Shown.LastOrDefault()
    End Function

    Private Sub FillIn(password As String)
        Find(Of TextBox)("txtUser").Text = "ann"
        Find(Of TextBox)("txtPassword").Text = password
        Find(Of TextBox)("txtFacilityId").Text = "F1"
    End Sub

    ''' <summary>Starts the submit server on a free port of this machine; returns its URL.</summary>
    Private Function StartServer() As String
        Dim users As String = Path.GetTempFileName()
        ' The server reads user names and passwords as tab-separated lines.
        File.WriteAllText(users, "ann" & vbTab & "secret")
        ' Binding to port 0 gets a free port from the system, which is released before the server
        ' binds to it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SubmitServer.exe"), port, users, inbox)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the server's first output line waits until it has started, before the URL is
        ' used.
        server.StandardOutput.ReadLine()
        Return String.Format("http://127.0.0.1:{0}/edpSubmit.asmx", port)
    End Function

    <Fact>
    Public Sub SaveChecksUserPasswordAndFacility()
        ' The fields start empty, so the checks fail in order: user name, then password, then
        ' facility.
        Assert.Equal("Invalid User name", Click("btnSave"))
        Find(Of TextBox)("txtUser").Text = "ann"
        Assert.Equal("Invalid Password", Click("btnSave"))
        Find(Of TextBox)("txtPassword").Text = "secret"
        ' The facility is blanked so that only the facility check can fail.
        Find(Of TextBox)("txtFacilityId").Text = ""
        Assert.Equal("Enter the facility code for the facility that this EDD will be submitted to", Click("btnSave"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheSignedEddWhereTheSaveDialogSays()
        FillIn("secret")
        ' The name has no extension; Save is expected to add .zip.
        Dim name As String = Path.Combine(Directory.CreateDirectory(inbox).FullName, "signed")
        AnswerFileDialog("Save Data File As", "Save", name)

        Assert.Equal("EDD Signed and Saved", Click("btnSave"))
        Assert.True(File.Exists(name & ".zip"))
        Dim reopened As New Edd()
        ' Reopening the archive proves it holds the sample's data and not only a signature.
        Assert.True(reopened.Handler.Open(name & ".zip", reopened.Efd))
        Assert.Equal("MW-01", reopened.Efd.Tables("EPAR2SMP_v1").Rows(0)("sys_loc_code"))
    End Sub

    <Fact>
    Public Sub SubmitSendsTheSignedEddAndRemembersTheUser()
        ' The 300 extra samples make the archive larger than 2 × 4096 bytes, so the submit carries
        ' a larger payload. With the constructor's sample, the total is 301 rows.
        For n As Integer = 1 To 300
            edd.Add("EPAR2SMP_v1", "sys_sample_code=" & Guid.NewGuid().ToString("N"), "sample_type_code=N", "sys_loc_code=" & Guid.NewGuid().ToString("N"))
        Next
        ' The default submit URL is https; the test swaps in the local http server.
        Assert.StartsWith("https://", Find(Of ComboBox)("cbSubmitURL").Text)
        Find(Of ComboBox)("cbSubmitURL").Text = StartServer()
        FillIn("secret")
        Find(Of CheckBox)("chkSavePassword").Checked = True

        Assert.Contains("successfully submitted", Click("btnSubmit"))
        Dim stored As String = Directory.GetFiles(inbox).Single()
        ' The stored name ends with the facility and the same MILEREN suffix used for pre-sampling
        ' names.
        Assert.EndsWith(".F1.MILEREN.zip", stored)
        Assert.True(New FileInfo(stored).Length > 2 * 4096)
        Dim reopened As New Edd()
        Assert.True(reopened.Handler.Open(stored, reopened.Efd))
        Assert.Equal("MW-01", reopened.Efd.Tables("EPAR2SMP_v1").Rows(0)("sys_loc_code"))
        Assert.Equal(301, reopened.Efd.Tables("EPAR2SMP_v1").Rows.Count)

        ' A fresh dialog that shows ann and secret proves the checked box saved both for later.
        Using again As SignSubmit = Show()
            Assert.Equal("ann", Find(Of TextBox)("txtUser", again).Text)
            Assert.Equal("secret", Find(Of TextBox)("txtPassword", again).Text)
        End Using
    End Sub

    <Fact>
    Public Sub SubmitChecksTheUrlAndTheServerRefusesAWrongPassword()
        FillIn("wrong")
        Find(Of ComboBox)("cbSubmitURL").Text = ""
        ' An empty URL is rejected before any request is made.
        Assert.Equal("Invalid URL", Click("btnSubmit"))

        Find(Of ComboBox)("cbSubmitURL").Text = StartServer()
        Assert.Contains("not accepted", Click("btnSubmit"))
        ' The wrong password is refused, and nothing reaches the inbox.
        Assert.Empty(Directory.GetFiles(inbox))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dialog.Dispose()
        ' The server exists only in tests that called StartServer.
        If server IsNot Nothing Then server.Kill()
    End Sub
End Class
