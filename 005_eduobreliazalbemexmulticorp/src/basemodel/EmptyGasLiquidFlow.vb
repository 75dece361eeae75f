Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace basemodel
Partial Public Class EmptyGasLiquidFlow
    Inherits FlowModel


    Public Overrides Function IsLogScale() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' NaN rather than zero, so results from this placeholder flow cannot pass as real values.
    ''' </summary>
    Overrides Function calcPressureDrop() As Double
        Return Double.NaN
    End Function

    Protected Overrides Function calcFeFluxFactor() As Double
        Return Double.NaN
    End Function


    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim pc As AbstractCase = getCorrosionCase()
        Return New EmptyGasLiquidFlow(pc)
    End Function
End Class
End Namespace
