Imports System.Threading
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace basemodel
    Partial Public MustInherit Class MultiPlexModel
        ''' <summary>
        ''' Groups of the range parameters that can be varied, one per group of the case.
        ''' </summary>
        Protected mDoubleParamGroupList As New List(Of ParamGroup)
        Protected mNamesOfParamToWrap As List(Of String)
        ''' <summary>
        ''' The point model of the combination being run.
        ''' </summary>
        Protected mCurSinglePModel As PointModel
        <NonSerialized()> Protected thdRunSimu As Thread

        Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
            MyBase.New(cc, name)
        End Sub
    End Class
End Namespace
