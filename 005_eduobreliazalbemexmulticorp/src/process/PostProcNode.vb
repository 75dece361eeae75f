' Tree node for result post-processing, driving three sequential children: Load, Select Data and
' Display. It listens for output-data-loaded and analysis-type-changed events, and both handlers
' have the model re-identify its state before refreshing the node states. identifyNodeState reads
' the load, selection and display states from the result model and cascades them, so a step whose
' predecessor still needs input is shown as not existing. The bound model is reached as a
' CorrosionResult through resultModel.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel.AbstractModel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.process
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.postprocessing.CorrosionResult

Namespace process
    Public Class PostProcNode
        Inherits ModelNode
        Implements OutputResultListener, AnalysisTypeListener

        Private mLoad As ProcessNode
        Private mSelectParameters As ProcessNode
        Private mDisplayGraph As ProcessNode

        Sub New(ByVal modelName As String, ByVal nodeTxt As String)
            MyBase.New(modelName, nodeTxt)
        End Sub
        Public ReadOnly Property resultModel() As CorrosionResult
            Get
                ' The bound model must be a CorrosionResult; any other type makes CType throw
                ' InvalidCastException.
                Dim rm As CorrosionResult = CType(mModel, CorrosionResult)
                Return rm
            End Get
        End Property
        Public Overrides Sub buildSubProcs()
            mLoad = New ProcessNode("Load")
            mSelectParameters = New ProcessNode("Select Data")
            mDisplayGraph = New ProcessNode("Display")

            Nodes.Add(mLoad)
            Nodes.Add(mSelectParameters)
            Nodes.Add(mDisplayGraph)
            ' Refreshes immediately so the fresh children reflect the current load state.
            identifyNodeState()
        End Sub

        Public Sub onOutputDataLoaded() Implements OutputResultListener.onOutputDataLoaded
            ' The model recomputes first so that identifyNodeState reads up-to-date step states.
            mModel.identifyState()
            identifyNodeState()
        End Sub

        Public Sub onAnalysisTypeChanged() Implements AnalysisTypeListener.onAnalysisTypeChanged
            mModel.identifyState()
            identifyNodeState()
        End Sub

        Public Overrides Sub identifyNodeState()
            setState(mModel.CurrentState)
            ' All three step states are read before branching, even when a later branch does not
            ' use them.
            Dim loadState As ModelState = resultModel.getLoadState()
            Dim selectionState As ModelState = resultModel.getParameterSelectionState
            Dim displayState As ModelState = resultModel.getDisplayState()

            If mModel.CurrentState = ModelState.NOT_EXIST Then
                mLoad.setState(ModelState.NOT_EXIST)
                mSelectParameters.setState(ModelState.NOT_EXIST)
                mDisplayGraph.setState(ModelState.NOT_EXIST)
            Else
                mLoad.setState(loadState)
                ' Example: loaded data with selection still needing input gives Load its load
                ' state, Select Data NEED_INPUT and Display NOT_EXIST.
                If loadState = ModelState.NEED_INPUT Then
                    mSelectParameters.setState(ModelState.NOT_EXIST)
                    mDisplayGraph.setState(ModelState.NOT_EXIST)
                Else
                    mSelectParameters.setState(selectionState)
                    If selectionState = ModelState.NEED_INPUT Then
                        mDisplayGraph.setState(ModelState.NOT_EXIST)
                    Else
                        mDisplayGraph.setState(displayState)
                    End If
                End If
            End If

            mModel.identifyState()
        End Sub


        Public Overrides Function areAllPreProcsDone() As Boolean
            Return mModel.arePreprocsDone()
        End Function

        Public Overrides Function areAllSubProcsDone() As Boolean
            Return mModel.areSubProcsDone()
        End Function


    End Class
End Namespace
