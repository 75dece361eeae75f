Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.condensation

Namespace corrosion
    ''' <summary>
    ''' The single point run (Simulation Type "Point Model"), run by the corrosion engine.
    ''' </summary>
    <Serializable()> _
    Public Class MulticorpModel
        Inherits PointModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_MULTICORP
        End Sub

        ''' <summary>
        ''' At the top of the line (TLC) the engine gets the condensed water of the condensation model and
        ''' the mean of the gas and wall temperatures, as the case file gives them.
        ''' </summary>
        Public Overrides Function collectCompositionModel() As ChemistryModel
            If getCorrosionType() <> AbstractCase.CorrosionPosition.TOP_OF_LINE Then Return MyBase.collectCompositionModel()
            Return CType(mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION), AbstractCondensationModel).getComposition()
        End Function

        Public Overrides Function collectTemperature() As Double
            If getCorrosionType() <> AbstractCase.CorrosionPosition.TOP_OF_LINE Then Return MyBase.collectTemperature()
            Return (MyBase.collectTemperature() + mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION).getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue) / 2
        End Function

    End Class
End Namespace
