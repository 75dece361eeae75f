' Tree node for the flow step, whose children depend on the case's flow-type parameter.
' buildSubProcs adds a completed Inputs child and then calls buildCalculationNode. That method
' adds a Calculate child bound to the flow model when the flow type is nonzero. When it is zero,
' the method instead marks this node complete and removes and unregisters that child.
' buildCalculationNode can be rerun, because it creates Calculate only when the field is empty and
' checks membership before adding. identifyNodeState copies the model's state onto this node and,
' for a nonzero flow type, sets Calculate's state from whether the model exists and has finished
' calculating.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.process
Imports edu.obrelia.zalbemex.modeling.observer

Namespace process
    Public Class FlowProcNode
        Inherits ModelNode

        Private mInputs As ModelNode
        Private mCalculate As ModelNode
        Sub New(ByVal modelName As String, ByVal nodeTxt As String)
            MyBase.New(modelName, nodeTxt)
        End Sub

        Public Overrides Sub buildSubProcs()
            mInputs = New ModelNode(mModel, "Inputs")
            mInputs.setState(ModelState.COMPLETE)

            Nodes.Add(mInputs)
            buildCalculationNode()

        End Sub

        Public Sub buildCalculationNode()
            ' A value of zero takes the removal branch; any nonzero value falls through to make
            ' sure the Calculate child exists.
            Dim flowType As Integer = DataController.getCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue
            If flowType <> 0 Then
            Else
                setState(ModelState.COMPLETE)
                If Nodes.Contains(mCalculate) Then
                    Nodes.Remove(mCalculate)
                End If
                If mModel IsNot Nothing Then
                    ' The dropped child is also taken off the model's listener list, so it stops
                    ' receiving model notifications.
                    mModel.removeListener(CType(mCalculate, IListener))
                End If
                mCalculate = Nothing
                Exit Sub
            End If

            ' The field was cleared on removal, so switching the flow type from zero back to
            ' nonzero builds a fresh node bound to the flow model.
            If mCalculate Is Nothing Then
                mCalculate = New CalculateNode(DataController.getCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL), "Calculate")
            End If
            ' The membership check keeps repeated calls from adding the same node twice.
            If Not Nodes.Contains(mCalculate) Then
                Nodes.Add(mCalculate)
            End If
        End Sub

        Public Overrides Sub updateModelRef()
            MyBase.updateModelRef()
            ' The Calculate child is absent while the flow type is zero, so it is refreshed only
            ' when present.
            If mCalculate IsNot Nothing Then
                mCalculate.updateModelRef()
            End If
        End Sub

        Public Overrides Function areAllPreProcsDone() As Boolean
            Dim flowType As Integer = DataController.getCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue
            ' With no flow type, prerequisites are reported as not done whatever the model says.
            If flowType = 0 Then
                Return False
            End If
            Return mModel.arePreprocsDone
        End Function

        Public Overrides Function areAllSubProcsDone() As Boolean
            Return mModel.areSubProcsDone()
        End Function

        Public Overrides Sub identifyNodeState()
            setState(mModel.CurrentState)

            Dim flowType As Integer = DataController.getCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue
            ' With flow type zero the Calculate child has already been removed, so only this
            ' node's own state is set.
            If flowType = 0 Then
                Exit Sub
            End If
            If mModel.CurrentState = ModelState.NOT_EXIST Then
                CType(mCalculate, ProcessNode).setState(ModelState.NOT_EXIST)
            Else
                If Not mModel.IsCalculationDone() Then
                    CType(mCalculate, ProcessNode).setState(ModelState.NEED_INPUT)
                Else
                    CType(mCalculate, ProcessNode).setState(ModelState.COMPLETE)
                End If
            End If


        End Sub

    End Class
End Namespace
