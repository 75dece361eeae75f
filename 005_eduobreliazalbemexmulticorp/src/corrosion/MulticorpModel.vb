Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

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

    End Class
End Namespace
