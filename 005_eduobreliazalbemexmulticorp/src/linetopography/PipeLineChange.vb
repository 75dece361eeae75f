Imports edu.obrelia.zalbemex.modeling.observer

Namespace linetopography
    ''' <summary>
    ''' What happened to the section list of a pipeline.
    ''' </summary>
    Public Enum PipeLineChange
        Clear
        Add
        Refresh
        Remove
    End Enum

    ''' <summary>
    ''' Notified by PipeLine when a section is added, removed or refreshed, or all are cleared.
    ''' </summary>
    Public Interface PipeLineChangeListener
        Inherits IListener
        Sub onPipeSectionChanged(ByVal p As PipeSection, ByVal change As PipeLineChange)
    End Interface

    Partial Public Class PipeLine
        ''' <summary>
        ''' The section selected in the editor; Nothing when none is.
        ''' </summary>
        Private mSelectedSection As PipeSection
    End Class
End Namespace
