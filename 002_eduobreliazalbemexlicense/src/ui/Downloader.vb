Namespace ui
Public Class Downloader

    Private tempDownloadFolder As String

    Public Property Succeeded As Boolean

    Public Sub New()
        InitializeComponent()
        MessageLabel.Text = ""
        Succeeded = False
    End Sub

    ''' <summary>
    ''' Starts the download and returns at once; the completion handler then either calls install or
    ''' closes the form with the error text, so the form's result is decided there.
    ''' </summary>
    Public Sub start()
        Try
            MessageLabel.Text = "Downloading installation files...."
            Dim appDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            appDir += "\FREECORP"
            tempDownloadFolder = appDir + "\Download"
            ' CreateDirectory does nothing if the folder already exists, so a repeated run reuses
            ' the same folder and overwrites the installer file.
            System.IO.Directory.CreateDirectory(tempDownloadFolder)
            ProgressBar1.Value = 0
            Dim name As String = System.IO.Path.Combine(tempDownloadFolder, "FreecorpInstaller.msi")
            Using client As System.Net.WebClient = New System.Net.WebClient()
                ' When start is called on the UI thread, WebClient raises these events through
                ' that thread's context, which is why the controls can be set directly here.
                AddHandler client.DownloadProgressChanged, Sub(s, e)
                                                               ProgressBar1.Value = e.ProgressPercentage
                                                           End Sub
                AddHandler client.DownloadFileCompleted, Sub(s, e)
                                                             If e.Error Is Nothing Then
                                                                 install(name)
                                                             Else
                                                                 InvokeClose(e.Error.Message)
                                                             End If
                                                         End Sub
                client.DownloadFileAsync( _
                    New Uri( _
                        "http://downloads.freecorp.example/software/freecorp/Release/FreecorpInstaller.msi?raw=1" _
                    ), name)
            End Using
        Catch ex As Exception
            ' Synchronous failures, such as being unable to create the folder, end the form
            ' through the same path as a failed download.
            InvokeClose(ex.Message)
        End Try
    End Sub

    Public Sub install(installerPath As String)
        MessageLabel.Text = "Installing update..."
        ' Marquee style is used because msiexec reports no percentage to show.
        ProgressBar1.Style = ProgressBarStyle.Marquee
        Dim installer As Process = New Process()
        installer.StartInfo.FileName = "msiexec"
        installer.StartInfo.Arguments = "/i """ + installerPath + """ /qb"
        installer.StartInfo.RedirectStandardError = True
        ' Standard error can only be redirected when UseShellExecute is False.
        installer.StartInfo.UseShellExecute = False
        installer.EnableRaisingEvents = True
        ' With SynchronizingObject set to the form, the Exited handler runs on the UI thread and
        ' can safely update state and close the form.
        installer.SynchronizingObject = Me
        AddHandler installer.Exited, Sub(s, e)
                                         ' Only exit code 0 sets Succeeded; any other code leaves
                                         ' it False, so InvokeClose shows the warning with the
                                         ' standard error text.
                                         If installer.ExitCode = 0 Then
                                             Succeeded = True
                                         End If
                                         ' The download folder and its installer are removed after
                                         ' every install attempt, whether it succeeded or not.
                                         System.IO.Directory.Delete(tempDownloadFolder, True)
                                         Dim err As String = installer.StandardError.ReadToEnd()
                                         installer.Dispose()
                                         InvokeClose(err)
                                     End Sub
        installer.Start()
    End Sub

    ''' <summary>
    ''' The warning is modal, so on failure the form closes only after the user dismisses it;
    ''' BeginInvoke defers Close until the current handler has returned.
    ''' </summary>
    Private Sub InvokeClose(message As String)
        If Not Succeeded Then
            Dim warning = New DownloaderWarning(message)
            warning.ShowDialog(Owner)
        End If
        Me.BeginInvoke(New Action(Sub()
                                      Me.Close()
                                  End Sub))
    End Sub

End Class
End Namespace
