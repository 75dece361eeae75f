Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace corrosion
    ''' <summary>
    ''' The parametric run (Simulation Type "Parametric Run").
    ''' </summary>
    <Serializable()> _
    Public Class BatchModel
        Inherits MultiPlexModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_BATCH_MODEL
        End Sub

    End Class
End Namespace
