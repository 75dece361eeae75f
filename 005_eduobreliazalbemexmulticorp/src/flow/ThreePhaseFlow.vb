Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace flow
    ''' <summary>
    ''' Gas-oil-water flow (Flow Type option 4).
    ''' </summary>
    <Serializable()> _
    Public Class ThreePhaseFlow
        Inherits FlowModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_THREE_PHASE_FLOW
        End Sub

    End Class
End Namespace
