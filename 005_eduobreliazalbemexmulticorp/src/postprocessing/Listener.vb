' Declares two observer callbacks, one raised when output data has loaded and one when the
' analysis type changes.
Imports edu.obrelia.zalbemex.modeling.observer

Namespace postprocessing
    Public Interface OutputResultListener
        Inherits IListener
        Sub onOutputDataLoaded()

    End Interface

    Public Interface AnalysisTypeListener
        Inherits IListener
        Sub onAnalysisTypeChanged()
    End Interface

End Namespace
