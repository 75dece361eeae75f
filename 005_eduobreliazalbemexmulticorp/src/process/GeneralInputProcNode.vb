' Tree node for the general inputs of the corrosion case, offering three selection children for
' corrosion type, flow type and simulation type. The constructor binds the node directly to the
' case object and registers it as a listener; the modelName argument is not used. buildSubProcs
' creates one ParamNode per parameter and marks it complete when the parameter's integer value is
' nonzero, or only existing when it is zero. The update…Text methods use that integer as an index
' into the matching option labels and show the chosen label. If the label is the to-select marker,
' they restore the node's default caption instead.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.process

Namespace process
    Public Class GeneralInputProcNode
        Inherits ModelNode

        Private mSelectFlowType As ProcessNode
        Private mSelectFlowDefaultText As String = "Select Flow"

        Private mSelectCorrosionType As ProcessNode
        Private mSelectCorrosionDefaultText As String = "Select Corrosion"

        Private mSelectSimulationType As ProcessNode
        Private mSelectSimulationDefaultText As String = "Select Simulation"

        Sub New(ByVal modelName As String, ByVal nodeTxt As String)
            MyBase.New(nodeTxt)
            mDefaultText = nodeTxt
            mModel = DataController.getCorrosionCase
            mModel.registerListener(CType(Me, IListener))
        End Sub

        Public Overrides Sub buildSubProcs()
            ' This node starts as EXIST; identifyNodeState later replaces that with the case's
            ' current state.
            setState(ModelState.EXIST)
            mSelectFlowType = New ParamNode(mModel.getParameter(NameList.FLOW_TYPE), mSelectFlowDefaultText, Nothing)
            If mModel.getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0 Then
                mSelectFlowType.setState(ModelState.COMPLETE)
            Else
                mSelectFlowType.setState(ModelState.EXIST)
            End If

            mSelectCorrosionType = New ParamNode(mModel.getParameter(NameList.CORROSION_TYPE), mSelectCorrosionDefaultText, Nothing)
            If mModel.getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 0 Then
                mSelectCorrosionType.setState(ModelState.COMPLETE)
            Else
                mSelectCorrosionType.setState(ModelState.EXIST)
            End If

            mSelectSimulationType = New ParamNode(mModel.getParameter(NameList.SIMU_TYPE), mSelectSimulationDefaultText, Nothing)
            If mModel.getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0 Then
                mSelectSimulationType.setState(ModelState.COMPLETE)
            Else
                mSelectSimulationType.setState(ModelState.EXIST)

            End If


            ' Nodes receives corrosion, then flow, then simulation, an order that differs from the
            ' order of creation above.
            Nodes.Add(mSelectCorrosionType)
            Nodes.Add(mSelectFlowType)
            Nodes.Add(mSelectSimulationType)
        End Sub

        Public Overrides Function areAllSubProcsDone() As Boolean
            Return mModel.areSubProcsDone()
        End Function

        Public Overrides Function areAllPreProcsDone() As Boolean
            Return mModel.arePreprocsDone
        End Function

        Public Overrides Sub identifyNodeState()
            setState(mModel.CurrentState)
        End Sub


        Public Sub updateCorrosionTypeText()
            ' The stored integer indexes the option labels; for example, a value of 2 selects the
            ' third entry of CORROSION_TYPE_OPTIONS.
            updateNodeText(mSelectCorrosionType, NameList.CORROSION_TYPE_OPTIONS(mModel.getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getIntegerValue))
        End Sub
        Public Sub updateFlowTypeText()
            updateNodeText(mSelectFlowType, NameList.FLOW_TYPE_OPTIONS(mModel.getCorrosionCase().getParameter(NameList.FLOW_TYPE).getIntegerValue))
        End Sub
        Public Sub updateSimulationTypeText()
            updateNodeText(mSelectSimulationType, NameList.SIMU_TYPE_OPTIONS(mModel.getCorrosionCase().getParameter(NameList.SIMU_TYPE).getIntegerValue))
        End Sub
        Private Sub updateNodeText(ByVal node As ProcessNode, ByVal txt As String)

            ' A label equal to TO_SELECT means no real option is chosen, so the node falls back to
            ' its default caption rather than showing that label.
            If txt <> NameList.TO_SELECT Then
                node.Text = txt
            Else
                node.resetTextToDefault()
            End If
        End Sub

    End Class
End Namespace
