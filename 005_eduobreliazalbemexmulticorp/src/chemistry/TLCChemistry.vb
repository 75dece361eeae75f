Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace chemistry
    ''' <summary>
    ''' This class contains data and methods to describe the chemistry and composition of the coal constituent without processes like vaporization and condensation coupled.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class TLCChemistry
        Inherits ChemistryModel

        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc)
        End Sub

        ''' <summary>
        ''' NaN spreads through any arithmetic, so callers must test Double.IsNaN before using this
        ''' constant.
        ''' </summary>
        Public Overrides Function getK_CO2_ca() As Double
            Return Double.NaN
        End Function
        ''' <summary>
        ''' The parent argument is ignored; the clone is built on this model's own corrosion case
        ''' and copies no field values.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Return New TLCChemistry(getCorrosionCase())
        End Function
    End Class
End Namespace
