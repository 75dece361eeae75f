' Root exception here: each other exception derives from it, directly or through InputException or
' CalculationException.
Namespace basemodel
<Serializable>
Public Class MulticorpException
    Inherits Exception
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
