Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.license.licensing
Imports edu.obrelia.zalbemex.license.ui
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports Xunit

''' <summary>
''' Checks the licensing client against a local licence server process that the tests start
''' themselves. LicensingTests checks the JSON field names of activation messages.
''' LicenseManagerTests drives HomeGrownLicenseManager through registration, validation, listing and
''' deactivation. The test class launches the server executable under mono on a free loopback port,
''' queues each line the server prints, and points the licensing settings at that port, so each test
''' can assert both the manager's result and which request lines reached the server. FixedUI records
''' the messages it is given, and a per-instance state file path lets tests check whether
''' registration state was written.
''' </summary>
Public Class LicensingTests

    <Fact>
    Public Sub ActivationRequestUsesTheServerFieldNamesAndResponseMayOmitGrace()
        ' The Contains checks compare exact snake_case key and value text, so any change to the
        ' property naming or casing used by the serializer fails them.
        Dim json = JsonSerializer.Serialize(New ActivateRequest With {.Name = "Ann", .LicenseKey = "K", .MachineId = "M"})
        Assert.Contains("""name"":""Ann""", json)
        Assert.Contains("""license_key"":""K""", json)
        Assert.Contains("""machine_id"":""M""", json)
        ' The response JSON has no grace-period field at all, so GracePeriodDays must come back
        ' Nothing; that needs a nullable type, because a plain Integer would read as 0.
        Dim response = JsonSerializer.Deserialize(Of ActivateResponse)("{""token"":""t"",""license_expiry"":""2030-01-01""}")
        Assert.Equal("t", response.Token)
        Assert.Null(response.GracePeriodDays)
    End Sub

End Class

' Runs the licence manager against the licence-server stand-in (stubs/LicenseServer), which refuses everything.
Public Class LicenseManagerTests
    Implements IDisposable

    Private ReadOnly server As Process
    ''' <summary>
    ''' Filled by the output event on a background thread, which is why a concurrent queue is used;
    ''' Saw polls it from the test thread.
    ''' </summary>
    Private ReadOnly requests As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' A new file name in the temp folder for each test instance, and xUnit builds a new instance
    ''' for every test, so saved state never passes from one test to another.
    ''' </summary>
    Private ReadOnly statePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly ui As New FixedUI()

    Public Sub New()
        ' Binding to port 0 lets the OS pick a free port; the probe is stopped at once so the
        ' server can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The server gets the port as its only argument; redirecting standard output so its lines
        ' can be read requires UseShellExecute False.
        server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe")}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' A Nothing line marks the end of the stream and is not queued.
        AddHandler server.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then requests.Enqueue(e.Data)
        ' The handler is attached before reading starts, so no early line, such as the listening
        ' line, is missed.
        server.BeginOutputReadLine()
        ' Waits up to ten seconds for the server to print listening, so no test sends a request
        ' before the server can accept it.
        Assert.True(Saw("listening"))
        ' The settings class is found by type name and assembly name through reflection; if either
        ' is wrong GetType returns Nothing and the GetProperty call throws here.
        Dim settings = Type.GetType("edu.obrelia.zalbemex.license.My.MySettings, eduobreliazalbemexlicense").GetProperty("Default").GetValue(Nothing)
        ' The Default settings instance is shared, so every manager built afterwards in this
        ' process sends its requests to this server.
        CType(settings, SettingsBase)("LicenseServerUrl") = $"http://127.0.0.1:{port}"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does not throw when the state file was never written, as in the refusal
        ' tests.
        server.Kill()
        File.Delete(statePath)
    End Sub

    ''' <summary>
    ''' Looks for an exact line match until it appears or the time runs out, and returns False on
    ''' timeout; negative checks pass a short wait so they do not take the full ten seconds.
    ''' </summary>
    Private Function Saw(line As String, Optional milliseconds As Integer = 10000) As Boolean
        Return Threading.SpinWait.SpinUntil(Function() requests.Contains(line), milliseconds)
    End Function

    ''' <summary>
    ''' Writes state that reads as an earlier successful registration: the JSON is encrypted with
    ''' ProtectedData for the current user and stored as Base64, and a manager is then built on that
    ''' file so its check takes the validation path.
    ''' </summary>
    Private Function SavedRegistration() As HomeGrownLicenseManager
        Dim json = JsonSerializer.Serialize(New HomeGrownValidationState With {.Registered = True, .LicenseKey = "K", .ServerToken = "T"})
        File.WriteAllText(statePath, Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(json), Nothing, DataProtectionScope.CurrentUser)))
        Return New HomeGrownLicenseManager("", statePath, ui, "Multicorp")
    End Function

    <Fact>
    Public Sub RegistrationIsRefusedAndNoStateIsWritten()
        ' With a complete user one activation request is sent; the refusal must be shown exactly
        ' once and must leave no state file behind.
        ui.User = New User With {.Name = "Ann", .Email = "ann@example.org", .Organization = "Lab", .Phone = "1"}
        Assert.False(New HomeGrownLicenseManager("", statePath, ui, "Multicorp").checkAuthorization())
        Assert.True(Saw("POST /api/v1/mc5/activate"))
        Assert.StartsWith("License not valid.", Assert.Single(ui.Messages))
        Assert.False(File.Exists(statePath))
    End Sub

    <Fact>
    Public Sub RegistrationWithoutNameOrEmailSendsNothing()
        ' One user lacks a name and one lacks an email; each must be rejected before any request
        ' is made.
        For Each user In {New User With {.Email = "ann@example.org", .Organization = "Lab"}, New User With {.Name = "Ann", .Organization = "Lab"}}
            ui.User = user
            Assert.False(New HomeGrownLicenseManager("", statePath, ui, "Multicorp").checkAuthorization())
        Next
        ' The one-second wait keeps this negative check short, because the server logs each
        ' request line as it arrives.
        Assert.False(Saw("POST /api/v1/mc5/activate", 1000))
        Assert.Empty(ui.Messages)
    End Sub

    <Fact>
    Public Sub ValidatingASavedRegistrationIsRefused()
        Dim manager = SavedRegistration()
        ' The global flag is cleared first, so the test can show that a refused validation keeps
        ' it closed and a CorrosionCase then cannot be constructed.
        AbstractModel.isLicenseValid = False
        Assert.False(manager.checkAuthorization())
        Assert.False(manager.IsSessionValid)
        Assert.Throws(Of MulticorpException)(Function() New CorrosionCase())
        Assert.True(Saw("POST /api/v1/mc5/validate"))
        Assert.StartsWith("License not valid.", Assert.Single(ui.Messages))
    End Sub

    <Fact>
    Public Sub ListActivationsGivesNothingAndDeactivationFails()
        Dim manager = SavedRegistration()
        ' A refused listing gives Nothing rather than an empty list.
        Assert.Null(manager.listActivations())
        Dim result = manager.deactivateSelf()
        ' After the refused deactivation, neither Success nor DeactivatedSelf may be set.
        Assert.False(result.Success OrElse result.DeactivatedSelf)
        ' With AndAlso, the deactivation line is only waited for once the listing line has been
        ' seen.
        Assert.True(Saw("POST /api/v1/mc5/activations") AndAlso Saw("POST /api/v1/mc5/deactivate-by-token"))
    End Sub

    <Fact>
    Public Sub RegisterClickedAgainAfterARefusalActivatesAgain()
        ' Counts the failure boxes that the timer closes, so each click can wait for its own
        ' refusal.
        Dim failures = 0
        ' Replaces the default registration, so the real RegisterForm receives the manager's
        ' callback and is filled in and clicked as a user would.
        ui.Registration = Function(callback)
                              Using form As New RegisterForm(callback)
                                  ' Single throws when a control name is missing or repeated, so a
                                  ' renamed control fails the test at this point.
                                  Dim find = Function(name As String) form.Controls.Find(name, True).Single()
                                  form.Show()
                                  find("nameTextBox").Text = "Ann"
                                  find("emailTextBox").Text = "ann@example.org"
                                  find("orgnizationTextBox").Text = "Lab"
                                  CType(find("agreementCheckBox"), CheckBox).Checked = True
                                  ' The form's own failure box is modal: a timer on this thread closes it and counts it.
                                  Using closer As New Timer With {.Interval = 100, .Enabled = True}
                                      AddHandler closer.Tick, Sub()
                                                                  ' ToList copies the open forms before any is closed,
                                                                  ' because closing changes Application.OpenForms
                                                                  ' during the loop; every form other than the
                                                                  ' registration form counts as one failure.
                                                                  For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f IsNot form).ToList()
                                                                      box.Close()
                                                                      failures += 1
                                                                  Next
                                                              End Sub
                                      ' The second click must send a fresh activation even though
                                      ' the first one was refused.
                                      For clicks = 1 To 2
                                          CType(find("registerButton"), Button).PerformClick()
                                          ' DoEvents pumps messages on this thread, so the timer
                                          ' ticks and the form's handlers run during the wait; the
                                          ' wait ends when this click's failure box has been
                                          ' closed and the button is enabled again, or after
                                          ' twenty seconds.
                                          Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                                                        Application.DoEvents()
                                                                                        Return failures = clicks AndAlso find("registerButton").Enabled
                                                                                    End Function, 20000))
                                      Next
                                  End Using
                              End Using
                              Return False
                          End Function
        Assert.False(New HomeGrownLicenseManager("", statePath, ui, "Multicorp").checkAuthorization())
        ' Exactly two activation lines must reach the server, one per click.
        Assert.True(Threading.SpinWait.SpinUntil(Function() requests.Where(Function(r) r = "POST /api/v1/mc5/activate").Count() = 2, 10000))
        ' Only showMessageForInvalidSession records real message text, so each refusal must also
        ' be reported there, besides the form's own box.
        Assert.Equal(2, ui.Messages.Where(Function(m) m.StartsWith("License not valid.")).Count())
    End Sub

    ' Returns fixed user data (or hands the registration to a test), answers "No" to every question and records what it is told.
    Private Class FixedUI
        Implements ILicensingUI
        Public User As User
        ''' <summary>
        ''' By default it passes the preset User straight to the manager's validation callback and
        ''' returns that answer; a test can assign its own function to drive a form instead.
        ''' </summary>
        Public Registration As Func(Of Func(Of User, Boolean), Boolean) = Function(callback) callback(User)
        Public ReadOnly Messages As New List(Of String)
        Public Function getRegistrationInfo(validationCallback As Func(Of User, Boolean)) As Boolean Implements ILicensingUI.getRegistrationInfo
            Return Registration(validationCallback)
        End Function
        Public Function showMessageForInvalidSession(validityMsg As String, options As MessageOptions) As String Implements ILicensingUI.showMessageForInvalidSession
            Messages.Add(validityMsg)
            Return "No"
        End Function
        ''' <summary>
        ''' Notifications are recorded as fixed words, so tests can count them without depending on
        ''' their details.
        ''' </summary>
        Public Sub notifyNoInternetConnection() Implements ILicensingUI.notifyNoInternetConnection
            Messages.Add("no internet")
        End Sub
        Public Sub showActivations(machines As List(Of MachineInfo), seatLimit As Integer?) Implements ILicensingUI.showActivations
            Messages.Add("activations")
        End Sub
        Public Sub notifyOfflineGracePeriod(reason As String, daysUsed As Integer, graceDays As Integer) Implements ILicensingUI.notifyOfflineGracePeriod
            Messages.Add("offline grace")
        End Sub
        Public Sub clearOfflineGracePeriod() Implements ILicensingUI.clearOfflineGracePeriod
        End Sub
    End Class

End Class
