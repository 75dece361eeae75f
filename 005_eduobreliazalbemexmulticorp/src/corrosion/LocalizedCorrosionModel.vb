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

    End Class
End Namespace
