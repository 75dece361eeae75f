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
    <Serializable()> Partial Public MustInherit Class AbstractPipeline
        Inherits AbstractModel

        ''' <summary>
        ''' The parameter named MODEL_TYPE_PIPELINE hides the imported NameList constant of the same
        ''' name inside this constructor. The base constructor therefore gets whatever type string
        ''' the caller passes, not the NameList value.
        ''' </summary>
        Protected Sub New(ByVal cc As AggregateModel, ByVal MODEL_TYPE_PIPELINE As String)
            MyBase.New(cc, MODEL_TYPE_PIPELINE)
        End Sub

        ''' <summary>
        ''' Sets only the model type and leaves the owning aggregate unset.
        ''' </summary>
        Protected Sub New()
            ' The base parameterless constructor runs implicitly before this line, so any model
            ' type it sets is overwritten with the NameList pipeline constant.
            mModelType = NameList.MODEL_TYPE_PIPELINE
        End Sub

        ''' <summary>
        ''' Each axis has separate name and parameter hooks, overridden on their own. A subclass may
        ''' give a label without a parameter, or the reverse, so callers cannot infer one from the
        ''' other.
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

        ' Section API that PipeLine gives
        Public MustOverride Function getSectionTable() As Hashtable
        Public MustOverride Function getPlotSeries() As ArrayList
        Public MustOverride Function genSectionName() As String
        Public MustOverride Function getCurrentLength() As Double
        Public MustOverride Function getAllSections() As ParamGroup()
        Public MustOverride Sub changeSectionName(modelName As String, displayName As String)
        ''' <summary>
        ''' Sections are looked up by position here, but by name in setSelectedPipeSection and
        ''' getPipeSection.
        ''' </summary>
        Public MustOverride Function getSection(index As Integer) As linetopography.PipeSection
        ''' <summary>
        ''' With ByRef an override may reassign the caller's variable. Passing a property or
        ''' expression passes only a temporary copy, so such a change is lost.
        ''' </summary>
        Public MustOverride Function isLastSection(ByRef section As linetopography.PipeSection) As Boolean
        Public MustOverride Sub resetPipeLine()
        Public MustOverride Function getNextSection(ByRef section As linetopography.PipeSection) As linetopography.PipeSection
        Public MustOverride Sub removeAllSections()
        Public MustOverride Function getTotalPointCount() As Double
        Public MustOverride Sub copySection(selectedSec As linetopography.PipeSection)
        ''' <summary>
        ''' In Visual Basic an override must repeat the Optional default, so every implementation
        ''' keeps notify defaulting to True.
        ''' </summary>
        Public MustOverride Sub removeSection(p As linetopography.PipeSection, Optional notify As Boolean = True)
        Public MustOverride Sub updateState()
        Public MustOverride Sub setSelectedPipeSection(secName As String)
        Public MustOverride Function getSelectionPipeSection() As linetopography.PipeSection
        ''' <summary>
        ''' This returns a ParamGroup, while getSelectionPipeSection returns a PipeSection, so
        ''' callers may need a cast to use the result as a section.
        ''' </summary>
        Public MustOverride Function getPipeSection(secName As String) As ParamGroup
        Public MustOverride Sub addInsulationLayer()
        Public MustOverride Sub removeInsulationLayer()

    End Class

End Namespace
