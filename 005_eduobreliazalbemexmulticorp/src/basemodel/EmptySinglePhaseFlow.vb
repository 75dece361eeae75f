Namespace basemodel
    ''' <summary>
    ''' The class provides a placeholder for a pipeline flow. 
    ''' </summary>
    Public Class EmptySinglePhaseFlow

    End Class
End Namespace
