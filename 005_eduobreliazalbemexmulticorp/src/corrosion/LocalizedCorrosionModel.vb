Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace corrosion
    ''' <summary>
    ''' Localized corrosion beside a single point run; it listens to the case's corrosion model.
    ''' </summary>
    <Serializable()> _
    Public Class LocalizedCorrosionModel
        Inherits CorrosionModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_LOCALIZED_CORROSION
        End Sub

        ''' <summary>
        ''' The case keeps it in its own slot, beside the corrosion model it listens to.
        ''' </summary>
        Public Overrides Function getModelType() As String
            Return NameList.MODEL_NAME_LOCALIZED_CORROSION
        End Function

        ''' <summary>
        ''' It follows the point run it listens to: done when that run is done.
        ''' </summary>
        Public Overrides Function wasSimulationSuccess() As Boolean
            Return mSimuState = SIMULATION_STATE.Done
        End Function

        ''' <summary>
        ''' It has no parameters or output options of its own to choose.
        ''' </summary>
        Public Overrides Function makeParameterState() As ModelState
            Return ModelState.IntermediateOK
        End Function

        Public Overrides Function makeOptionState() As ModelState
            Return ModelState.Success
        End Function

        ''' <summary>
        ''' The point run it belongs to offers the button.
        ''' </summary>
        Public Overrides Function useCreateCaseButton() As Boolean
            Return False
        End Function

    End Class
End Namespace
