' Wraps a CrypKey SDK COM object to start and stop the license library, check authorization,
' gather license counts and restrictions, and save an activation site key, showing each outcome in
' a message box. Initialize passes the program path and the two keys set in the constructor to
' InitCrypKey. checkAuthorization, getLicensingInfo and Activate then work through that same
' objCrypkey instance, and Shutdown calls EndCrypKey. A failed authorization check shows the site
' code and then collects the license summary. A small version class reports the executing
' assembly's name and version.
Imports edu.obrelia.zalbemex.license
Imports edu.obrelia.zalbemex.multicorp.license
Imports edu.obrelia.zalbemex.multicorp.point

Namespace Global.edu.obrelia.zalbemex.multicorp.license
<Serializable()> Public Class LicenseManager

    Public objCrypkey As CrypKeyCOM7Lib.CrypKeySDK7 = New CrypKeyCOM7Lib.CrypKeySDK7Class
    ''' <summary>
    ''' Points at example.exe in the running application's folder, with a Chr(0) character appended
    ''' before the path is passed to InitCrypKey.
    ''' </summary>
    Private ckfilepath As String = My.Application.Info.DirectoryPath + "\example.exe" + Chr(0)
    Private bGlobalCrypKey As Boolean
    Private MK, UK
    ''' <summary>
    ''' Shared by every LicenseManager in the process. checkAuthorization sets it to True on
    ''' success, and nothing here sets it back to False, so a later failed check still returns True.
    ''' </summary>
    Public Shared isAuthorized As Boolean = False


    Sub New()
        MK = "<CRYPKEY_MASTER_KEY>"
        UK = "<CRYPKEY_USER_KEY>"
    End Sub

    Function Initialize() As Boolean
        Dim bInitSuccess = False
        ' A return of zero means the library started. Any other code is turned into readable text
        ' by ExplainErr.
        Dim nError As Integer = objCrypkey.InitCrypKey(ckfilepath, MK, UK, 0, 300)

        If nError = 0 Then
            MessageBox.Show("Multicorp licensing service started.")
            bInitSuccess = True
        Else
            MessageBox.Show("ERROR: Multicorp licensing service failed to start! " + objCrypkey.ExplainErr(CType(8, CrypKeyCOM7Lib.CKExplainEnum), nError))
        End If
        Return bInitSuccess
    End Function

    Sub Shutdown()
        objCrypkey.EndCrypKey()
        MessageBox.Show("Multicorp licensing service stopped.")
    End Sub

    Function checkAuthorization() As Boolean
        Dim nError As Integer
        ' Zero means authorized. Any other code shows the site code and then gathers the license
        ' summary.
        nError = objCrypkey.GetAuthorization2(1)
        MessageBox.Show("Multicorp licensing checking for authorization...")
        If (nError = 0) Then
            showAuthorized()
            isAuthorized = True
        Else
            showNotAuthorized()
            getLicensingInfo()
        End If
        Return isAuthorized
    End Function

    Private Sub showNotAuthorized()
        Dim sSitecode As String = ""
        MessageBox.Show("Multicorp not licensed...")
        ' GetSiteCode fills sSitecode, which is shown only when it returns zero.
        Dim nError As Integer = objCrypkey.GetSiteCode(sSitecode)
        If (nError = 0) Then
            MessageBox.Show("Multicorp sitecode: " + sSitecode)
        Else
            MessageBox.Show("ERROR: Unauthorized Multicorp license: " + objCrypkey.ExplainErr(CType(2, CrypKeyCOM7Lib.CKExplainEnum), nError))
        End If
    End Sub

    Private Sub showAuthorized()
        Randomize()
        ' Rnd gives values in [0, 1), so each argument lies between 1 and 32767 after CShort
        ' rounds. For example, Rnd = 0.5 gives 16384.
        Dim nError As Integer = objCrypkey.CKChallenge32(CShort(32766 * Rnd() + 1), CShort(32766 * Rnd() + 1))
        ' Only a result of -1 is reported. Any other value is taken as a valid key.
        If (nError = -1) Then
            MessageBox.Show("ERROR: CrypKey dll was found to be corrupted!")
        Else 'The key is valid!
        End If
    End Sub

    Sub getLicensingInfo()
        Dim retval
        Dim nError As Integer
        nError = objCrypkey.GetNumCopies
        Dim tempLicenseStatus As String = ""
        Dim sSitecode As String = ""
        Dim num_restrict_type, date_start, allowed, used As Integer
        Dim license_type_str As String
        tempLicenseStatus = tempLicenseStatus + "Authorized Copies: " & nError & vbCrLf
        nError = objCrypkey.GetNumMultiUsers
        tempLicenseStatus = tempLicenseStatus + "Authorized Users: " & nError & vbCrLf
        ' GetRestrictionInfo fills the four outputs. CKTimeString then writes the start date as
        ' text into sSitecode, even when retval is non-zero.
        retval = objCrypkey.GetRestrictionInfo(num_restrict_type, date_start, allowed, used)
        objCrypkey.CKTimeString(sSitecode, date_start)

        If retval = 0 Then
            tempLicenseStatus = tempLicenseStatus + vbCrLf
            tempLicenseStatus = tempLicenseStatus + "Restriction Info: " & vbCrLf
            tempLicenseStatus = tempLicenseStatus + "License begins on " & sSitecode & vbCrLf
            ' Type 0 is unlimited, 1 counts days and 2 counts runs. Any other type adds no lines.
            Select Case num_restrict_type
                Case 0
                    tempLicenseStatus = tempLicenseStatus + "License is unlimited." & vbCrLf
                Case 1
                    license_type_str = "Days "
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Allowed: " & allowed & vbCrLf
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Used: " & used & vbCrLf
                    ' Subtraction binds tighter than &, so allowed 30 and used 12 give "Days
                    ' Remaining: 18".
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Remaining: " & allowed - used & vbCrLf
                Case 2
                    license_type_str = "Runs "
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Allowed: " & allowed & vbCrLf
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Used: " & used & vbCrLf
                    tempLicenseStatus = tempLicenseStatus + license_type_str & "Remaining: " & allowed - used & vbCrLf
            End Select
        End If
    End Sub

    Function Activate(ByVal SiteKey As String) As Boolean
        Dim bActivated = False
        ' A zero result means the site key was saved. Any other code is explained through
        ' ExplainErr.
        Dim nError As Integer = objCrypkey.SaveSiteKey(SiteKey)

        If nError = 0 Then
            MessageBox.Show("Multicorp successfully activated.")
            bActivated = True
        Else
            MessageBox.Show("ERROR: Multicorp activation failed! " + objCrypkey.ExplainErr(CType(3, CrypKeyCOM7Lib.CKExplainEnum), nError))
        End If
        Return bActivated
    End Function

End Class
End Namespace


Namespace Global.edu.obrelia.zalbemex.multicorp.point
<Serializable()> Public Class LicenseVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion

    ''' <summary>
    ''' Reads the name and version of the assembly that contains this code, through reflection, when
    ''' the object is built.
    ''' </summary>
    Sub New() 'Constructor
        Name = System.Reflection.Assembly.GetExecutingAssembly.GetName().Name
        Version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version
    End Sub 'New
End Class
End Namespace
