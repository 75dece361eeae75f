' Tree node for the corrosion simulation, with Parameters, Output Options, Inputs and Run
' children. It listens for simulation-state changes and varying-parameter selection changes, and
' each of these ends in identifyNodeState refreshing the children. Simulation-state callbacks
' arriving on a thread other than the tree's own are re-dispatched onto the TreeView thread. Only
' there is the node marked with the matching simulation state. Run appears only when neither the
' parameter state nor the output-option state needs input; it then takes the model's simulation
' state.
Imports edu.obrelia.zalbemex.modeling.process
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel.CorrosionModel
Imports edu.obrelia.zalbemex.multicorp.basemodel.CorrosionModel.SIMULATION_STATE

Namespace process
    Public Class SimulationProcNode
        Inherits ModelNode
        Implements edu.obrelia.zalbemex.modeling.observer.SimulationStateListener, edu.obrelia.zalbemex.modeling.observer.VaryingParameterSelectionListener


        Dim mSetSimulationDura As ProcessNode
        Dim mSetParameters As ProcessNode
        Dim mSetOutput As ProcessNode
        Dim mSetInput As ProcessNode
        Dim mRunSimulation As ProcessNode
        Dim mSimulate As ProcessNode

        Sub New(ByVal modelName As String, ByVal nodeTxt As String)
            MyBase.New(modelName, nodeTxt)
        End Sub

        Public ReadOnly Property simModel() As CorrosionModel
            Get
                ' Gives the bound model typed as CorrosionModel for the simulation-specific calls
                ' below.
                Return mModel
            End Get
        End Property

        Public Overrides Sub buildSubProcs()
            mSetParameters = New ProcessNode("Parameters")
            mSetOutput = New ProcessNode("Output Options")
            mSetInput = New ProcessNode("Inputs")
            ' Inputs starts complete and identifyNodeState never changes it.
            mSetInput.setState(ModelState.COMPLETE)
            mRunSimulation = New ProcessNode("Run")

            Nodes.Add(mSetParameters)
            Nodes.Add(mSetOutput)
            Nodes.Add(mSetInput)
            Nodes.Add(mRunSimulation)
        End Sub

        ''' <summary>
        ''' Delegate shaped like onSimulationStateChange so that the method can be passed to
        ''' Control.Invoke.
        ''' </summary>
        Private Delegate Sub setSimulationStateSafely()
        Public Sub onSimulationStateChange() Implements edu.obrelia.zalbemex.modeling.observer.SimulationStateListener.onSimulationStateChange
            ' Tree controls may only be touched on their owning thread. From another thread the
            ' same method is run synchronously through Invoke, and this call does nothing more.
            If Me.TreeView.InvokeRequired Then
                Me.TreeView.Invoke(New setSimulationStateSafely(AddressOf onSimulationStateChange))
            Else
                ' A simulation state with no matching Case skips marking but still reaches
                ' identifyNodeState.
                Select Case CType(mModel, CorrosionModel).SimulationState
                    Case CorrosionModel.SIMULATION_STATE.Running
                        markState(ModelState.SIMULATION_RUNNING)
                    Case CorrosionModel.SIMULATION_STATE.Paused
                        markState(ModelState.SIMULATION_PAUSED)
                    Case CorrosionModel.SIMULATION_STATE.Stopped
                        markState(ModelState.SIMULATION_STOPPED)
                    Case CorrosionModel.SIMULATION_STATE.Finished
                        markState(ModelState.SIMULATION_FINISHED)
                End Select
                identifyNodeState()
            End If
        End Sub

        Public Sub onVaryingParameterSelectionChanged() Implements edu.obrelia.zalbemex.modeling.observer.VaryingParameterSelectionListener.onVaryingParameterSelectionChanged
            identifyNodeState()
        End Sub

        Public Overrides Sub identifyNodeState()
            setState(mModel.CurrentState)
            Dim parameterState = simModel.makeParameterState()
            Dim outputOptionState = simModel.makeOptionState()
            ' Parameter and output-option states are set on every refresh, including when the
            ' model does not exist.
            mSetParameters.setState(parameterState)
            mSetOutput.setState(outputOptionState)

            If mModel.CurrentState = ModelState.NOT_EXIST Then
                mRunSimulation.setState(mModel.CurrentState)
            Else
                ' Example: complete parameters with output options needing input gives Run
                ' NOT_EXIST. Both complete gives Run the model's simulation state.
                If outputOptionState = ModelState.NEED_INPUT Or parameterState = ModelState.NEED_INPUT Then
                    mRunSimulation.setState(ModelState.NOT_EXIST)
                Else
                    ' Run's state is the numeric value of the model's SimulationState, passed
                    ' straight into setState.
                    mRunSimulation.setState(CInt(simModel.SimulationState))
                End If
            End If

        End Sub
    End Class
End Namespace
