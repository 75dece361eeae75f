' Records the executing assembly's name and version as the modeling version, and exposes shared
' folder text built from that assembly's file location, plus a title joined from two shared parts.
Namespace basemodel
<Serializable> _
Public Class ModelingVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion

    Private Shared mTitleName As String
    Private Shared mTitleSuffix As String
    Public Shared Property folder As String = " in " & System.Reflection.Assembly.GetExecutingAssembly().Location

    Public Sub New()
        MyBase.New()
        Name = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Sub
    Public Shared ReadOnly Property Title As String
        Get
            Return mTitleName + mTitleSuffix
        End Get
    End Property
    Public Shared Sub configureModes()

    End Sub

End Class
End Namespace
