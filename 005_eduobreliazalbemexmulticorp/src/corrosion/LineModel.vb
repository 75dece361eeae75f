Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace corrosion
    ''' <summary>
    ''' The run along the pipeline (Simulation Type "Line Run").
    ''' </summary>
    <Serializable()> _
    Public Class LineModel
        Inherits MultiPlexModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_LINE_MODEL
        End Sub

    End Class
End Namespace
