Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel

Imports edu.obrelia.zalbemex.modeling.globalresources.NameList
Imports edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
Imports edu.obrelia.zalbemex.modeling.basemodel.AggregateModel
Imports edu.obrelia.zalbemex.modeling.basemodel.Queller
Imports System.Math

Namespace basemodel


    ''' <summary>
    ''' Every plot hook returns Nothing unless overridden, so callers must handle a missing name,
    ''' parameter or title.
    ''' </summary>
    <Serializable()> Public MustInherit Class AbstractPipeline
        Inherits AbstractModel

        Protected Sub New(ByVal cc As AggregateModel, ByVal MODEL_TYPE_PIPELINE As String)
            MyBase.New(cc, MODEL_TYPE_PIPELINE)
        End Sub

        ''' <summary>
        ''' Calls the base parameterless constructor implicitly and sets no owning case.
        ''' </summary>
        Protected Sub New()

        End Sub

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
