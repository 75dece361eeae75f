Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace flow.singlephase
    ''' <summary>
    ''' Water flow (Flow Type option 1).
    ''' </summary>
    <Serializable()> _
    Public Class SinglePhaseFlow
        Inherits FlowModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_SINGLE_PHASE_FLOW
        End Sub

    End Class
End Namespace
