' Tree node for the pipeline model, with Add Section, Inputs and Calculate children gated in
' sequence. identifyNodeState copies the model's state and then cascades it. A missing model makes
' both Section and Calculate not exist. Incomplete input leaves Section needing input and hides
' Calculate. Complete input marks Section complete and sets Calculate from whether the calculation
' is done.
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.process

Namespace process
    Public Class PipeLineProcNode
        Inherits ModelNode

        Private mInput As ProcessNode
        Private mSection As ProcessNode
        Private mCalculate As CalculateNode
        Sub New(ByVal modelName As String, ByVal nodeTxt As String)
            MyBase.New(nodeTxt)
            ' Binds to the named sub-model of the case and subscribes this node to its
            ' notifications.
            mModel = DataController.getCorrosionCase.getModel(modelName)
            mModel.registerListener(Me)
        End Sub

        Public Overrides Sub buildSubProcs()
            mSection = New ModelNode(mModel, "Add Section")
            mInput = New ModelNode(mModel, "Inputs")
            ' Inputs starts complete and is not changed later by identifyNodeState.
            mInput.setState(ModelState.COMPLETE)
            mCalculate = New CalculateNode(mModel, "Calculate")

            Nodes.Add(mSection)
            Nodes.Add(mInput)
            Nodes.Add(mCalculate)
            ' Run once at build time so the new children show states that match the model
            ' immediately.
            identifyNodeState()
        End Sub

        Public Overrides Sub identifyNodeState()
            setState(mModel.CurrentState)
            If mModel.CurrentState = ModelState.NOT_EXIST Then
                mSection.setState(ModelState.NOT_EXIST)
                mCalculate.setState(ModelState.NOT_EXIST)
            Else
                If Not mModel.IsImputComplete Then
                    mSection.setState(ModelState.NEED_INPUT)
                    mCalculate.setState(ModelState.NOT_EXIST)
                Else
                    mSection.setState(ModelState.COMPLETE)
                    If Not mModel.IsCalculationDone Then
                        mCalculate.setState(ModelState.NEED_INPUT)
                    Else
                        mCalculate.setState(ModelState.COMPLETE)
                    End If
                End If
            End If

        End Sub

    End Class
End Namespace
