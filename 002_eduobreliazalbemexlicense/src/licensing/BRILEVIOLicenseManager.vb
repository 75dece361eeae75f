' Implements the product's licensing interface by registering a user through a UI callback and
' then checking the session with a ControlManager built from the product ID, public key, and
' hardware and user identities. The constructor loads any saved registration state from disk, and
' checkAuthorization branches on it. Missing or unregistered state sends the user to registration,
' and registered state triggers session validation. A successful activation writes the validation
' state as XML, encrypted with DPAPI for the current user, to the registration-state path, which
' getRegistrationStatus decrypts on the next run. Library async calls are waited on synchronously,
' so these methods block the calling thread.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Net.Http
Imports Microsoft.VisualBasic.CompilerServices
Imports edu.obrelia.zalbemex
Imports brilevio.Licensing
Imports brilevio.Licensing.Products
Imports brilevio.Licensing.Desktop
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Namespace licensing
	<Serializable()>
	Public Class BRILEVIOLicenseManager
		Implements ILicenseManager


		''' <summary>
		''' Exposes the flag that validateSession sets from the server's SessionValidity; the setter
		''' lets callers overwrite it.
		''' </summary>
		Public Property IsSessionValid() As Boolean Implements ILicenseManager.IsSessionValid
			Get
				Return isValid
			End Get
			Set(value As Boolean)
				isValid = value
			End Set
		End Property

		''' <summary>
		''' Always reports no expiry date.
		''' </summary>
		Public ReadOnly Property LicenseExpiry As DateTime? Implements ILicenseManager.LicenseExpiry
			Get
				Return Nothing
			End Get
		End Property


		Private Dim productID As Guid
		Private Dim publicKey As PublicKeyFile
		Private Dim licenseKey As String
		''' <summary>
		''' Replaced by a new ControlManager on each activate or validateSession call, so Shutdown
		''' and endSession act on whichever instance was created last.
		''' </summary>
		Private Dim licenseManager As ControlManager
		''' <summary>
		''' Holds a file path, not content: the file stores the encrypted state written by
		''' saveRegistrationState and read back by getRegistrationStatus.
		''' </summary>
		Private Dim registrationState As String
		Private Dim validationState As BRILEVIOValidationState
		Private _licensingGUI As ILicensingUI
		Private _productName As String
		Private Dim instanceID As InstanceIdentity
		Private Dim userID As UserIdentity
		''' <summary>
		''' organization and phone are filled only when getRegistrationStatus decrypts a saved state
		''' file.
		''' </summary>
		Private Dim organization As String
		Private Dim phone As String
		Private Dim isValid As Boolean = False

		Private Dim _serializationOptions = New JsonSerializerOptions() With {
			.WriteIndented = True,
		.IncludeFields = True
	}

		''' <summary>
		''' registrationState must be assigned before getRegistrationStatus runs, because it reads
		''' that path. A file that is not valid Base64 or cannot be decrypted by the current user
		''' makes the constructor throw.
		''' </summary>
		Public Sub New(publicKeyPath As String, registrationState As String, licensingGUI As ILicensingUI, productName As String)

			_productName = productName
			_licensingGUI = licensingGUI
			productID = New System.Guid(My.Resources.Strings.FREECORP_ID)
			publicKey = PublicKeyFile.ReadFrom(publicKeyPath)

			Me.registrationState = registrationState
			Me.validationState = getRegistrationStatus()

		End Sub


		''' <summary>
		''' Returns True only when saved state exists and is registered, the session validates, and
		''' updateAvailable reports False, which here it always does. The no-state and unregistered
		''' paths return the outcome of the registration dialog instead.
		''' </summary>
		Public Function checkAuthorization() As Boolean Implements ILicenseManager.checkAuthorization

			If Me.validationState IsNot Nothing Then
				If Not Me.validationState.Registered Then
					Trace.WriteLine("Registering User", TraceEventType.Verbose.ToString)
					Dim registered As Boolean = registerUser()
					Return registered
				Else

					Dim validated = validateSession()
					If validated Then
						If updateAvailable() Then
							Return False
						Else
							Return True
						End If
					Else
						Return False
					End If

				End If
			Else
				Dim validated = registerUser()
				Return validated
			End If

		End Function

		Private Function registerUser() As Boolean
			' The result is whatever getRegistrationInfo returns; validateUser is passed in as the
			' callback that checks the entered details and activates.
			Return _licensingGUI.getRegistrationInfo(AddressOf Me.validateUser)
		End Function

		''' <summary>
		''' Deleting the state file first means a later getRegistrationStatus finds nothing and
		''' returns Nothing.
		''' </summary>
		Private Sub reRegister()
			If File.Exists(registrationState) Then
				File.Delete(registrationState)
			End If

			Dim initialized = registerUser()
		End Sub

		''' <summary>
		''' Counts the server as reachable when a GET to the base address finishes within five
		''' seconds. Only task completion is checked, so any HTTP status passes, while a timeout or
		''' exception gives False.
		''' </summary>
		Private Function checkInternetConnection() As Boolean
			Try
				Dim client = New HttpClient With {
					.BaseAddress = New Uri(My.Resources.Resources.REGISTRATION_SERVER)
				}
				Dim response = client.GetAsync("")
				response.Wait(5000)

				If Not response.IsCompletedSuccessfully() Then
					Return False
				End If

				Dim result = response.Result
				Return True
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Name, email and organization must all be non-empty or activation is not attempted; for
		''' example, a user with a name and email but no organization gets False without any network
		''' call.
		''' </summary>
		Private Function validateUser(user As User) As Boolean

			If String.IsNullOrEmpty(user.Name) OrElse String.IsNullOrEmpty(user.Email) Then
				Return False
			End If

			If String.IsNullOrEmpty(user.Organization) Then
				Return False
			End If

			Dim registrationKey As String = user.RegistrationKey
			' The key handed to activate is the resource license string, so the value read from
			' user.RegistrationKey is replaced.
			registrationKey = My.Resources.Resources.FREECORP_LICENSE

			Dim userinfo As New UserInfo(user.Name, user.Email)

			If Not String.IsNullOrEmpty(user.Organization) Then
				userinfo.AdditionalData.Add("Organization", user.Organization)
			End If

			' Phone is optional; activate copies it to the saved state only when this key exists.
			If Not String.IsNullOrEmpty(user.Phone) Then
				userinfo.AdditionalData.Add("Phone", user.Phone)
			End If
			' Whatever entries this identity's Data holds are copied into the current-user
			' identity inside activate.
			Dim uID = New UserIdentity(1)

			Return activate(userinfo, uID, registrationKey)

		End Function

		Public Sub StartPeriodicRevalidation() Implements ILicenseManager.StartPeriodicRevalidation

		End Sub

		Public Function updateAvailable() As Boolean Implements ILicenseManager.updateAvailable
			Return False
		End Function

		''' <summary>
		''' Maps each SessionInvalidReason to a message. isTemporary stays True except for
		''' OutsideOfGracePeriod, NoSeatsAvailable and InstallationDisabled, and when True it
		''' appends a request to reregister. Only InstallationNotListed asks a Yes/No/Cancel
		''' question; every other reason shows OK.
		''' </summary>
		Private Sub handleInvalidLicense(validity As SessionValidity)


			Dim message As String
			Dim isTemporary As Boolean = True
			Dim options As MessageOptions = MessageOptions.Ok

			Select Case validity.InvalidReason
				Case SessionInvalidReason.ValidationException
					message = "Oops! Something went wrong."
				Case SessionInvalidReason.GraceExpired
					message = "Oops! Something went wrong."
				Case SessionInvalidReason.OutsideOfGracePeriod
					message = "The license server is temporarily unavailable!" & vbCrLf & "Please check your network connection and try again later."
					isTemporary = False
				Case SessionInvalidReason.LicenseExpired
					message = "The license has expired!" & vbCrLf & "Please contact licensing@example.com for more information."
				Case SessionInvalidReason.SessionTerminated
					message = "This session is terminated by license server!" & vbCrLf & "Please try again later."
				Case SessionInvalidReason.NoSeatsAvailable
					message = "No seats are currently available. Pleas try again later."
					isTemporary = False
				Case SessionInvalidReason.ValidateProductKeyFailed
					message = "Oops! Something went wrong."
				Case SessionInvalidReason.LicenseAgreementNotUpdated,
					SessionInvalidReason.LicenseManagedDeletedByRegistrationService,
					 SessionInvalidReason.EndSessionStatusDeleted
					message = "Oops! Something went wrong."
				Case SessionInvalidReason.SignatureInvalid
					message = "Your license key was invalid."
				Case SessionInvalidReason.ProductIdInvalid
					message = "Invalid Product ID."
				Case SessionInvalidReason.InstallationDisabled
					message = "This installation is disabled by license server!" & vbCrLf & "Please contact licensing@example.com for more information."
					isTemporary = False
				Case SessionInvalidReason.InstallationNotEnabled
					message = "This installation is disabled by license server!" & vbCrLf & "Please contact licensing@example.com for more information."
				Case SessionInvalidReason.InstallationNotListed
					message = "The software is registered but pending activation. Please click on the link provided in the activation email sent to the email address provided during registration." & vbCrLf &
				"If you mistakenly provided a wrong email, please click yes, otherwise no."
					options = MessageOptions.YesNoCancel
			End Select

			If isTemporary Then
				' For a product named Foo and reason LicenseExpired, the dialog shows the expiry
				' text followed by "Please reregister to continue using Foo™."
				message = message & vbCrLf & String.Format("Please reregister to continue using {0}™.", _productName)
			End If

			_licensingGUI.showMessageForInvalidSession(message, options)
		End Sub

		''' <summary>
		''' Registers the license key through a fresh ControlManager and blocks until it finishes.
		''' On failure it logs and returns False without touching the saved state. On success it
		''' wraps the library's new validation state, adds the user's details and overwrites the
		''' state file.
		''' </summary>
		Public Function activate(userinfo As brilevio.Licensing.UserInfo, userIdentity As brilevio.Licensing.UserIdentity, licenseKey As String) As Boolean
			Dim iID = getInstanceIdentity()
			Dim uID = getUserIdentity()

			For Each key As String In userIdentity.Data.Keys
				uID.Data.Add(key, userIdentity.Data(key))
			Next


			Trace.WriteLine("Activating instance with ->", TraceEventType.Verbose.ToString)
			Trace.WriteLine("userID: " & String.Join(",", uID.Data.Values.ToArray), TraceEventType.Verbose.ToString)
			Trace.WriteLine("instanceID: " & String.Join(",", iID.Values.Select(Function(v) v.Value.Value).ToArray), TraceEventType.Verbose.ToString)

			' validationState is the object loaded in the constructor, so it is Nothing on a first
			' registration with no state file.
			licenseManager = New ControlManager(productID, New LicenseVersion().Version, publicKey, uID, iID, Nothing, validationState, Nothing)
			Dim task As Task(Of RegistrationResult) = licenseManager.RegisterAsync(licenseKey, userinfo)
			task.Wait()
			Dim res = task.Result
			If Not res.Success Then
				Trace.WriteLine("Activation failed: " & res.ErrorMessage, TraceEventType.Verbose.ToString)
				Return False
			End If


			Dim vState = New BRILEVIOValidationState(licenseManager.ValidationState)
			Trace.WriteLine("Activation successful? -> " & vState.Registered.ToString, TraceEventType.Verbose.ToString)

			vState.Name = userinfo.Name
			vState.Email = userinfo.Email
			' Organization is read unconditionally, relying on validateUser having required and
			' added it; Phone is read only if present.
			vState.Organization = userinfo.AdditionalData("Organization")
			If userinfo.AdditionalData.Keys.Contains("Phone") Then
				vState.PhoneNUm = userinfo.AdditionalData("Phone")
			End If
			saveRegistrationState(vState)

			' Success is True here, because the failure case already returned above.
			Return task.Result.Success

		End Function

		''' <summary>
		''' Validates with the saved phone added to the user identity, stores the outcome in isValid
		''' and, when invalid, shows the reason to the user before returning False.
		''' </summary>
		Public Function validateSession() As Boolean Implements ILicenseManager.validateSession
			Dim uID = getUserIdentity()
			' phone is set only when a state file was loaded in the constructor.
			If phone IsNot Nothing AndAlso phone.Length > 0 Then
				uID.Data.Add("Phone", phone)
			End If
			Dim iID = getInstanceIdentity()

			Trace.WriteLine("Validating session with ->", TraceEventType.Verbose.ToString)
			Trace.WriteLine("userID: " & String.Join(",", uID.Data.Values.ToArray), TraceEventType.Verbose.ToString)
			Trace.WriteLine("instanceID: " & String.Join(",", iID.Values.Select(Function(v) v.Value.Value).ToArray), TraceEventType.Verbose.ToString)

			licenseManager = New ControlManager(productID, New LicenseVersion().Version, publicKey, uID, iID, Nothing, validationState, Nothing)
			Dim task As Task(Of SessionValidity) = licenseManager.ValidateSessionAsync(Nothing)
			task.Wait()
			Dim validity As SessionValidity = task.Result

			isValid = validity.IsValid
			Trace.WriteLine("Session valid? -> " & isValid.ToString, TraceEventType.Verbose.ToString)

			If Not isValid Then
				Trace.WriteLine("invalidity reason -> " & validity.InvalidReason.ToString, TraceEventType.Verbose.ToString)

				handleInvalidLicense(validity)
			End If
			Return isValid
		End Function


		Public Function listActivations() As ListActivationsResponse Implements ILicenseManager.listActivations
			Return Nothing
		End Function

		Public Function deactivateMachine(machineId As String) As DeactivateResult
			Return New DeactivateResult() With {.Success = False, .DeactivatedSelf = False}
		End Function

		Public Function deactivateSelf() As DeactivateResult Implements ILicenseManager.deactivateSelf
			Return New DeactivateResult() With {.Success = False, .DeactivatedSelf = False}
		End Function

		''' <summary>
		''' As an Async Sub it cannot be awaited, so the session end may still be running when
		''' Shutdown returns. The null check covers the case where neither activate nor
		''' validateSession ever created a manager.
		''' </summary>
		Public Async Sub Shutdown() Implements ILicenseManager.Shutdown
			If licenseManager IsNot Nothing Then
				Await licenseManager.EndSessionAsync()
			End If
		End Sub

		''' <summary>
		''' Unlike Shutdown, this expects a ControlManager to exist already, so activate or
		''' validateSession must have run first.
		''' </summary>
		Public Async Sub endSession() Implements ILicenseManager.endSession

			Await licenseManager.EndSessionAsync()

		End Sub

		''' <summary>
		''' Creates the identity once, fills it with hardware keys through the library and blocks
		''' until that finishes; the created object stays in instanceID for later calls.
		''' </summary>
		Private Function getInstanceIdentity() As InstanceIdentity
			If instanceID IsNot Nothing Then
				Return instanceID
			Else
				instanceID = New InstanceIdentity(Nothing, 1, 1)
				Dim task As Task(Of InstanceIdentity) = HardwareBasedInstanceIdentity.AddAllHardwareKeysAsync(instanceID)
				task.Wait()
				Return task.Result
			End If
		End Function

		''' <summary>
		''' Returns userID when set, otherwise queries the current directory user and blocks.
		''' Nothing in the class assigns userID, so each call queries again and returns a fresh
		''' identity.
		''' </summary>
		Private Function getUserIdentity() As UserIdentity
			If userID IsNot Nothing Then
				Return userID
			Else
				Dim task As Task(Of UserIdentity) = ActiveDirectoryBasedUserIdentity.GetCurrentAsync()
				task.Wait()
				Return task.Result
			End If

		End Function


		''' <summary>
		''' Writes one "guid=license" line per call, creating the file if absent and appending
		''' otherwise. Duplicates are not checked, so readLicense returns the first match.
		''' </summary>
		Private Sub createLicense(guid As String, license As String)

			If Not File.Exists(registrationState) Then
				Using sw As StreamWriter = File.CreateText(registrationState)
					sw.WriteLine(guid + "=" + license)
				End Using
			Else
				' AppendText creates a StreamWriter and opens the file for appending.
				Using sw As StreamWriter = File.AppendText(registrationState)
					sw.WriteLine(guid + "=" + license)
				End Using
			End If

		End Sub

		''' <summary>
		''' Scans lines in order, splitting on "=", and the first line whose left part equals guid
		''' wins. A missing file or no match falls back to the resource license. For example, a line
		''' "abc=X=Y" read for guid "abc" returns "X".
		''' </summary>
		Private Function readLicense(guid As String) As String
			Dim license As String
			If File.Exists(registrationState) Then
				' Create a StreamReader, passing it the path to the file to read.

				Using sr As StreamReader = New StreamReader(registrationState)
					While sr.Peek() >= 0
						license = sr.ReadLine()
						Dim elements As String() = license.Split("=", StringSplitOptions.None)

						If elements(0) = guid Then
							Return elements(1)
						End If
					End While
				End Using
			End If


			Return My.Resources.Resources.FREECORP_LICENSE
		End Function


		''' <summary>
		''' Serializes to XML, encodes as UTF-8, encrypts with DPAPI tied to the current Windows
		''' user and no extra entropy, then writes the Base64 text over the whole file. Another user
		''' account cannot decrypt it in getRegistrationStatus.
		''' </summary>
		Private Sub saveRegistrationState(vState As BRILEVIOValidationState)

			Dim serializer As XmlSerializer = New XmlSerializer(GetType(BRILEVIOValidationState))

			Dim dataBytes As Byte()
			Dim dataStr As String
			Using writer = New StringWriter()

				serializer.Serialize(writer, vState)

				dataStr = writer.ToString()
			End Using

			dataBytes = Encoding.UTF8.GetBytes(dataStr.ToCharArray())

			Dim [encrypted] = ProtectedData.Protect(dataBytes, Nothing, DataProtectionScope.CurrentUser)

			Dim base64 As String = Convert.ToBase64String(encrypted)
			File.WriteAllText(registrationState, base64)

		End Sub

		''' <summary>
		''' Reverses saveRegistrationState step by step: Base64, DPAPI unprotect with the same scope
		''' and no entropy, UTF-8, then XML. Returns Nothing when no file exists, which
		''' checkAuthorization treats as unregistered.
		''' </summary>
		Private Function getRegistrationStatus() As brilevio.Licensing.Desktop.IValidationState
			Dim vState As BRILEVIOValidationState = Nothing
			If File.Exists(registrationState) Then
				Using sr As StreamReader = New StreamReader(registrationState)

					Dim base64 As String = sr.ReadToEnd()

					Dim encryptedBytes = Convert.FromBase64String(base64)

					Dim decryptedBytes = ProtectedData.Unprotect(encryptedBytes, Nothing, DataProtectionScope.CurrentUser)

					Dim text = Encoding.UTF8.GetString(decryptedBytes)

					Dim serializer As XmlSerializer = New XmlSerializer(GetType(BRILEVIOValidationState))

					Using reader = New StringReader(text)
						' Using the Deserialize() method to restore the object's state with data from the XML document. 
						vState = CType(serializer.Deserialize(reader), BRILEVIOValidationState)
					End Using
					' These copies feed validateSession, which adds phone to the user identity
					' when it is non-empty.
					Me.organization = vState.Organization
					Me.phone = vState.PhoneNUm

				End Using
			End If
			Return vState

		End Function


	End Class


End Namespace
