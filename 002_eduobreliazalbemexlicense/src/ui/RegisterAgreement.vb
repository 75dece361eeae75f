Namespace ui
Public Class RegisterAgreement
    Inherits Form

    Public Sub New()
        Text = "Terms & Conditions and Privacy Policy"
        ' Fills the whole form with a read-only, vertically scrolling box that holds the agreement
        ' text from the project resources.
        Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Text = My.Resources.freecorp_eula})
    End Sub
End Class
End Namespace
