Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
Partial Public Class EmptyComposition
    Inherits ChemistryModel

    ''' <summary>
    ''' Forwards the AggregateModel reference to the ChemistryModel constructor, with no further
    ''' setup in this constructor.
    ''' </summary>
    Public Sub New(ByRef cc As AggregateModel)
        MyBase.New(cc)
    End Sub

End Class
End Namespace
