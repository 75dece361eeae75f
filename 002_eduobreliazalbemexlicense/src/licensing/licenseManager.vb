' Drives product licensing for a desktop application through an external licensing library: it
' loads saved registration state, checks registration and session validity, offers updates, and
' runs registration. The constructor reads a public key file and decrypts a per-user state file;
' checkAuthorization then either opens the registration form or calls validateSession and
' updateAvailable. Both activate and validateSession rebuild the shared controlManager from the
' cached product ID, public key, user identity and machine identity. ValidationState is a
' serializable copy of the library's validation state, with the user's contact details added, and
' it is what gets written to and read back from the state file.
Imports System.Xml
Imports brilevio.Licensing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports edu.obrelia.zalbemex.license.ui

Namespace licensing
    ''' <summary>
    ''' Holds the licensing state for one run. Construct it first, because the constructor loads the
    ''' saved state that every later check depends on.
    ''' </summary>
    <Serializable()> _
    Public Class LicenseManager
        ''' <summary>
        ''' Updated by validateSession from the library's session result, and exposed through
        ''' IsSessionValid.
        ''' </summary>
        Private isValid As Boolean = False
        ''' <summary>
        ''' Product identifier parsed from a GUID string in the project resources; it is passed to
        ''' every ControlManager this class creates.
        ''' </summary>
        Private productID As System.Guid = New Guid(My.Resources.FREECORP_ID)
        ''' <summary>
        ''' Read once in the constructor and reused for each ControlManager.
        ''' </summary>
        Private publicKey As PublicKeyFile
        Private licenseKey As String
        ''' <summary>
        ''' Stays Nothing until activate or validateSession creates it. updateAvailable and
        ''' endSession dereference it without checking, so one of those two must run first.
        ''' </summary>
        Private controlManager As brilevio.Licensing.Desktop.ControlManager
        ''' <summary>
        ''' Path of the encrypted state file, used by saveRegistrationState, getRegistrationStatus,
        ''' reRegister, createLicense and readLicense.
        ''' </summary>
        Private registrationState As String
        ''' <summary>
        ''' Loaded from the state file in the constructor and handed to each new ControlManager as
        ''' its starting state. It is Nothing when no state file exists.
        ''' </summary>
        Private currentValidationState As [ValidationState]
        ''' <summary>
        ''' Cache for the machine identity built by getInstanceIdentity.
        ''' </summary>
        Private instanceID As InstanceIdentity
        Private userID As UserIdentity
        ''' <summary>
        ''' Filled from the saved state by getRegistrationStatus and re-added to the user identity
        ''' in validateSession.
        ''' </summary>
        Private organization As String
        Private phone As String

        Public Property IsSessionValid() As Boolean
            Get
                Return Me.isValid
            End Get
            Set(ByVal value As Boolean)
                Me.isValid = value
            End Set
        End Property
        '--- to check if the software is registered
        Public Sub New(ByVal publicKeyPath As String, ByVal registrationState As String)
            ' The public key is read before the state file, so a bad key path fails construction
            ' before any state is loaded.
            Me.publicKey = PublicKeyFile.ReadFrom(publicKeyPath)
            Me.registrationState = registrationState
            ' getRegistrationStatus returns the library interface type, so it is cast back to the
            ' concrete serializable class held in the field.
            Me.currentValidationState = CType(Me.getRegistrationStatus(), ValidationState)
        End Sub
        ''' <summary>
        ''' Returns True only when the server reports a newer release and the user answers Yes in
        ''' the update dialog. Every failure, "no release" or "not newer" path returns False.
        ''' </summary>
        Public Function updateAvailable() As Boolean
            ' Blocks the calling thread on the asynchronous release query by reading Result.
            Dim newRelease As Task(Of brilevio.Licensing.CurrentReleaseResult) = Me.controlManager.GetCurrentReleaseAsync("debug_internal")
            Dim releaseResult As CurrentReleaseResult = newRelease.Result
            If releaseResult.Success = False Then
                ' Server failures are only written to debug output; the caller simply sees False.
                Debug.WriteLine("Control manager failure: " & releaseResult.ErrorMessage)
            Else
                If releaseResult.HasCurrentRelease = False Then
                    Debug.WriteLine("No new release availabel.")
                Else
                    Dim xmlDoc As XmlDocument = New XmlDocument()
                    xmlDoc.LoadXml(releaseResult.Data)
                    ' The release data is expected to be XML with a ReleaseNote root holding
                    ' Version and Feature elements.
                    Dim versionNode As XmlNode = xmlDoc.SelectSingleNode("/ReleaseNote/Version")
                    Dim newVersion As [Version] = New [Version](versionNode.InnerText)
                    Dim thisAssm = System.Reflection.Assembly.GetExecutingAssembly()
                    Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(thisAssm.Location)
                    ' The running assembly's product version is parsed as a Version, so it must be
                    ' in dotted numeric form such as 2.0.5.
                    Dim currentVersion As [Version] = New [Version](fileVersion.ProductVersion)
                    Dim result As Integer = newVersion.CompareTo(currentVersion)
                    ' Example: server version 2.1.0 against product version 2.0.5 gives a positive
                    ' comparison, so the dialog is shown. An equal version gives 0 and falls
                    ' through to False.
                    If newVersion.CompareTo(currentVersion) > 0 Then
                        Dim newFeature As String = xmlDoc.SelectSingleNode("/ReleaseNote/Feature").InnerText
                        Dim content As String = "What's new in FREECORP™ Version " & xmlDoc.SelectSingleNode("/ReleaseNote/Version").InnerText & ": " & vbCrLf
                        content = content & vbCrLf & newFeature
                        Dim updateDialog As UpdateInfo = New UpdateInfo(content)
                        ' TopMost keeps the modal update dialog above other windows while it waits
                        ' for the user's answer.
                        updateDialog.TopMost = True
                        updateDialog.ShowDialog()
                        Dim result2 As DialogResult = updateDialog.DialogResult
                        If result2 = DialogResult.Yes Then
                            Return True
                        End If
                        Return False
                    End If
                End If
            End If
            Return False
        End Function
        ''' <summary>
        ''' Returns True only for a registered installation with a valid session and no update
        ''' accepted by the user. Every other path returns False, after starting either the
        ''' registration form or the update download.
        ''' </summary>
        Public Function checkAuthorization() As Boolean
            ' A missing state file leaves currentValidationState Nothing, which is handled the
            ' same way as "not registered" in the outer Else branch.
            If Not Me.currentValidationState Is Nothing Then
                If Me.currentValidationState.Registered = False Then
                    ' The registration form runs its own message loop on a new thread, so this
                    ' method returns False immediately without waiting for registration to finish.
                    Dim regThread As System.Threading.Thread = New System.Threading.Thread(Sub() showRegistrationForm())
                    regThread.Start()
                    Return False
                    'This application has not been registered.
                Else
                    ' validateSession must run before updateAvailable, because it creates the
                    ' controlManager that updateAvailable queries.
                    Dim valid As Boolean = Me.validateSession()
                    If valid = True Then
                        If Me.updateAvailable() Then
                            ' When the user accepts an update, the Downloader dialog is shown and
                            ' the method reports not authorized.
                            Me.installUpdate()
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        Return False
                    End If
                End If
            Else
                Dim regThread As System.Threading.Thread = New System.Threading.Thread(Sub() showRegistrationForm())
                regThread.Start()
                Return False
                'This application has not been registered.
            End If
        End Function
        Public Sub installUpdate()
            ' start is called before ShowDialog, so the download begins before the modal dialog
            ' blocks this thread.
            Dim updateDownloader As Downloader = New Downloader()
            updateDownloader.start()
            updateDownloader.ShowDialog()
        End Sub
        ''' <summary>
        ''' Meant to run on its own thread. Application.Run starts a message loop there that lasts
        ''' until the form closes. Any exception, including one raised during registration inside
        ''' the form, is turned into a connection-failure message box.
        ''' </summary>
        Public Sub showRegistrationForm()
            Try
                Dim regForm As RegisterForm = New edu.obrelia.zalbemex.license.ui.RegisterForm(Me)
                regForm.Icon = My.Resources.freecorp2_logo_small_icon
                ' The form is shown minimized and then set to Normal, which restores it to the
                ' centred start position once it exists.
                regForm.WindowState = FormWindowState.Minimized
                regForm.StartPosition = FormStartPosition.CenterScreen
                regForm.Show()
                regForm.WindowState = FormWindowState.Normal
                Application.EnableVisualStyles()
                Application.Run(CType(regForm, Form))
            Catch ex As Exception
                MessageBox.Show("Registration failed! Please check your internet connection or try again later.")
            End Try
        End Sub
        ''' <summary>
        ''' Registers the product with the server using the user's details, then persists the
        ''' resulting state. The state file is written whatever the registration outcome, and the
        ''' library's success flag is returned.
        ''' </summary>
        Public Function activate(ByVal userinfo As UserInfo, ByVal userIdentity As UserIdentity) As Boolean
            Dim instanceID As InstanceIdentity = Me.getInstanceIdentity
            Dim userID As UserIdentity = Me.getUserIdentity()
            ' Copies every entry of the caller's identity data into the identity from
            ' getUserIdentity, so extra fields such as Organization and Phone travel with the
            ' registration.
            For Each key As String In userIdentity.Data.Keys
                userID.Data.Add(key, userIdentity.Data(key))
            Next
            ' Replaces any earlier controlManager, starting from the currently loaded validation
            ' state.
            Me.controlManager = New brilevio.Licensing.Desktop.ControlManager(Me.productID, New LicenseVersion().Version, Me.publicKey, userID, instanceID, Nothing, Me.currentValidationState, Nothing)
            Dim regTask As Task(Of brilevio.Licensing.RegistrationResult) = Me.controlManager.RegisterAsync(My.Resources.FREECORP_LICENSE, userinfo)
            ' Waits synchronously for the server's registration answer.
            regTask.Wait()
            Dim result As RegistrationResult = regTask.Result
            ' Snapshots the library's validation state after registration into the serializable
            ' class, so it can be written to disk.
            Dim state As ValidationState = New ValidationState(Me.controlManager.ValidationState)
            state.Name = userinfo.Name
            state.Email = userinfo.Email
            ' Only the Organization and Phone keys are copied onto the saved state; other identity
            ' keys are not persisted.
            For Each key As String In userID.Data.Keys
                If (key = "Organization") Then
                    state.Organization = userID.Data(key)
                ElseIf (key = "Phone") Then
                    state.PhoneNUm = userID.Data(key)
                End If
            Next
            Me.saveRegistrationState(state)
            Return regTask.Result.Success
        End Function
        ''' <summary>
        ''' Rebuilds the controlManager with the current identities and asks the server whether this
        ''' session is valid. It stores and returns the answer, and on failure starts a separate
        ''' thread that explains the reason to the user.
        ''' </summary>
        Public Function validateSession() As Boolean
            Dim userID As UserIdentity = Me.getUserIdentity
            ' Re-adds the Organization and Phone entries that activate saved, so the identity
            ' handed to the library carries them again. Empty or missing values are left out.
            If Not Me.organization Is Nothing AndAlso Me.organization.Length > 0 Then
                userID.Data.Add("Organization", Me.organization)
            End If
            If Not Me.phone Is Nothing AndAlso Me.phone.Length > 0 Then
                userID.Data.Add("Phone", Me.phone)
            End If
            Dim instanceID As InstanceIdentity = Me.getInstanceIdentity
            Me.controlManager = New brilevio.Licensing.Desktop.ControlManager(Me.productID, New LicenseVersion().Version, Me.publicKey, userID, instanceID, Nothing, Me.currentValidationState, Nothing)
            Dim validity As Task(Of SessionValidity) = Me.controlManager.ValidateSessionAsync()
            ' Waits synchronously for the session check.
            validity.Wait()
            Me.isValid = validity.Result.IsValid
            If Me.isValid = False Then
                ' The message runs on its own thread, so this method returns False without waiting
                ' for the user to read it.
                Dim showMes As Threading.Thread = New Threading.Thread(Sub() showMessageForInvalidSession(validity.Result))
                showMes.Start()
            End If
            Return Me.isValid
        End Function
        ''' <summary>
        ''' Picks a message from the library's invalidation reason. Most reasons prompt for
        ''' re-registration; server availability, expiry, revocation and suspension only inform. A
        ''' reason not listed here shows nothing.
        ''' </summary>
        Private Sub showMessageForInvalidSession(ByVal validity As SessionValidity)
            Dim reReg As DialogResult
            Select Case validity.InvalidReason
                Case SessionInvalidations.None
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    ' The box has only an OK button, so closing it also returns OK and
                    ' re-registration always follows.
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.AnonymousUser
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.Connection
                    MessageBox.Show("The license server is temporarily unavailable!" & vbCrLf & "Please check your network connection and try again later.")
                Case SessionInvalidations.Expired
                    MessageBox.Show("The license has expired!" & vbCrLf & "Please contact support@licensing-center.example for more information. ")
                Case SessionInvalidations.RevokedByCustomer
                    MessageBox.Show("This session is terminated by license server!" & vbCrLf & "Please try again later.")
                Case SessionInvalidations.CertificateExpired
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.RegistrationExpired
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.CertificateInvalid
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.CertificateNotYetValid
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.ClockRollback
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.TimeServerUnavailable
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.TimeToUnlockExpired
                    reReg = MessageBox.Show("Oops! Something went wrong." & vbCrLf & "Please re-register to continue using FREECORP™." & vbCrLf & "You may close this message now to launch the registration form.", "", MessageBoxButtons.OK)
                    If reReg = DialogResult.OK Then
                        Me.reRegister()
                    End If
                Case SessionInvalidations.InstallationRevoked
                    MessageBox.Show("This installation is disabled by license server!" & vbCrLf & "Please contact support@licensing-center.example for more information.")
                Case SessionInvalidations.LicenseSuspended
                    MessageBox.Show("This installation is disabled by license server!" & vbCrLf & "Please contact support@licensing-center.example for more information.")
                Case SessionInvalidations.PendingActivation
                    ' The only Yes/No prompt. Yes re-registers, for a mistyped e-mail; No leaves
                    ' the pending state in place.
                    reReg = MessageBox.Show("The software is registered but pending activation. Please click on the link provided in the activation mail sent to the e-mail provided during registration." & vbCrLf & "Please also check your clutter or junk folders." & vbCrLf & "If you mistakenly provided a wrong e-mail, please click yes, otherwise no.", "", MessageBoxButtons.YesNo)
                    If reReg = DialogResult.Yes Then
                        Me.reRegister()
                    ElseIf reReg = DialogResult.No Then

                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Deleting the state file means the next LicenseManager constructed sees no saved state
        ''' and treats the product as unregistered. The registration form is opened immediately as
        ''' well.
        ''' </summary>
        Private Sub reRegister()
            If File.Exists(Me.registrationState) Then
                File.Delete(Me.registrationState)
            End If
            Dim regThread As System.Threading.Thread = New System.Threading.Thread(Sub() showRegistrationForm())
            regThread.Start()
        End Sub
        ''' <summary>
        ''' Ends the library session if one was ever created. As an Async Sub it returns to its
        ''' caller at the first Await, so callers cannot wait for the session to close.
        ''' </summary>
        Public Async Sub Shutdown()
            If Me.controlManager Is Nothing = False Then
                Await Me.controlManager.EndSessionAsync()
            End If
        End Sub
        ''' <summary>
        ''' Same call as Shutdown but without the Nothing check, so it needs activate or
        ''' validateSession to have run first.
        ''' </summary>
        Public Async Sub endSession()
            Await Me.controlManager.EndSessionAsync()
        End Sub
        ''' <summary>
        ''' Builds the machine identity once and stores it in instanceID, then adds hardware keys
        ''' through the library and returns the library's result.
        ''' </summary>
        Private Function getInstanceIdentity() As InstanceIdentity
            If Me.instanceID Is Nothing = False Then
                Return instanceID
            Else
                ' The two 1 arguments are passed to the library constructor unchanged.
                Me.instanceID = New InstanceIdentity(Nothing, 1, 1)
                Dim assignId As Task(Of InstanceIdentity) = HardwareBasedInstanceIdentity.AddAllHardwareKeysAsync(instanceID)
                assignId.Wait()
                Return assignId.Result
            End If
        End Function
        ''' <summary>
        ''' Returns the cached userID when set; otherwise it fetches the current directory user
        ''' identity, blocking until the lookup finishes.
        ''' </summary>
        Private Function getUserIdentity() As UserIdentity
            If Me.userID Is Nothing = False Then
                Return Me.userID
            Else
                Dim userID As Task(Of UserIdentity) = ActiveDirectoryBasedUserIdentity.GetCurrentAsync()
                userID.Wait()
                Return userID.Result
            End If
        End Function
        ''' <summary>
        ''' Appends a line in the form guid=license to the state path, creating the file first when
        ''' it is absent.
        ''' </summary>
        Private Sub createLicense(ByVal guid As String, ByVal license As String)
            If File.Exists(registrationState) = False Then
                Using sw As StreamWriter = File.CreateText(registrationState)
                    sw.WriteLine(guid + "=" + license)
                End Using
            Else
                Using sw As StreamWriter = File.AppendText(registrationState)
                    sw.WriteLine(guid + "=" + license)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Scans the state path line by line for a guid=license entry and returns the text after
        ''' the first equals sign. When there is no file or no match, it returns the license string
        ''' from the resources.
        ''' </summary>
        Private Function readLicense(ByVal guid As String) As String
            If File.Exists(registrationState) Then
                Using sr As StreamReader = New StreamReader(registrationState)
                    While (sr.Peek >= 0)
                        Dim line As String = sr.ReadLine
                        ' Example: the line abc=XYZ splits into abc and XYZ, so looking up abc
                        ' returns XYZ.
                        Dim data As String() = line.Split("="c)
                        If (data(0) = guid) Then
                            Return data(1)
                        End If
                    End While
                End Using
            End If
            Return My.Resources.FREECORP_LICENSE
        End Function
        ''' <summary>
        ''' Binary-serializes the state, encrypts it with Windows data protection under the current
        ''' user's scope, and writes it as Base64 text. This overwrites any earlier contents of the
        ''' file.
        ''' </summary>
        Private Sub saveRegistrationState(ByVal vState As ValidationState)
            Dim formatter As IFormatter = New BinaryFormatter
            Dim stream As MemoryStream = New MemoryStream
            formatter.Serialize(stream, vState)
            ' With CurrentUser scope, only the same Windows user account can decrypt the file, so
            ' another user sees a decryption failure instead of the saved state.
            Dim protectedBytes As Byte() = ProtectedData.Protect(stream.ToArray, Nothing, DataProtectionScope.CurrentUser)
            File.WriteAllText(registrationState, Convert.ToBase64String(protectedBytes))
        End Sub
        ''' <summary>
        ''' Reverses saveRegistrationState: it reads the Base64 text, decrypts it for the current
        ''' user and deserializes it. It also fills organization and phone for validateSession. It
        ''' returns Nothing when the file does not exist.
        ''' </summary>
        Private Function getRegistrationStatus() As brilevio.Licensing.Desktop.IValidationState
            Dim vState As ValidationState = Nothing
            Dim formatter As IFormatter = New BinaryFormatter
            If File.Exists(registrationState) Then
                Using fs As StreamReader = New StreamReader(registrationState)
                    Dim base64Str As String = fs.ReadToEnd()
                    Dim protectedBytes As Byte() = Convert.FromBase64String(base64Str)
                    Dim stream As Byte() = ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.CurrentUser)
                    ' The cast requires the file to hold a serialized ValidationState, which is
                    ' the only type saveRegistrationState writes.
                    vState = CType(formatter.Deserialize(New MemoryStream(stream)), ValidationState)
                    Me.organization = vState.Organization
                    Me.phone = vState.PhoneNUm
                End Using
            End If
            Return vState
        End Function
    End Class
    ''' <summary>
    ''' Serializable snapshot of the library's validation state plus name, e-mail, organization and
    ''' phone. It is written to disk by LicenseManager and passed back to the library as its
    ''' starting state.
    ''' </summary>
    <Serializable()> _
    Public Class ValidationState
        Implements brilevio.Licensing.Desktop.IValidationState
        Private _HasUserID As Boolean
        Private _InstanceID As Guid
        Private _UserId As Guid
        Private _ComponentsLoaded As Boolean
        ''' <summary>
        ''' Excluded from serialization, so it is Nothing after the state is read back from disk;
        ''' the Components getter covers that case.
        ''' </summary>
        <NonSerialized()> Private _Components As System.Collections.ObjectModel.ReadOnlyCollection(Of brilevio.Licensing.Desktop.ComponentInfo)
        Private _SessionDuration As TimeSpan
        Private _Registered As Boolean
        Private _FailedRegistrationTimes As System.Collections.ObjectModel.ReadOnlyCollection(Of Date)
        Private _RegisteredAt As Nullable(Of Date)
        Private _FirstLaunchTime As Date
        Private _FailedValidationTimes As System.Collections.ObjectModel.ReadOnlyCollection(Of Date)
        Private _LastSuccessfulValidationTime As Nullable(Of Date)
        Private _LastValidationStatus As Integer
        Private _Features As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Private _GracePeriodForValidationFailures As TimeSpan
        Private _Name As String
        Private _Email As String
        Private _Organization As String
        Private _PhoneNum As String
        Public ReadOnly Property InstanceId As Guid Implements brilevio.Licensing.Desktop.IValidationState.InstanceId
            Get
                Return Me._InstanceID
            End Get
        End Property
        Public ReadOnly Property HasUserId As Boolean Implements brilevio.Licensing.Desktop.IValidationState.HasUserId
            Get
                Return Me._HasUserID
            End Get
        End Property
        Public ReadOnly Property UserId As Guid Implements brilevio.Licensing.Desktop.IValidationState.UserId
            Get
                Return Me._UserId
            End Get
        End Property
        Public ReadOnly Property ComponentsLoaded As Boolean Implements brilevio.Licensing.Desktop.IValidationState.ComponentsLoaded
            Get
                Return Me._ComponentsLoaded
            End Get
        End Property
        Public ReadOnly Property Components As System.Collections.ObjectModel.ReadOnlyCollection(Of brilevio.Licensing.Desktop.ComponentInfo) Implements brilevio.Licensing.Desktop.IValidationState.Components
            Get
                ' Returns an empty collection instead of Nothing, which is the case after
                ' deserialization.
                If Me._Components Is Nothing Then
                    Return New System.Collections.ObjectModel.ReadOnlyCollection(Of brilevio.Licensing.Desktop.ComponentInfo)(New List(Of brilevio.Licensing.Desktop.ComponentInfo))
                End If
                Return Me._Components
            End Get
        End Property
        Public ReadOnly Property SessionDuration As TimeSpan Implements brilevio.Licensing.Desktop.IValidationState.SessionDuration
            Get
                Return Me._SessionDuration
            End Get
        End Property
        Public ReadOnly Property Registered As Boolean Implements brilevio.Licensing.Desktop.IValidationState.Registered
            Get
                Return Me._Registered
            End Get
        End Property
        Public ReadOnly Property FailedRegistrationTimes As System.Collections.ObjectModel.ReadOnlyCollection(Of Date) Implements brilevio.Licensing.Desktop.IValidationState.FailedRegistrationTimes
            Get
                Return Me._FailedRegistrationTimes
            End Get
        End Property
        Public ReadOnly Property RegisteredAt As Date? Implements brilevio.Licensing.Desktop.IValidationState.RegisteredAt
            Get
                Return Me._RegisteredAt
            End Get
        End Property
        Public ReadOnly Property FirstLaunchTime As Date Implements brilevio.Licensing.Desktop.IValidationState.FirstLaunchTime
            Get
                Return Me._FirstLaunchTime
            End Get
        End Property
        Public ReadOnly Property FailedValidationTimes As System.Collections.ObjectModel.ReadOnlyCollection(Of Date) Implements brilevio.Licensing.Desktop.IValidationState.FailedValidationTimes
            Get
                Return Me._FailedValidationTimes
            End Get
        End Property
        Public ReadOnly Property LastSuccessfulValidationTime As Date? Implements brilevio.Licensing.Desktop.IValidationState.LastSuccessfulValidationTime
            Get
                Return Me._LastSuccessfulValidationTime
            End Get
        End Property
        Public ReadOnly Property LastValidationStatus As Integer Implements brilevio.Licensing.Desktop.IValidationState.LastValidationStatus
            Get
                Return Me._LastValidationStatus
            End Get
        End Property
        Public ReadOnly Property Features As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements brilevio.Licensing.Desktop.IValidationState.Features
            Get
                Return Me._Features
            End Get
        End Property
        Public ReadOnly Property GracePeriodForValidationFailures As TimeSpan Implements brilevio.Licensing.Desktop.IValidationState.GracePeriodForValidationFailures
            Get
                Return Me._GracePeriodForValidationFailures
            End Get
        End Property
        Public Property Organization As String
            Get
                Return Me._Organization
            End Get
            Set(ByVal value As String)
                Me._Organization = value
            End Set
        End Property
        Public Property PhoneNUm As String
            Get
                Return Me._PhoneNum
            End Get
            Set(ByVal value As String)
                Me._PhoneNum = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property
        Public Property Email As String
            Get
                Return Me._Email
            End Get
            Set(ByVal value As String)
                Me._Email = value
            End Set
        End Property

        ''' <summary>
        ''' Copies each library-provided value into fields. The passed object must also implement
        ''' the library's session-control and control-state interfaces, or the casts below throw
        ''' InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal state As brilevio.Licensing.Desktop.IValidationState)
            Me._HasUserID = state.HasUserId
            Me._InstanceID = state.InstanceId
            Me._UserId = state.UserId
            Me._ComponentsLoaded = state.ComponentsLoaded
            Me._Components = state.Components
            ' SessionDuration comes from the session-control interface, while the other values
            ' below come from the control-state interface.
            Me._SessionDuration = CType(state, brilevio.Licensing.ISessionControlState).SessionDuration
            Me._Registered = CType(state, brilevio.Licensing.IControlState).Registered
            Me._FailedRegistrationTimes = CType(state, brilevio.Licensing.IControlState).FailedRegistrationTimes
            Me._RegisteredAt = CType(state, brilevio.Licensing.IControlState).RegisteredAt
            Me._FirstLaunchTime = CType(state, brilevio.Licensing.IControlState).FirstLaunchTime
            Me._FailedValidationTimes = CType(state, brilevio.Licensing.IControlState).FailedValidationTimes
            Me._LastSuccessfulValidationTime = CType(state, brilevio.Licensing.IControlState).LastSuccessfulValidationTime
            Me._LastValidationStatus = CType(state, brilevio.Licensing.IControlState).LastValidationStatus
            Me._Features = CType(state, brilevio.Licensing.IControlState).Features
            Me._GracePeriodForValidationFailures = CType(state, brilevio.Licensing.IControlState).GracePeriodForValidationFailures
        End Sub
    End Class
End Namespace
