Imports Microsoft.Office.Interop
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.util.randomNumber

Namespace param

''' <summary>
''' Varying parameter whose values are drawn from a Distribution.
''' </summary>
Public Class RandomParameter
    Inherits VaryingParameter

    ''' <summary>
    ''' Set by the three-argument constructor or by setParaDistribution, whichever runs last; each
    ''' assignment replaces the previous distribution.
    ''' </summary>
    Private mRandomNumberGenerator As Distribution

    ''' <summary>
    ''' The distribution stays Nothing until setParaDistribution is called.
    ''' </summary>
    Public Sub New(ByRef user As AbstractModel, ByVal para As AbstractParameter)
        MyBase.New(user, para)
    End Sub

    ''' <summary>
    ''' Runs the same base setup as the two-argument constructor, then stores the given
    ''' distribution, so no later setParaDistribution call is needed.
    ''' </summary>
    Public Sub New(ByRef user As AbstractModel, ByVal para As AbstractParameter, ByVal paraDistribution As Distribution)
        MyBase.New(user, para)
        mRandomNumberGenerator = paraDistribution
    End Sub

    ''' <summary>
    ''' Passing Nothing returns the field to its unset state.
    ''' </summary>
    Public Sub setParaDistribution(ByVal paraDistribution As Distribution)
        mRandomNumberGenerator = paraDistribution
    End Sub

    ''' <summary>
    ''' The empty override means calling this on a RandomParameter performs no range check.
    ''' </summary>
    Public Overrides Sub ValidateRange()

    End Sub

    Public Overrides Sub writeInExcel(sheet As Excel.Worksheet, row As Integer, column As Integer)

    End Sub

    ''' <summary>
    ''' The result is Nothing whatever model is passed.
    ''' </summary>
    Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        Return Nothing
    End Function

End Class

End Namespace
