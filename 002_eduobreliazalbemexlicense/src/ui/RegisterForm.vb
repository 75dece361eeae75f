' Collects a user's registration details in a Windows Forms dialog and passes them to a
' caller-supplied function that reports success. The register button first probes the license
' server URL and checks the agreement box, then starts a background worker. The worker disables
' the inputs, builds a licensing.User from the trimmed fields, calls the function, and either
' shows the success controls or re-enables the inputs with an error message. Registering depends
' on the constructor that takes the function, since only it creates the worker and sets the
' function.
Imports System.Text.RegularExpressions

Namespace ui
Public Class RegisterForm

    ''' <summary>
    ''' Called once per registration attempt from validateForm, and its Boolean result decides which
    ''' branch DoWork shows.
    ''' </summary>
    Dim license As Func(Of licensing.User, Boolean)

    Private _bw As System.ComponentModel.BackgroundWorker
    Dim registerTimer As System.Windows.Forms.Timer


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(license As Func(Of licensing.User, Boolean))

        InitializeComponent()
        Me.license = license

        _bw = New System.ComponentModel.BackgroundWorker()
        _bw.WorkerSupportsCancellation = True
        _bw.WorkerReportsProgress = True

        ' Attach the work to be done
        AddHandler _bw.DoWork, AddressOf bw_DoWork
        AddHandler _bw.RunWorkerCompleted, AddressOf bw_RunWorkerCompleted
        AddHandler _bw.ProgressChanged, AddressOf bw_ProgressChanged

    End Sub

    Private Sub bw_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)


    End Sub

    ''' <summary>
    ''' Because the worker is started from the UI thread, this event is raised there, so
    ''' ProgressBar1 is set directly. It hides the bar whether registration succeeded or failed.
    ''' </summary>
    Private Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ProgressBar1.Visible = False


    End Sub

    Private Sub bw_DoWork(sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        ' DoWork runs off the UI thread, so control changes are marshalled through Invoke.
        ' The form's: Mono runs a control's Invoke on the calling thread while it has no handle.
        Me.Invoke(Sub() ProgressBar1.Visible = True)
        ' These values only raise ProgressChanged, whose handler has no body, so the bar's value
        ' never changes.
        _bw.ReportProgress(30)
        enableDisbaleInput(False)
        _bw.ReportProgress(60)
        Dim registerSuccess As Boolean = validateForm()
        _bw.ReportProgress(100)
        If registerSuccess Then
            ProgressBar1.Invoke(Sub() ProgressBar1.Visible = False)
            congratualtionLabel.Invoke(Sub() congratualtionLabel.Visible = True)
            SuccessIcon.Invoke(Sub() SuccessIcon.Visible = True)

        Else
            ' Inputs are re-enabled only on failure; after a success they stay disabled, so the
            ' form cannot be submitted twice.
            enableDisbaleInput(True)
            Me.Invoke(Sub() MessageBox.Show(Me, "Registration failed! Please check your internet connection or try again later."))
        End If

    End Sub

    Private Sub RegisterForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Any exception while opening the URL counts as offline. A successful open returns True at
    ''' once, and the Using blocks dispose the stream and the client.
    ''' </summary>
    Private Function CheckForInternetConnection() As Boolean
        Try
            Using client = New Net.WebClient()
                Using stream As IO.Stream = client.OpenRead(My.Settings.LicenseServerUrl)
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Sub registerButton_Click(sender As System.Object, e As System.EventArgs) Handles registerButton.Click
        Try

            ' The connectivity check runs first, so when both checks fail only the internet
            ' warning shows. The probe runs synchronously on the UI thread.
            If Not CheckForInternetConnection() Then
                internetConnectionWarning.Visible = True
                Return
            Else
                internetConnectionWarning.Visible = False
            End If

            If Not agreementCheckBox.Checked Then
                registerWarning.Visible = True
                Return
            Else
                registerWarning.Visible = False
            End If

            ' RunWorkerAsync throws InvalidOperationException if the worker is still busy, and the
            ' Catch below reports that as a message.
            _bw.RunWorkerAsync()


        Catch ex As Exception
            MessageBox.Show("An error occured during registration: " & ex.Message)
        End Try

    End Sub

    Private Sub registerTimerTick(sender As System.Object, e As System.EventArgs)

        MessageBox.Show("Registration failed! Please check your internet connection or try again later.")
        Me.Close()


    End Sub

    Private Delegate Sub enableDisbaleInputSafely(ByVal enable As Boolean)
    ''' <summary>
    ''' Called from the worker, it re-invokes itself through the delegate on the UI thread, where
    ''' InvokeRequired is False and the Enabled flags are set. The agreement checkbox is not
    ''' toggled.
    ''' </summary>
    Private Sub enableDisbaleInput(ByVal enable As Boolean)
        If Me.InvokeRequired Then
            Dim x As New enableDisbaleInputSafely(AddressOf enableDisbaleInput)
            Me.Invoke(x, New Object() {enable})
        Else
            nameTextBox.Enabled = enable
            emailTextBox.Enabled = enable
            orgnizationTextBox.Enabled = enable
            phoneTextBox.Enabled = enable
            registerButton.Enabled = enable
        End If
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

        Dim registerAgreementForm As Form = New RegisterAgreement()
        registerAgreementForm.Show()
    End Sub


    Private Sub LinkLabel2_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        ' Each click on either link opens a new, non-modal agreement form.
        LinkLabel1_LinkClicked(sender, e)
    End Sub


    Private Sub orgnizationTextBox_GotFocus(sender As System.Object, e As System.EventArgs) Handles orgnizationTextBox.GotFocus
        ' Only the exact placeholder (after trimming) is cleared, so text the user typed is kept,
        ' while the colour turns black either way.
        If orgnizationTextBox.Text.Trim.Equals("Optional") Then
            orgnizationTextBox.Text = ""
        End If
        orgnizationTextBox.ForeColor = Color.Black
    End Sub

    Private Sub phoneTextBox_GotFocus(sender As System.Object, e As System.EventArgs) Handles phoneTextBox.GotFocus
        If phoneTextBox.Text.Trim.Equals("Optional") Then
            phoneTextBox.Text = ""
        End If
        phoneTextBox.ForeColor = Color.Black
    End Sub

    Private Sub emailTextBox_LostFocus(sender As System.Object, e As System.EventArgs) Handles emailTextBox.LostFocus

        ' The warning is advisory only, because registerButton_Click never consults it.
        If Not emailaddresscheck(emailTextBox.Text.Trim()) Then
            emailWarning.Visible = True
        Else
            emailWarning.Visible = False
        End If


    End Sub

    Private Function emailaddresscheck(emailaddress As String) As Boolean

        Dim pattern As String = "^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"
        Dim emailAddressMatch As Match = Regex.Match(emailaddress, pattern)
        If emailAddressMatch.Success Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function validateForm() As Boolean

        ' Name and email are sent trimmed even when empty, and Organization and Phone stay unset
        ' when blank or left as the placeholder.
        Dim userInput As New licensing.User With {.Name = nameTextBox.Text.Trim(), .Email = emailTextBox.Text.Trim()}

        If Not textBoxIsEmpty(orgnizationTextBox) Then
            userInput.Organization = orgnizationTextBox.Text.Trim()
        End If

        If Not textBoxIsEmpty(phoneTextBox) Then
            userInput.Phone = phoneTextBox.Text.Trim()
        End If

        Return license(userInput)

    End Function

    Private Function textBoxIsEmpty(textBox As TextBox) As Boolean

        ' The comparison is case-sensitive, so "optional" in lower case is kept as real data.
        If textBox.Text.Trim.Equals("Optional") Or textBox.Text.Trim.Equals("") Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
End Namespace
