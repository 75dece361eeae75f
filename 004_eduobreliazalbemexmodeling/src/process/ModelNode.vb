' A process tree node bound to one AbstractModel. It listens for the model's state changes and
' re-evaluates itself on the tree's UI thread through updateStateSafely. The model comes from the
' caller, from the current case by name, or not at all with the text-only constructor; in that
' last case updateModelRef does nothing.
Imports System.Windows.Forms

Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.controller

Namespace process

' Model level process node
Public Class ModelNode
    Inherits ProcessNode
    Implements ModelStateListener
    Private isInstanceDisposed As Boolean = False

    Protected mModel As AbstractModel

    Private mInstanceIndex As Integer = 0

    Private Property setInstancesCurrentCount As Integer
        Get
            Return mInstancesCurrentCount
        End Get
        Set(value As Integer)
            mInstancesCurrentCount = value
        End Set
    End Property

    Public Sub New(ByVal txt As String)
        MyBase.New(txt)

        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1

    End Sub

    Public Sub New(ByVal modelName As String, ByVal nodeTxt As String)
        MyBase.New(nodeTxt)

        ' The lookup uses the case DataController holds at construction time. updateModelRef
        ' repeats the lookup for a later case.
        mModel = DataController.getCorrosionCase.getModel(modelName)
        mModel.registerListener(Me)

        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

    Public Sub New(ByRef m As AbstractModel, ByVal nodeTxt As String)
        MyBase.New(nodeTxt)

        mModel = m
        mModel.registerListener(Me)

        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

    Public Overridable Sub updateModelRef()
        If mModel IsNot Nothing Then
            ' Fetches the model of the same type again from the current case and registers with
            ' it, so the node follows a replaced model.
            mModel = DataController.getCorrosionCase.getModel(mModel.getModelType)
            mModel.registerListener(Me)
        End If
    End Sub

    Public Sub onModelStateChanged(sender As AbstractModel) Implements ModelStateListener.onModelStateChanged
        Me.updateStateSafely()
    End Sub

End Class
End Namespace
