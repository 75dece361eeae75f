Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
<Serializable()> Public MustInherit Class AbstractPipeline
    Inherits AbstractModel

    Protected Sub New(ByVal cc As AggregateModel, ByVal MODEL_TYPE_PIPELINE As String)
        MyBase.New(cc, MODEL_TYPE_PIPELINE)
    End Sub

    ''' <summary>
    ''' Sets only the model type and leaves the owning aggregate unset.
    ''' </summary>
    Protected Sub New()
        mModelType = NameList.MODEL_TYPE_PIPELINE
    End Sub

    ''' <summary>
    ''' All plot hooks return Nothing by default, so a pipeline with no override supplies no axis
    ''' names, axis parameters or title.
    ''' </summary>
    Public Overridable Function getPlotXAxisName() As String
        Return Nothing
    End Function

    Public Overridable Function getPlotYAxisName() As String
        Return Nothing
    End Function

    Public Overridable Function getPlotXAxisParam() As AbstractParameter
        Return Nothing
    End Function

    Public Overridable Function getPlotYAxisParam() As AbstractParameter
        Return Nothing
    End Function

    Public Overridable Function getPlotTitle() As String
        Return Nothing
    End Function

End Class
End Namespace
