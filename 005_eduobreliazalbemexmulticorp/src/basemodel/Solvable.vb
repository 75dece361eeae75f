Namespace basemodel
    ''' <summary>
    ''' An expression in one solving parameter, as Solver evaluates it.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class Solvable
        Public MustOverride Function getFunctionValue(ByVal x As Double, ByVal p() As Double, ByVal inputName As String) As Double
    End Class
End Namespace
