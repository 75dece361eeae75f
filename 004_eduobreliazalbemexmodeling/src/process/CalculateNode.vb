' A process tree node that shows one model's calculation progress. It registers with the model and
' maps the model's state to LOCKED when CurrentState is 0, to IN_PROGRESS until IsCalculationDone,
' and to DONE after that.
Imports System.Windows.Forms

Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.controller

Namespace process

Public Class CalculateNode
    Inherits ModelNode
    Private isInstanceDisposed As Boolean = False

    Private mInstanceIndex As Integer = 0

    Private Property setInstancesCurrentCount As Integer
        Get
            Return mInstancesCurrentCount
        End Get
        Set(value As Integer)
            mInstancesCurrentCount = value
        End Set
    End Property

    Public Sub New(ByRef m As AbstractModel, ByVal nodeTxt As String)
        MyBase.New(nodeTxt)
        mModel = m
        mModel.registerListener(Me)

        ' The base constructors count too, so one CalculateNode raises mInstancesAbsoluteCount by
        ' three: once in ProcessNode, once in ModelNode and once here.
        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

    Public Overrides Sub identifyNodeState()
        If mModel.CurrentState = 0 Then
            setState(ProcessState.LOCKED)
        Else
            If Not mModel.IsCalculationDone Then
                setState(ProcessState.IN_PROGRESS)
            Else
                setState(ProcessState.DONE)
            End If
        End If
    End Sub

End Class
End Namespace
