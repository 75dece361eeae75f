' Hard-limit exception, a kind of InputException; each constructor passes its message and inner
' exception upward.
Namespace basemodel
<Serializable> _
Public Class OutOfHardLimitsException
    Inherits InputException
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
