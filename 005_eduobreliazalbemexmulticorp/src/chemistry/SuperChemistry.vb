' Declares an abstract, serializable chemistry model base that adds nothing beyond passing its
' aggregate model to ChemistryModel's constructor.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace chemistry
    <Serializable()> _
    Public MustInherit Class SuperChemistry
        Inherits ChemistryModel

        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc)
        End Sub
    End Class
End Namespace
