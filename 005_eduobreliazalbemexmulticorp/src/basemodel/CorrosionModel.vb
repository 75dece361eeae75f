' Base class for corrosion simulation models. It keeps a simulation state in mSimuState next to
' the general model state mState, and it reports changes to listeners chosen by interface type. A
' run begins in starSimulation, which clears listener data, saves the corrosion case and calls the
' overridable prepareSimulation. Pause, continue, stop, abort and simulationFihished then move
' mSimuState between SIMULATION_STATE values. identifyState derives mState from whether the case's
' prerequisite models are done, whether corrosion is possible, and mSimuState; parameter changes
' re-run it once registerModelToParams has subscribed the model. Many hooks here are empty or
' return fixed values for subclasses to override.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
<Serializable()> Public MustInherit Class CorrosionModel
    Inherits AbstractModel
    Implements simulateBehavior
    Implements ParameterValueChangeListener

    ''' <summary>
    ''' A string defines list separator
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared listSeparator As String = ""

    Protected mIsResume As Boolean = False

    ''' <summary>
    ''' this parameter indicate the current state of the model, 
    ''' which is different from the state of a regular model
    ''' </summary>
    ''' <remarks></remarks>
    Protected mSimuState As Integer = CorrosionModel.SIMULATION_STATE.Reset
    ''' <summary>
    ''' Kept in the Integer field mSimuState, so comparisons use the underlying values, Reset = 0
    ''' through Pause = 4. Running, Paused, Stopped and Finished name the same values.
    ''' </summary>
    Public Enum SIMULATION_STATE
        Reset
        Ready
        Done
        [Resume]
        Pause
        Running = [Resume]
        Paused = Pause
        Stopped = Reset
        Finished = Done
    End Enum

    ''' <summary>
    ''' SIMU_TYPE option index of the run types.
    ''' </summary>
    Public Enum SimulationModelType
        Single_run = 1
    End Enum

    ''' <summary>
    ''' data retrieving period (every ? timesteps) during the simulation
    ''' </summary>
    ''' <remarks></remarks>
    Protected mDataRetriveInterval As Integer = 10

    ''' <summary>
    ''' curve updating period (every ? timesteps) during the simulation
    ''' </summary>
    ''' <remarks></remarks>
    Protected mCurveUpdateInterval As Integer = 50

    ''' <summary>
    ''' Only sets the model name; unlike the two-argument overload, it does not call
    ''' setCorrosionCase.
    ''' </summary>
    Sub New()
        MyBase.New()
        mModelName = NameList.MODEL_NAME_CORROSION_MODEL
    End Sub

    Sub New(ByRef cc As AggregateModel)
        MyBase.New(cc, NameList.MODEL_NAME_CORROSION_MODEL)
    End Sub

    ''' <summary>
    ''' Of the three constructors, only this one calls setCorrosionCase with the aggregate it also
    ''' passes to the base.
    ''' </summary>
    Sub New(ByRef cc As AggregateModel, ByVal name As String)
        MyBase.New(cc, name)
        setCorrosionCase(cc)
    End Sub

    Public Overrides Function getModelType() As String
        Return NameList.MODEL_TYPE_CORROSION_MODEL
    End Function

    ''' <summary>
    ''' Declared without a type, so it returns the Integer mSimuState boxed as Object.
    ''' </summary>
    Public ReadOnly Property SimulationState()
        Get
            Return mSimuState
        End Get
    End Property
    Public Overridable Sub generateCaseFile(ByVal fileName As String)
    End Sub

    Public Overridable Sub setData()
    End Sub

    Public Overridable Sub buildOutputOptions()
    End Sub

    Public Overridable Function collectDataForCorrSim() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Nothing to prepare in the base; the point model hands its data to the engine here.
    ''' </summary>
    Public Overridable Function prepareSimulation() As Boolean Implements simulateBehavior.prepareSimulation
        Return True
    End Function

    Public MustOverride Function wasSimulationSuccess() As Boolean
    Public MustOverride Function makeParameterState() As AbstractModel.ModelState
    Public MustOverride Function makeOptionState() As AbstractModel.ModelState
    Public MustOverride Function useCreateCaseButton() As Boolean

    Public Overridable Sub makeOutputOptionList()
    End Sub

    Public Overridable Function useOutputButton() As Boolean
        Return False
    End Function

    Public Overridable Function useSelectParamButton() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns False when the case's corrosion type string equals TLC_CORROSION. Otherwise it
    ''' returns True only when this instance is a PointModel.
    ''' </summary>
    Public Function isLocalizedCorrosionPossible() As Boolean
        If getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then
            Return False
        End If
        If Not TypeOf Me Is PointModel Then
            Return False
        End If
        Return True
    End Function

    Public Overridable Sub clearData()
    End Sub

    Public Overridable Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Used when the state must change and SimulationStateListeners must hear of it. The general
    ''' STATE and the other listener kinds are left alone.
    ''' </summary>
    Public Overridable Sub changeSimulationState(ByVal s As SIMULATION_STATE)
        mSimuState = s
        notifySimulationStateListeners()
    End Sub

    ''' <summary>
    ''' Looks up the LANGUAGE setting as an index into LANGUAGE_OPTIONS and builds a CultureInfo
    ''' from that name. It then stores the culture's list separator in the shared field, so the last
    ''' model to run sets it for every instance.
    ''' </summary>
    Public Overridable Sub simulate()
        Dim contextIndex As Integer = DataController.getSettingValueByName(NameList.LANGUAGE)
        Dim tLanguage As String = NameList.LANGUAGE_OPTIONS(contextIndex)
        Dim cultureInformation As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(tLanguage)
        listSeparator = cultureInformation.TextInfo.ListSeparator
    End Sub

    Public Overridable Function getSimulationTime() As Double
        Return 0
    End Function

    Public Overridable Function getCorrosionRate() As Double
        Return 0
    End Function

    Public Overridable Sub starSimulation() Implements simulateBehavior.starSimulation
        ' Order matters: listeners clear old data and the case is saved before prepareSimulation
        ' runs. Exceptions are logged and rethrown, and this method does not change
        ' mSimuState.
        Try
            'To clear the existing data
            notifySimuDataListenerToClear()
            'To save the corrosion case before simulation starts 
            mCorrosionCase.save(True, False, "")
            ' A False result ends the start quietly: there is no trace line and no exception, and
            ' mSimuState keeps whatever value it had.
            If Not Me.prepareSimulation() Then
                Return
            End If
            Trace.WriteLine("Simulation is started.", TraceEventType.Start.ToString)
        Catch ex As Exception
            ' Traced and then rethrown as-is, so the caller still receives the original exception
            ' after the failure is logged.
            Trace.WriteLine("Error occurs when starting simulation because of " & ex.Message & vbCrLf & ex.Source, TraceEventType.Information.ToString)
            Throw
        End Try
    End Sub

    Public Overridable Sub continueSimulation() Implements simulateBehavior.continueSimulation
        ' Resume has the same value as Running, so identifyState maps this to STATE.Resume.
        mSimuState = SIMULATION_STATE.Resume
        notifySimulationStateListeners()
    End Sub

    Public Overridable Sub pauseSimulation() Implements simulateBehavior.pauseSimulation
        mSimuState = SIMULATION_STATE.Pause
        notifySimulationStateListeners()
    End Sub
    ''' <summary>
    ''' Sets Reset directly and notifies no listener, unlike stopSimulation, which sends the same
    ''' state through three notifications.
    ''' </summary>
    Public Overridable Sub abortSimulation() Implements simulateBehavior.abortSimulation
        mSimuState = SIMULATION_STATE.Reset
    End Sub

    Public Overridable Sub stopSimulation() Implements simulateBehavior.stopSimulation
        Trace.WriteLine("Simulation is stopping...", TraceEventType.Warning.ToString)
        mSimuState = SIMULATION_STATE.Reset
        ' notifyListeners ignores its message and only calls onSimulationFinished, so
        ' SimulationDoneListeners hear about a stop as well as a finish.
        notifyListeners("")
        notifySimulationStateListeners()
        notifyStateListeners()
    End Sub

    ''' <summary>
    ''' State fields are updated before any listener is called, so listeners read Done and
    ''' Evaluated. wasSimulationSuccess only chooses the trace message and does not affect the
    ''' states set here.
    ''' </summary>
    Public Overridable Sub simulationFihished() Implements simulateBehavior.simulationFihished
        mSimuState = SIMULATION_STATE.Done
        mState = AbstractModel.STATE.Evaluated
        notifyListeners("")
        notifyStateListeners()
        notifySimulationStateListeners()
        If Me.wasSimulationSuccess Then
            Trace.WriteLine("Simulation completed successfully.", TraceEventType.Information.ToString)
        Else
            Trace.WriteLine("Simulation ended unexpectedly!", TraceEventType.Error.ToString)
        End If
    End Sub

    ''' <summary>
    ''' tTotalHr is always 0, so hour_time is 0 and only the uninhibited terms count. ca becomes
    ''' corrosionRate * lifeTime / 8760 and overallCR equals corrosionRate. For example,
    ''' corrosionRate 2 with lifeTime 8760 gives ca 2, and 0.002 is stored as the allowance.
    ''' </summary>
    Public Sub updateCorrosionAllowance(ByVal corrosionRate As Double)
        Dim tTotalHr As Double = 0
        Dim hour_time As Double = tTotalHr * (365 * 24)

        getParameter(NameList.TIME_INHIBITOR_IS_ADDED).setValue(hour_time, True, True)
        Dim inhibitedCR As Double = getParameter(NameList.INHIBITED_CORROSION_RATE).getDoubleValue
        Dim mills As Double = 0
        Dim lifeTime As Double = getParameter(NameList.LIFE_TIME_OF_LINE).getDoubleValue
        Dim ca As Double = (inhibitedCR * tTotalHr * lifeTime / (24.0 * 365.0)) + (corrosionRate * (1 - tTotalHr) * lifeTime / (24.0 * 365.0))
        mills = ca / 1000 '// mm
        getParameter(NameList.CORROSION_ALLOWANCE).setValue(mills, True, True)
        Dim overallCR As Double = inhibitedCR * tTotalHr + corrosionRate * (1 - tTotalHr)
        getParameter(NameList.OVERALL_CORROSION_RATE).setValue(overallCR, True, True)
    End Sub

    Public Overridable Sub updateStatesWhenSimulation() Implements simulateBehavior.updateStatesWhenSimulation
    End Sub

    Protected Overridable Sub getSimulationDataCorrSim()
    End Sub

    Public Overridable Function getScatterPlot() As Util.Plot.ScatterPlot
        Return Nothing
    End Function

    ''' <summary>
    ''' Required before onParamValueChanged can fire, since the model becomes a listener only on the
    ''' parameters getAllParameters returns at the time of this call.
    ''' </summary>
    Public Sub registerModelToParams()
        For Each param As AbstractParameter In MyBase.getAllParameters
            param.registerListener(Me)
        Next
    End Sub

    ''' <summary>
    ''' Any change to a registered parameter re-derives mState and mSimuState and then notifies
    ''' state listeners, whichever parameter changed.
    ''' </summary>
    Public Sub onParamValueChanged(ByRef param As param.AbstractParameter) Implements observer.ParameterValueChangeListener.onParamValueChanged
        identifyState()
        notifyStateListeners()
    End Sub

    Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements observer.ParameterValueChangeListener.markOutOfSoftLimits
    End Sub

    ''' <summary>
    ''' Overrides the base broadcast: msg is unused, and only SimulationDoneListeners are called. A
    ''' Nothing list means there is no one to tell.
    ''' </summary>
    Public Overrides Sub notifyListeners(ByVal msg As String)
        If mModelListener Is Nothing Then
            Return
        End If
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationDoneListener Then
                DirectCast(listener, observer.SimulationDoneListener).onSimulationFinished()
            End If
        Next
    End Sub

    Public Overridable Sub notifySimulationStateListeners()
        If mModelListener Is Nothing Then
            Return
        End If
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationStateListener Then
                DirectCast(listener, observer.SimulationStateListener).onSimulationStateChange()
            End If
        Next
    End Sub

    Public Overridable Sub setOutputOptions(ByVal opts As List(Of String))
    End Sub

    ''' <summary>
    ''' Failures are caught and traced, not thrown. With the base getOutputOptions returning
    ''' Nothing, the call fails and only the failure message is logged, with no state update.
    ''' </summary>
    Public Overridable Sub selectOutputOption(ByVal optName As String)
        Try
            getOutputOptions().Selected(optName, True)
            identifyState()
            notifyStateListeners()
            Trace.WriteLine("Include " & optName & " into output", TraceEventType.Information.ToString)
        Catch ex As Exception
            Trace.WriteLine("Failed to include " & optName & " into output", TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors selectOutputOption with False: on success it recomputes state and notifies; on
    ''' failure it only traces.
    ''' </summary>
    Public Overridable Sub deselectOutputOption(ByVal optName As String)
        Try
            getOutputOptions().Selected(optName, False)
            identifyState()
            notifyStateListeners()
            Trace.WriteLine("Exclude " & optName & " from output", TraceEventType.Information.ToString)
        Catch ex As Exception
            Trace.WriteLine("Failed to exclude " & optName & " from output", TraceEventType.Error.ToString)
        End Try
    End Sub

    Public Overridable Function getOutputOptions() As param.ListParameter
        Return Nothing
    End Function

    Public Overridable Function getOutputOptionsAsString() As String
        Return getParameter(NameList.OUTPUT_OPTIONS).getStringValue
    End Function

    ''' <summary>
    ''' Returns True only when the case, the composition model and the flow model are all done, with
    ''' a nonzero flow type. A corrosion type of 0 fails at once. Type 1 needs no condensation
    ''' model, types 2 and 3 need it done, and any other value skips that check.
    ''' </summary>
    Public Overrides Function arePreprocsDone() As Boolean
        ' check if corrosion case is done
        If Not mCorrosionCase.IsDone Then
            Return False
        End If

        ' check composition
        If Not mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION).IsDone Then
            Return False
        End If

        ' check if phase done
        Select Case mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue
            Case 0
                Return False
            Case 1
            Case 2, 3
                If Not mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION).IsDone Then
                    Return False
                End If
        End Select

        ' check flow type
        If mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue = 0 Then
            Return False
        End If
        If Not mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL).IsDone Then
            Return False
        End If

        Return True
    End Function

    Public Overridable Function isCorrosionPossible(Optional ByVal showError As Boolean = True) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The sub-process counts as done only after simulationFihished or changeSimulationState has
    ''' set Done.
    ''' </summary>
    Public Overrides Function areSubProcsDone() As Boolean
        If mSimuState <> SIMULATION_STATE.Done Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hides the simulation time, current count and output choice list from the report.
    ''' </summary>
    Protected Overrides Sub selectReportParameters()
        getParameter(NameList.SIMU_TIME).ShowInReport = False
        getParameter(NameList.SIMU_COUNT_CURRENT).ShowInReport = False
        getParameter(NameList.OUTPUT_CHOICE_LIST).ShowInReport = False
    End Sub

    Public Overrides Sub resetModel()
        ' Sets Ready before the base reset runs, so the simulation state is already cleared while
        ' the base does its work.
        mSimuState = SIMULATION_STATE.Ready
        MyBase.resetModel()
    End Sub

    ''' <summary>
    ''' The prerequisite and possibility checks win over any simulation progress. For example, a
    ''' Done simulation whose composition model is no longer done becomes Reset with Ready, so its
    ''' results no longer count as evaluated. Reset and Ready both fall through to STATE.Ready.
    ''' </summary>
    Public Overrides Sub identifyState()
        If Not arePreprocsDone() Then
            mState = STATE.Reset
            mSimuState = SIMULATION_STATE.Ready
        Else
            If Not isCorrosionPossible() Then
                mState = STATE.Reset
                mSimuState = SIMULATION_STATE.Ready
            Else
                ' Done, Pause and Resume map one-to-one to Evaluated, Pause and Resume.
                Select Case mSimuState
                    Case SIMULATION_STATE.Done
                        mState = STATE.Evaluated
                        Return
                    Case SIMULATION_STATE.Pause
                        mState = STATE.Pause
                        Return
                    Case SIMULATION_STATE.Resume
                        mState = STATE.Resume
                        Return
                End Select
                mState = STATE.Ready
            End If
        End If
    End Sub

    ''' <summary>
    ''' The chemistry and flow models are always watched. The condensation model is watched only for
    ''' corrosion types 2 and 3, matching arePreprocsDone. The pipeline model is watched only when
    ''' SIMU_TYPE is 3.
    ''' </summary>
    Public Overrides Sub listenToPrerequisiteModels()
        listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
        listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL))


        Select Case mCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue
            Case 2, 3
                listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION))
        End Select

        If mCorrosionCase.getParameter(NameList.SIMU_TYPE).getIntegerValue = 3 Then
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_PIPELINE))
        End If
    End Sub

    Public Overrides Function getXMLId(ByVal docType As Integer) As String
        Return NameList.MODEL_NAME_CORROSION_MODEL
    End Function

    ''' <summary>
    ''' Like the other notify helpers below, it walks mModelListener and calls only the listeners
    ''' that implement the matching interface.
    ''' </summary>
    Public Sub notifySimuDataListenerToUpdate()
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationDataListener Then
                DirectCast(listener, observer.SimulationDataListener).onRetriveDataFromCorrSim()
            End If
        Next
    End Sub

    ''' <summary>
    ''' starSimulation calls this first, so data listeners drop earlier results before the case is
    ''' saved.
    ''' </summary>
    Public Sub notifySimuDataListenerToClear()
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationDataListener Then
                DirectCast(listener, observer.SimulationDataListener).clearData()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Passes current and max through unchanged; the listener works out any fraction.
    ''' </summary>
    Public Sub notifySimuProgressListenerToUpdate(ByVal current As Double, ByVal max As Double)
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationProgressListener Then
                DirectCast(listener, observer.SimulationProgressListener).updateOnProgressChange(current, max)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A timeout of 0 is the default when the caller gives none, and the value is passed to each
    ''' listener as-is.
    ''' </summary>
    Public Sub notifySimuStatusListenerToShow(ByVal msg As String, Optional ByVal timeout As Integer = 0)
        For Each listener As observer.IListener In mModelListener
            If TypeOf listener Is observer.SimulationStatusListener Then
                DirectCast(listener, observer.SimulationStatusListener).showStatus(msg, timeout)
            End If
        Next
    End Sub

    Public Overrides Sub addSection()

    End Sub
    Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)

    End Sub

End Class
End Namespace
