' Orders AbstractParameter objects by ascending DisplayOrder for non-generic sorts; any other
' element type fails the cast.
Imports System.Collections

Namespace param

Public Class ParameterDisplayOrderComparer
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return (CType(x, AbstractParameter).DisplayOrder.CompareTo(CType(y, AbstractParameter).DisplayOrder))
    End Function
End Class

End Namespace
