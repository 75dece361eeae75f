' Orders ParamGroup objects by ascending DisplayOrder for non-generic sorts; elements of any other
' type fail the cast.
Imports System.Collections
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace param

Public Class ParameterGroupDisplayOrderComparer
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return (CType(x, ParamGroup).DisplayOrder.CompareTo(CType(y, ParamGroup).DisplayOrder))
    End Function
End Class

End Namespace
