Namespace ui
Public Class DownloaderWarning
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the error text from the downloader; it is shown only when the user clicks MessageLink.
    ''' </summary>
    Private message As String

    Public Sub New(message As String)
        InitializeComponent()
        Me.message = message
        DownloadLink.Text = "Download FREECORP™ Update File"
    End Sub

    Private Sub DownloadLink_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles DownloadLink.LinkClicked
        DownloadLink.LinkVisited = True
        ' Hands the installer address to the shell, which opens it in the default handler so the
        ' user can fetch the file manually.
        System.Diagnostics.Process.Start("http://downloads.freecorp.example/software/freecorp/Release/FreecorpInstaller.msi?raw=1")
    End Sub

    Private Sub MessageLink_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles MessageLink.LinkClicked
        ' Shows the stored error text, which may be empty when msiexec wrote nothing to standard
        ' error.
        MessageBox.Show(message)
    End Sub
End Class
End Namespace
