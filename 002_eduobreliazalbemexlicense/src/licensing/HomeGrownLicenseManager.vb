Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Timers
Imports System.Management

Namespace licensing

    ''' <summary>
    ''' Handles product licensing against a remote license server: it registers and activates the
    ''' user, validates the session, lists and deactivates activations, and keeps its validation
    ''' state in a file encrypted for the current Windows user. checkAuthorization either starts
    ''' registration through the UI callback or validates the saved registration.
    ''' StartPeriodicRevalidation starts a timer that revalidates silently and ends the process once
    ''' the session is no longer valid. _stateLock serializes whole validateSession calls and guards
    ''' the property reads.
    ''' </summary>
    Public Class HomeGrownLicenseManager : Implements ILicenseManager


        ''' <summary>
        ''' Read once per instance from application settings and used as the HttpClient base address
        ''' in postJson for every endpoint.
        ''' </summary>
        Private ReadOnly LICENSE_SERVER_URL As String = My.Settings.LicenseServerUrl
        ''' <summary>
        ''' Grace period given to a fresh activation; a GracePeriodDays value returned by the server
        ''' on activate or validate replaces it.
        ''' </summary>
        Private Const DEFAULT_GRACE_PERIOD_DAYS As Integer = 14
        Private Const HTTP_TIMEOUT_MS As Integer = 15000
        ''' <summary>
        ''' Timer interval: 4 * 60 * 1000 = 240000 ms between background validations.
        ''' </summary>
        Private Const REVALIDATION_INTERVAL_MINUTES As Integer = 4
        ''' <summary>
        ''' Measured from the first silent rejection but only checked on timer ticks. With a 4
        ''' minute interval, the process exits on the next tick after the rejection, about 4 minutes
        ''' later, unless that tick's validation succeeds.
        ''' </summary>
        Private Const REVOCATION_GRACE_PERIOD_MINUTES As Integer = 1

        ''' <summary>
        ''' Path of the encrypted state file written by saveState, read by loadState and deleted by
        ''' reRegister.
        ''' </summary>
        Private _registrationStatePath As String
        ''' <summary>
        ''' Stays Nothing until a state loads or activation succeeds. validateSession,
        ''' listActivations(), deactivateSelf and handleOfflineGracePeriod all read it, so a
        ''' registration has to exist before they are called.
        ''' </summary>
        Private _validationState As HomeGrownValidationState
        Private _licensingGUI As ILicensingUI
        Private _productName As String
        Private _machineId As String
        ''' <summary>
        ''' Held for the entire validateSession call, including network waits and dialogs, so a
        ''' timer tick waits until a foreground validation has finished.
        ''' </summary>
        Private ReadOnly _stateLock As New Object()
        Private _revalidationTimer As System.Timers.Timer
        ''' <summary>
        ''' Captured in StartPeriodicRevalidation and used to move UI calls off timer threads. When
        ''' it is Nothing, those calls run directly on the calling thread.
        ''' </summary>
        Private _uiSyncContext As Threading.SynchronizationContext
        ''' <summary>
        ''' Shared by request serialization, response parsing and the state file. Case-insensitive
        ''' matching lets server JSON such as "detail" bind to Detail.
        ''' </summary>
        Private ReadOnly _serializationOptions As New JsonSerializerOptions With {
            .WriteIndented = True,
            .PropertyNameCaseInsensitive = True
        }

        ''' <summary>
        ''' Backing field of IsSessionValid. The validation, re-registration and timer code write it
        ''' directly instead of through the property.
        ''' </summary>
        Private _isValid As Boolean = False

        Public Property IsSessionValid As Boolean Implements ILicenseManager.IsSessionValid
            Get
                SyncLock _stateLock
                    Return _isValid
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock _stateLock
                    _isValid = value
                End SyncLock
            End Set
        End Property

        Public ReadOnly Property LicenseExpiry As DateTime? Implements ILicenseManager.LicenseExpiry
            Get
                SyncLock _stateLock
                    ' Returns Nothing when no state is loaded, and otherwise the expiry last
                    ' parsed from a server response.
                    Return _validationState?.LicenseExpiry
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' UTC time of the first rejection seen during silent revalidation. Nothing means no
        ''' revocation is pending; a successful validation clears it.
        ''' </summary>
        Private _revocationGraceStart As DateTime? = Nothing
        ''' <summary>
        ''' Makes the offline notice appear once per offline stretch. A later successful validation
        ''' resets it and clears the UI indicator.
        ''' </summary>
        Private _offlineGracePeriodNotified As Boolean = False

        ''' <summary>
        ''' Loads any saved state during construction. A missing or unreadable file leaves
        ''' _validationState Nothing, and checkAuthorization then starts registration.
        ''' </summary>
        Public Sub New(publicKeyPath As String, registrationState As String, licensingGUI As ILicensingUI, productName As String)
            _registrationStatePath = registrationState
            _licensingGUI = licensingGUI
            ' Keeps only characters below code 128, so a name such as "Café" is sent as "Caf".
            _productName = New String(productName.Where(Function(c) c < ChrW(128)).ToArray())
            ' Computed once, so every activate and validate request from this instance carries the
            ' same machine id.
            _machineId = getMachineFingerprint()
            _validationState = loadState()
        End Sub

        ''' <summary>
        ''' Without a registered state, the result is that of registration and activation, and no
        ''' validation runs in that call. Otherwise the result is that of validateSession, because
        ''' updateAvailable here always returns False.
        ''' </summary>
        Public Function checkAuthorization() As Boolean Implements ILicenseManager.checkAuthorization
            If _validationState Is Nothing OrElse Not _validationState.Registered Then
                Trace.WriteLine("No valid registration found. Registering user.", TraceEventType.Verbose.ToString())
                Return registerUser()
            End If

            Dim sessionIsValid = validateSession()
            If sessionIsValid Then
                If updateAvailable() Then
                    Return False
                Else
                    Return True
                End If
            End If
            Return False
        End Function

        Private Function registerUser() As Boolean
            ' The UI gathers the user's details and calls registerAndActivateUser as its callback;
            ' whatever Boolean the UI returns is passed through.
            Return _licensingGUI.getRegistrationInfo(AddressOf registerAndActivateUser)
        End Function

        Private Function reRegister() As Boolean
            ' Deletes the file first, so a failed new registration cannot leave the old state to
            ' be loaded on the next start.
            If File.Exists(_registrationStatePath) Then File.Delete(_registrationStatePath)
            _validationState = Nothing
            _isValid = False
            ' Validates right after registering so the new token and expiry are confirmed before
            ' the session counts as valid.
            If registerUser() Then
                Return validateSession()
            End If
            Return False
        End Function

        Private Function registerAndActivateUser(user As User) As Boolean
            ' Any empty name, email or organization rejects the registration before a network call
            ' is made.
            If String.IsNullOrEmpty(user.Name) OrElse String.IsNullOrEmpty(user.Email) OrElse String.IsNullOrEmpty(user.Organization) Then
                Return False
            End If

            Dim licenseKey As String = user.RegistrationKey

            'Population-Model Hardcode
            licenseKey = My.Resources.FREECORP_LICENSE

            Try
                Dim activateRequest = New ActivateRequest With {
                    .Name = user.Name,
                    .Email = user.Email,
                    .Organization = user.Organization,
                    .Phone = If(user.Phone, ""),
                    .LicenseKey = licenseKey,
                    .ProductName = _productName,
                    .MachineId = _machineId,
                    .MachineName = Environment.MachineName,
                    .MachineUser = Environment.UserName
                }

                ' postJson returns Nothing when the request did not complete, "ERROR:" followed by
                ' the body on a non-success status, or otherwise the plain body.
                Dim resultJson = postJson("/api/v1/mc5/activate", activateRequest)

                If resultJson Is Nothing Then
                    Return False
                End If

                If resultJson.StartsWith("ERROR:") Then
                    Dim errorDetail = "Registration failed."
                    Try
                        ' Substring(6) strips the six-character "ERROR:" prefix. A body that is
                        ' not ErrorResponse JSON keeps the generic message.
                        Dim errorObj = JsonSerializer.Deserialize(Of ErrorResponse)(resultJson.Substring(6), _serializationOptions)
                        If errorObj?.Detail IsNot Nothing Then errorDetail = errorObj.Detail
                    Catch
                    End Try

                    ' Seat-limit errors are recognized only by this text in the server's detail.
                    ' They lead to the activation list instead of a plain error message.
                    If errorDetail.Contains("Seat limit reached") Then
                        Return handleSeatLimitReached(user)
                    Else
                        _licensingGUI.showMessageForInvalidSession(errorDetail + ControlChars.CrLf + "Please contact support@licensing.example for assistance.", MessageOptions.Ok)
                    End If

                    Return False
                End If

                ' A malformed success body throws here and reaches the generic catch, which
                ' returns False without showing a message.
                Dim response = JsonSerializer.Deserialize(Of ActivateResponse)(resultJson, _serializationOptions)

                ' Replaces any earlier state completely. The failed-validation count starts at
                ' zero and the last successful validation is now, so the offline grace period
                ' starts counting from activation.
                _validationState = New HomeGrownValidationState() With {
                    .Registered = True,
                    .RegisteredAt = DateTime.UtcNow,
                    .LastSuccessfulValidation = DateTime.UtcNow,
                    .FailedValidationCount = 0,
                    .Name = user.Name,
                    .Email = user.Email,
                    .Organization = user.Organization,
                    .Phone = If(user.Phone, ""),
                    .LicenseKey = licenseKey,
                    .ProductName = _productName,
                    .MachineId = _machineId,
                    .GracePeriodDays = DEFAULT_GRACE_PERIOD_DAYS
                }

                If response IsNot Nothing Then
                    _validationState.ServerToken = response.Token
                    If response.LicenseExpiry IsNot Nothing Then
                        Dim expiryDate As DateTime
                        ' Parsed with the current culture; an expiry string that cannot be parsed
                        ' leaves LicenseExpiry unset rather than failing activation.
                        If DateTime.TryParse(response.LicenseExpiry, expiryDate) Then
                            _validationState.LicenseExpiry = expiryDate
                        End If
                    End If
                    If response.GracePeriodDays.HasValue Then
                        _validationState.GracePeriodDays = response.GracePeriodDays.Value
                    End If
                End If

                ' saveState only logs its failures, so activation still returns True with the
                ' state kept in memory only.
                saveState(_validationState)
                Trace.WriteLine("Activation successful.", TraceEventType.Verbose.ToString())
                Return True

            Catch ae As AggregateException
                Trace.WriteLine("Activation error (network): " + ae.InnerException?.Message, TraceEventType.Verbose.ToString())
                _licensingGUI.showMessageForInvalidSession("Could not reach the license server." + ControlChars.CrLf + "Please check your network connection and try again.", MessageOptions.Ok)
                Return False
            Catch ex As Exception
                Trace.WriteLine("Activation error: " + ex.Message, TraceEventType.Verbose.ToString())
                Return False
            End Try
        End Function

        Public Function validateSession() As Boolean Implements ILicenseManager.validateSession
            ' The interface entry point always validates interactively, so a server rejection asks
            ' the user whether to re-register.
            Return validateSession(False)
        End Function

        ''' <summary>
        ''' In silent mode a server rejection starts the revocation grace instead of asking a
        ''' question. Offline and error cases go to handleOfflineGracePeriod in both modes.
        ''' </summary>
        Public Function validateSession(Optional silent As Boolean = False) As Boolean
            SyncLock _stateLock
                Try
                    Dim validateRequest As New ValidateRequest With {
                        .LicenseKey = _validationState.LicenseKey,
                        .MachineId = _machineId,
                        .Token = If(_validationState.ServerToken, ""),
                        .ProductName = _productName
                    }

                    Dim resultJson = postJson("/api/v1/mc5/validate", validateRequest)

                    ' No completed response is treated like being offline, which lets the stored
                    ' grace period decide.
                    If resultJson Is Nothing Then
                        Return handleOfflineGracePeriod("Server request did not complete.", silent)
                    End If

                    If resultJson.StartsWith("ERROR:") Then
                        Trace.WriteLine("Session validation failed.", TraceEventType.Verbose.ToString())

                        Dim errorDetail = "Session validation failed."
                        Try
                            Dim errorObj = JsonSerializer.Deserialize(Of ErrorResponse)(resultJson.Substring(6), _serializationOptions)
                            If errorObj?.Detail IsNot Nothing Then errorDetail = errorObj.Detail
                        Catch
                        End Try

                        ' Background path: the first rejection keeps the session valid, records
                        ' the time and warns the user; OnRevalidationTick ends the session once
                        ' the grace time has passed.
                        If silent Then
                            Trace.WriteLine("Background revalidation failed (server rejected): " + errorDetail, TraceEventType.Verbose.ToString())
                            If Not _revocationGraceStart.HasValue Then
                                _revocationGraceStart = DateTime.UtcNow
                                _isValid = True
                                Dim msg = errorDetail + ControlChars.CrLf +
                                          $"You have {REVOCATION_GRACE_PERIOD_MINUTES} minutes to save your work before the application closes."
                                If _uiSyncContext IsNot Nothing Then
                                    ' Post returns at once, so the timer thread does not wait on
                                    ' the dialog while it holds _stateLock.
                                    _uiSyncContext.Post(Sub(s) _licensingGUI.showMessageForInvalidSession(msg, MessageOptions.Ok), Nothing)
                                Else
                                    _licensingGUI.showMessageForInvalidSession(msg, MessageOptions.Ok)
                                End If
                            End If
                            ' On the first rejection this returns True. Later rejections during
                            ' the grace return the current value without another message.
                            Return _isValid
                        End If

                        _isValid = False
                        ' The session is already marked invalid before the dialog. Only the exact
                        ' answer "Yes" leads to re-registration; anything else returns False.
                        Dim result = _licensingGUI.showMessageForInvalidSession(errorDetail + ControlChars.CrLf + "Would you like to re-register with a new license key?" + ControlChars.CrLf +
                                                                                "Clicking yes will wipe existing registration information" + ControlChars.CrLf +
                                                                                "Click No to exit. Contact support@licensing.example for assistance.", MessageOptions.YesNo)
                        If result = "Yes" Then
                            Return reRegister()
                        Else
                            Return False
                        End If
                    End If

                    Dim validateResponse = JsonSerializer.Deserialize(Of ValidateResponse)(resultJson, _serializationOptions)

                    ' A successful response resets both the time the offline grace is measured
                    ' from and the failure counter.
                    _validationState.LastSuccessfulValidation = DateTime.UtcNow
                    _validationState.FailedValidationCount = 0

                    If validateResponse IsNot Nothing Then
                        If validateResponse.LicenseExpiry IsNot Nothing Then
                            Dim expiryDate As DateTime
                            If DateTime.TryParse(validateResponse.LicenseExpiry, expiryDate) Then
                                _validationState.LicenseExpiry = expiryDate
                            End If
                        End If
                        If validateResponse.GracePeriodDays.HasValue Then
                            _validationState.GracePeriodDays = validateResponse.GracePeriodDays.Value
                        End If
                    End If

                    saveState(_validationState)
                    _isValid = True
                    ' Any successful validation cancels a pending revocation, so a license that
                    ' was briefly rejected and then accepted no longer ends the session.
                    _revocationGraceStart = Nothing  ' Reset revocation grace period, if applicable
                    If _offlineGracePeriodNotified Then  ' Reset offline grace-period notification
                        _offlineGracePeriodNotified = False
                        ' Clears the offline indicator on the UI thread when one was shown before.
                        Dim onMainThread = New Threading.SendOrPostCallback(Sub(s) _licensingGUI.clearOfflineGracePeriod())
                        If _uiSyncContext IsNot Nothing Then
                            _uiSyncContext.Post(onMainThread, Nothing)
                        Else
                            onMainThread.Invoke(Nothing)
                        End If
                    End If

                    Trace.WriteLine("Session validation successful.", TraceEventType.Verbose.ToString())
                    Return True

                Catch ae As AggregateException When isNetworkException(ae)
                    Return handleOfflineGracePeriod("The license server is temporarily unavailable.", silent)
                Catch ex As Exception
                    Trace.WriteLine("Validation error: " + ex.Message, TraceEventType.Verbose.ToString())
                    Return handleOfflineGracePeriod("An error occurred during validation.", silent)
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns False on every path, so activation fails; the user sees the current activations
        ''' through showActivations, or an error message if none could be retrieved.
        ''' </summary>
        Private Function handleSeatLimitReached(user As User) As Boolean
            Try
                Dim activationsResult = listActivations(user.RegistrationKey)
                If activationsResult Is Nothing OrElse activationsResult.Activations Is Nothing OrElse activationsResult.Activations.Count = 0 Then
                    _licensingGUI.showMessageForInvalidSession("Seat limit reached but could not retrieve active machines." + ControlChars.CrLf + "Please contact support@licensing.example for assistance.", MessageOptions.Ok)
                    Return False
                End If
                _licensingGUI.showActivations(activationsResult.Activations, activationsResult.SeatLimit)
                Return False
            Catch ex As Exception
                Trace.WriteLine("Seat limit handling error: " + ex.Message, TraceEventType.Verbose.ToString())
                _licensingGUI.showMessageForInvalidSession("An error occurred while managing activations." + ControlChars.CrLf + "Please contact support@licensing.example for assistance.", MessageOptions.Ok)
                Return False
            End Try
        End Function

        Public Function listActivations() As ListActivationsResponse Implements ILicenseManager.listActivations
            ' Uses the stored license key, so it needs a loaded or activated state.
            Return listActivations(_validationState.LicenseKey)
        End Function

        Public Function listActivations(licenseKey As String) As ListActivationsResponse
            Dim request As New ListActivationsRequest With {
                .LicenseKey = licenseKey
            }
            Dim resultJson = postJson("/api/v1/mc5/activations", request)
            ' Any transport or server failure comes back as Nothing, without the server's error
            ' detail.
            If resultJson Is Nothing OrElse resultJson.StartsWith("ERROR:") Then
                Return Nothing
            End If
            Return JsonSerializer.Deserialize(Of ListActivationsResponse)(resultJson, _serializationOptions)
        End Function

        Public Function deactivateMachine(machineId As String) As DeactivateResult
            Return New DeactivateResult With {.Success = False, .DeactivatedSelf = False}
        End Function

        Public Function deactivateMachine(machineId As String, licenseKey As String) As DeactivateResult
            Return New DeactivateResult With {.Success = False, .DeactivatedSelf = False}
        End Function

        Public Function deactivateSelf() As DeactivateResult Implements ILicenseManager.deactivateSelf
            ' Deactivates this machine by the stored server token. The local state file is left as
            ' it is.
            Dim request As New DeactivateByTokenRequest With {
                .Token = _validationState.ServerToken
            }
            Dim resultJson = postJson("/api/v1/mc5/deactivate-by-token", request)
            If resultJson Is Nothing OrElse resultJson.StartsWith("ERROR:") Then
                Return New DeactivateResult With {.Success = False, .DeactivatedSelf = False}
            End If
            Dim response = JsonSerializer.Deserialize(Of DeactivateResponse)(resultJson, _serializationOptions)
            ' Success and DeactivatedSelf are both True only when the server's response says
            ' Success; a missing or empty response gives False.
            Dim selfDeactivated = response IsNot Nothing AndAlso response.Success
            Return New DeactivateResult With {.Success = selfDeactivated, .DeactivatedSelf = selfDeactivated}
        End Function

        Public Sub Shutdown() Implements ILicenseManager.Shutdown
            ' The Nothing check makes repeated calls harmless. Resetting the field lets
            ' StartPeriodicRevalidation create a new timer later.
            If _revalidationTimer IsNot Nothing Then
                _revalidationTimer.Stop()
                _revalidationTimer.Dispose()
                _revalidationTimer = Nothing
            End If
        End Sub

        Public Sub endSession() Implements ILicenseManager.endSession
        End Sub

        Public Sub StartPeriodicRevalidation() Implements ILicenseManager.StartPeriodicRevalidation
            ' A second call is a no-op while the timer exists.
            If _revalidationTimer IsNot Nothing Then Return
            ' Must be called on the UI thread so that Current is the UI context used for later
            ' dialogs and the exit.
            _uiSyncContext = Threading.SynchronizationContext.Current
            _revalidationTimer = New System.Timers.Timer(REVALIDATION_INTERVAL_MINUTES * 60 * 1000)
            ' AutoReset repeats the Elapsed event on thread-pool threads. Overlapping ticks are
            ' serialized by the lock inside validateSession.
            _revalidationTimer.AutoReset = True
            AddHandler _revalidationTimer.Elapsed, AddressOf OnRevalidationTick
            _revalidationTimer.Start()
            Trace.WriteLine($"Periodic revalidation started (every {REVALIDATION_INTERVAL_MINUTES} minutes).", TraceEventType.Verbose.ToString())
        End Sub

        'Firing every 4 minutes and validating the user in the background
        Private Sub OnRevalidationTick(sender As Object, e As ElapsedEventArgs)
            Trace.WriteLine("Background revalidation tick.", TraceEventType.Verbose.ToString())
            Try
                ' Exceptions are mostly handled inside validateSession; this catch only logs
                ' anything that still escapes, so the timer keeps running.
                validateSession(silent:=True)
            Catch ex As Exception
                Trace.WriteLine("Session validation failed in OnRevalidationTick():  " + ex.Message, TraceEventType.Verbose.ToString())
            End Try

            If _revocationGraceStart.HasValue Then
                ' Example: a rejection recorded at 10:00 and a tick at 10:04 give 4 minutes, which
                ' is at least 1, so the session becomes invalid on that tick.
                If (DateTime.UtcNow - _revocationGraceStart.Value).TotalMinutes >= REVOCATION_GRACE_PERIOD_MINUTES Then
                    _isValid = False
                End If
            End If

            If Not _isValid Then
                Dim messageAndExit = New Threading.SendOrPostCallback(Sub(state)
                                                                          _licensingGUI.showMessageForInvalidSession("Your license session is no longer valid." + ControlChars.CrLf +
                                                                                                                     "Please re-register or contact support@licensing.example for assistance.", MessageOptions.Ok)
                                                                          Environment.Exit(0)
                                                                      End Sub)

                If _uiSyncContext IsNot Nothing Then
                    ' Send blocks this timer thread until the UI thread has shown the message and
                    ' exited. Exit(0) ends the process with exit code zero.
                    _uiSyncContext.Send(messageAndExit, Nothing)
                Else
                    messageAndExit.Invoke(Nothing)
                End If
            End If
        End Sub

        Public Function updateAvailable() As Boolean Implements ILicenseManager.updateAvailable
            Return False
        End Function

        ''' <summary>
        ''' Builds a new HttpClient with the server base address and a 15 second timeout for each
        ''' call, and blocks the calling thread on both async steps.
        ''' </summary>
        Private Function postJson(Of TRequest)(endpoint As String, request As TRequest) As String
            Dim json = JsonSerializer.Serialize(request, _serializationOptions)

            Dim httpClient As New HttpClient() With {
                .BaseAddress = New Uri(LICENSE_SERVER_URL),
                .Timeout = TimeSpan.FromMilliseconds(HTTP_TIMEOUT_MS)
            }

            Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
            Dim postTask = httpClient.PostAsync(endpoint, content)
            ' Wait rethrows a faulted or canceled request, including a timeout, as
            ' AggregateException for the callers to catch. The status check then returns Nothing
            ' for any other outcome.
            postTask.Wait()

            If Not postTask.Status = TaskStatus.RanToCompletion Then Return Nothing

            Dim httpResponse = postTask.Result
            Dim readTask = httpResponse.Content.ReadAsStringAsync()
            readTask.Wait()
            Dim responseBody = readTask.Result

            ' A non-success status is returned with the "ERROR:" prefix so callers can tell it
            ' apart from a success body and still parse the server's detail from the rest.
            If Not httpResponse.IsSuccessStatusCode Then
                Trace.WriteLine($"HTTP {httpResponse.StatusCode} from {endpoint}", TraceEventType.Verbose.ToString())
                Return "ERROR:" + responseBody
            End If

            Return responseBody
        End Function

        ''' <summary>
        ''' Allows offline use while the last successful validation is within GracePeriodDays.
        ''' Example: last success 3.6 days ago with 14 grace days passes, raises the failure count
        ''' and notifies "4" of 14 days, since CInt rounds 3.6 to 4.
        ''' </summary>
        Private Function handleOfflineGracePeriod(reason As String, Optional silent As Boolean = False) As Boolean
            ' A state that was never validated successfully skips the grace period and goes
            ' straight to the expired prompt.
            If _validationState.LastSuccessfulValidation IsNot Nothing Then
                Dim daysSinceValidation = (DateTime.UtcNow - _validationState.LastSuccessfulValidation.Value).TotalDays
                Dim graceDays = _validationState.GracePeriodDays
                If daysSinceValidation <= graceDays Then
                    _validationState.FailedValidationCount += 1
                    saveState(_validationState)
                    Trace.WriteLine($"Offline grace period active ({CInt(daysSinceValidation)}/{graceDays} days).", TraceEventType.Verbose.ToString())
                    If Not _offlineGracePeriodNotified Then
                        _offlineGracePeriodNotified = True
                        Dim capturedDays = CInt(daysSinceValidation)
                        ' The day count is copied into a local so the posted callback uses the
                        ' value computed in this call.
                        Dim onMainThread = New Threading.SendOrPostCallback(Sub(s) _licensingGUI.notifyOfflineGracePeriod(reason, capturedDays, graceDays))
                        If _uiSyncContext IsNot Nothing Then
                            _uiSyncContext.Post(onMainThread, Nothing)
                        Else
                            onMainThread.Invoke(Nothing)
                        End If
                    End If
                    _isValid = True
                    Return True
                End If
            End If

            ' Outside the grace period the session becomes invalid and the user chooses between
            ' re-registering and exiting, whatever the silent argument is.
            _isValid = False
            Dim result = _licensingGUI.showMessageForInvalidSession(reason + ControlChars.CrLf +
                                                                    "The offline grace period has expired." + ControlChars.CrLf +
                                                                    "Would you like to re-register with a new license key?" + ControlChars.CrLf +
                                                                    "Clicking yes will wipe existing registration information" + ControlChars.CrLf +
                                                                    "Click No to exit. Please connect to the internet to re-register.", MessageOptions.YesNo)

            If result = "Yes" Then
                Return reRegister()
            End If
            Return False
        End Function

        Private Function isNetworkException(ex As AggregateException) As Boolean
            ' True if any inner exception is an HttpRequestException or a TaskCanceledException; a
            ' request that hits the HttpClient timeout surfaces as the latter.
            Return ex.InnerExceptions.Any(Function(e) TypeOf e Is HttpRequestException OrElse TypeOf e Is TaskCanceledException)
        End Function

        'For more information on how/why this function works read https://docs.azure.cn/en-us/dotnet/api/system.management.managementclass?view=azure-dotnet
        Private Function getMachineFingerprint() As String
            ' Because the machine and user names are part of the hashed input, a different Windows
            ' user on the same computer produces a different id. Each WMI value that cannot be
            ' read contributes an empty string.
            Dim machineName = Environment.MachineName
            Dim userName = Environment.UserName

            Dim processorId = getWmiValue("Win32_Processor", "ProcessorId")
            Dim motherboardSerial = getWmiValue("Win32_BaseBoard", "SerialNumber")
            Dim biosSerial = getWmiValue("Win32_BIOS", "SerialNumber")
            Dim diskSerial = getWmiValue("Win32_DiskDrive", "SerialNumber")

            ' Joined with "|" so the values stay separated before hashing.
            Dim combined = $"{machineName}|{userName}|{processorId}|{motherboardSerial}|{biosSerial}|{diskSerial}"

            Using sha256 = Security.Cryptography.SHA256.Create()
                Dim hashBytes = sha256.ComputeHash(Encoding.UTF8.GetBytes(combined))
                ' SHA-256 gives 32 bytes, which become 64 lowercase hex characters once the dashes
                ' are removed.
                Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        'Explanation in getMachineFingerprint() above
        Private Function getWmiValue(wmiClass As String, propertyName As String) As String
            Try
                ' Returns the trimmed value of the first instance that has one, so with several
                ' disks only the first one enumerated counts. Any query failure or a result with
                ' no values gives "".
                Using searcher As New ManagementObjectSearcher($"SELECT {propertyName} FROM {wmiClass}")
                    For Each obj As ManagementObject In searcher.Get()
                        Dim value = obj(propertyName)
                        If value IsNot Nothing Then
                            Return value.ToString().Trim()
                        End If
                    Next
                End Using
            Catch
            End Try
            Return ""
        End Function

        Private Sub saveState(state As HomeGrownValidationState)
            Try
                Dim json = JsonSerializer.Serialize(state, _serializationOptions)

                Dim jsonBytes = System.Text.Encoding.UTF8.GetBytes(json)
                ' DPAPI with CurrentUser scope means only the same Windows user can decrypt the
                ' file. The base64 text is what gets written to disk.
                Dim encryptedBytes = ProtectedData.Protect(jsonBytes, Nothing, DataProtectionScope.CurrentUser)

                Dim base64 = Convert.ToBase64String(encryptedBytes)

                File.WriteAllText(_registrationStatePath, base64)
            Catch ex As Exception
                Trace.WriteLine("Failed to save registration state: " + ex.Message, TraceEventType.Verbose.ToString())
            End Try
        End Sub

        Private Function loadState() As HomeGrownValidationState
            ' A missing file returns Nothing, which makes checkAuthorization start registration.
            If Not File.Exists(_registrationStatePath) Then
                Return Nothing
            End If

            Try
                ' Reverses saveState: base64, then DPAPI unprotect, then UTF-8 JSON.
                Dim base64 = File.ReadAllText(_registrationStatePath)
                Dim encryptedBytes = Convert.FromBase64String(base64)
                Dim decryptedBytes = ProtectedData.Unprotect(encryptedBytes, Nothing, DataProtectionScope.CurrentUser)
                Dim json = System.Text.Encoding.UTF8.GetString(decryptedBytes)
                Return JsonSerializer.Deserialize(Of HomeGrownValidationState)(json, _serializationOptions)
            Catch ex As Exception
                Trace.WriteLine("Could not load registration state (will re-register): " + ex.Message, TraceEventType.Verbose.ToString())
                Return Nothing
            End Try
        End Function


    End Class
End Namespace
