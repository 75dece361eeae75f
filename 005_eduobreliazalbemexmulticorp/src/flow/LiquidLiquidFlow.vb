Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace flow
    ''' <summary>
    ''' Oil-water flow (Flow Type option 2).
    ''' </summary>
    <Serializable()> _
    Public Class LiquidLiquidFlow
        Inherits FlowModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_LIQUID_LIQUID_MODEL
        End Sub

    End Class
End Namespace
