' Holds its own case table and derives each case ID from a case name followed by a fresh GUID.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace controller
Public Class MSession
    Private caseList As New Hashtable

    Public Sub addCase(caseName As String)
        Dim caseId = generateCaseID(caseName)

    End Sub

    Private Function generateCaseID(caseName As String) As String
        Dim caseId As String
        ' An empty name falls back to the "NewCase" prefix; a Nothing name throws here, since
        ' Length is read on it.
        If caseName.Length = 0 Then
            caseId = "NewCase" & Guid.NewGuid().ToString()
        Else
            caseId = caseName & Guid.NewGuid().ToString()
        End If

        Return caseId
    End Function
End Class
End Namespace
