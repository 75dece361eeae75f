' Input-error exception under MulticorpException; each constructor passes its message and inner
' exception to the base.
Namespace basemodel
<Serializable> _
Public Class InputException
    Inherits MulticorpException
    Public Sub New()

    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
End Namespace
