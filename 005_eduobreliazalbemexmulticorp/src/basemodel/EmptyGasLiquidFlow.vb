Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace basemodel
Partial Public Class EmptyGasLiquidFlow
    Inherits FlowModel

    ''' <summary>
    ''' Only forwards cc to the FlowModel constructor.
    ''' </summary>
    Public Sub New(ByRef cc As AggregateModel)
        MyBase.New(cc)
    End Sub

    ''' <summary>
    ''' Always returns NaN, so any arithmetic using this factor also yields NaN.
    ''' </summary>
    Protected Overrides Function calcFeFluxFactor() As Double
        Return Double.NaN
    End Function

End Class
End Namespace
