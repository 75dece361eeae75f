Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
Partial Public Class EmptyComposition
    Inherits ChemistryModel

    ''' <summary>
    ''' Both gas contents are registered as depending on total pressure. This empty composition adds
    ''' no other parameter links.
    ''' </summary>
    Public Overrides Sub setupParamsDependency()
        CType(getParameter(NameList.CO2_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
        CType(getParameter(NameList.H2S_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
    End Sub

    ''' <summary>
    ''' NaN rather than zero, so any arithmetic that uses this rate constant also gives NaN instead
    ''' of a plausible number.
    ''' </summary>
    Public Overrides Function getK_CO2_ca() As Double
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Returns a fresh instance bound to the same case. The parent argument is not read, and
    ''' nothing is copied from this instance.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim pc As AbstractCase = getCorrosionCase()
        Return New EmptyComposition(pc)
    End Function
End Class
End Namespace
