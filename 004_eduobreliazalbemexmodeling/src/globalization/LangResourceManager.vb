' Reports the name of the current thread's culture, such as "en-US", as the system language
' string.
Imports System.Globalization

Namespace globalization
<Serializable()>
Public Class LangResourceManager

    Private Shared locRm As System.Resources.ResourceManager

    Public Shared Function getSysLanguage() As String
        Dim lang As String = CultureInfo.CurrentCulture.Name
        Return lang
    End Function

End Class
End Namespace
