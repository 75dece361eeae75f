' Runs a corrosion simulation through a set of external _F routines, feeding them case,
' composition and flow data and polling their results while they run. The expected order is
' prepareSimulation, which reads the interval settings and calls collectDataForCorrSim to pass the
' inputs, and then starSimulation. starSimulation starts simulate on a new thread and enables a
' timer whose handler, getSimulationDataCorrSim, copies time, rate, surface pH, porosities and
' precipitation rates into parameters. Each new reading becomes a Point2D in the list given to the
' corrosion curve series, and findProperUnitForTime rescales the X values of those points between
' minutes, hours and days. The worker thread and the timer share msimuState, the point list and
' the time list.
Imports System.IO
Imports System.Threading
Imports System.Drawing
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.VisualBasic.ControlChars
Namespace basemodel
''' <summary>
''' This abstract class includes general implementations for a model that works for
''' the whole process, Simulation provides the solid implementation of the DLL of
''' the corrosion simulation.
''' </summary>
    <Serializable()>
    Partial Public MustInherit Class PointModel
        Inherits CorrosionModel

        ''' <summary>
        ''' Raised on every timer poll that does not throw, including polls where the time has not
        ''' advanced. It carries the SIMU_TIME value (raw time divided by 60) and the corrosion
        ''' rate.
        ''' </summary>
        Public Event onDataRetrivalInterval(ByVal t As Double, ByVal r As Double)
#Region "Point data"

        ''' <summary>
        ''' Holds Point2D values. The list is handed to the mCorrosionCurve series in buildContent.
        ''' getSimulationDataCorrSim appends points to it, and adjustTimeUnit rescales their X
        ''' values in place.
        ''' </summary>
        Protected mCorrosionRateDiscretePoints As ArrayList
        ''' <summary>
        ''' Raw simulation times accepted so far. A time is added only when it is greater than the
        ''' last one, so the list is strictly increasing and repeated polls of the same time add no
        ''' point.
        ''' </summary>
        Protected mCurrentSimuTime As List(Of Double)
        Protected mCorrosionCurve As Series
        ''' <summary>
        ''' Interval of the System.Timers.Timer, in milliseconds, taken from a setting in
        ''' prepareSimulation.
        ''' </summary>
        Protected mDataRetriveInterval As Integer
        ''' <summary>
        ''' Number of new points between listener notifications, used as a Mod divisor. A value of
        ''' zero makes the Mod throw; the catch in the timer handler then disables the timer.
        ''' </summary>
        Protected mCurveUpdateInterval As Integer
        ''' <summary>
        ''' Divisor from raw simulation time to plot X units. It is 1 (minutes), 60 (hours) or 1440
        ''' (days), and every stored point is expressed in the current factor.
        ''' </summary>
        Protected timeUnitFactor As Double
        ''' <summary>
        ''' Passed to setTraceUnit_F before initData_F in collectDataForCorrSim.
        ''' </summary>
        Protected traceUnit As Integer = 8
        Protected isStateUpdateNeeded As Boolean
        Protected outputPath As String

#End Region 'Point data

        ''' <summary>
        ''' The time factor starts at 1 so that the first points are plotted in minutes.
        ''' </summary>
        Public Sub New()
            timeUnitFactor = 1
            Me.buildContent()

        End Sub 'New

        ''' <summary>
        ''' Builds the curve name from the current case's corrosion type option, so
        ''' DataController.getCorrosionCase() must already return a case when a PointModel is
        ''' constructed.
        ''' </summary>
        Private Sub buildContent()
            mCorrosionRateDiscretePoints = New ArrayList()
            mCurrentSimuTime = New List(Of Double)()
            mCorrosionCurve = New Series(mCorrosionRateDiscretePoints, NameList.CORROSION_TYPE_OPTIONS(DataController.getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getIntegerValue) & " " & NameList.CORROSION_RATE)
            mCorrosionCurve.LineThickness = 3

        End Sub 'buildContent

        ''' <summary>
        ''' To indicate whether use create case button is allowed.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function useCreateCaseButton() As Boolean
            Return True
        End Function

        Public Sub setOutputPath(ByVal path As String)
            Me.outputPath = path
        End Sub

        ''' <summary>
        ''' Success is judged from mState alone.
        ''' </summary>
        Public Overrides Function wasSimulationSuccess() As Boolean
            Dim stype As Parameter = getParameter(NameList.SIMU_DURATION)
            Dim stime As Parameter = getParameter(NameList.SIMU_TIME)
            If mState = ModelState.Success Then
                Return True
            Else
                Return False
            End If
        End Function  'wasSimulationSuccess

        ''' <summary>
        ''' The minor number is padded to three digits, so major 2 and minor 5 give "2.005", placed
        ''' after the config string and a space.
        ''' </summary>
        Public Shared Function genCorrSimVersionString() As String
            Dim ret As String
            Dim maj As Integer = getCorrSimMajorRelease_F()
            Dim minor As Integer = getCorrSimMinorRelease_F()
            ret = maj & "." & minor.ToString("D3")
            Return getCorrSimConfigString() & " " & ret.ToString
        End Function

        Private Shared Function getCorrSimConfigString() As String
            Return "Fardiscorp"
        End Function 'getCorrSimConfigString

        ''' <summary>
        ''' This duplicates the simulation time and simulation step parameters.
        ''' </summary>
        ''' <param name="source">Data source to be copied from.</param>
        Public Sub copySimDuration(ByRef source As CorrosionModel)
            ' Only SIMU_DURATION is copied, as a double, from the source model.
            getParameter(NameList.SIMU_DURATION).setValue(source.getParameter(NameList.SIMU_DURATION).getDoubleValue, True, True)
        End Sub 'copySimDuration

        ''' <summary>
        '''  Prepares the simulation by reading the interval settings and collecting data for CorrSim.
        ''' </summary>
        Public Overrides Function prepareSimulation() As Boolean
            Try
                Dim curveupdate As Double
                Dim outputInterval As Double
                ' Output-file generation is switched on before the settings are read and the data
                ' is collected.
                Call isGenOutputFile_F(1)
                curveupdate = mCurveUpdateInterval
                outputInterval = mDataRetriveInterval

                ' Each setting is parsed in its own Try. On failure the field keeps its previous
                ' value and only an error is traced, so one bad setting does not stop preparation.
                Try
                    outputInterval = Double.Parse(DataController.getSettingValueByName(NameList.DATA_RETRIVE_INTERVAL))
                    ' The Double is stored in an Integer field, so a fractional setting is
                    ' rounded, for example 1500.5 becomes 1500 under banker's rounding.
                    mDataRetriveInterval = outputInterval
                Catch ne As Exception
                    Trace.WriteLine("Failed to use the setting value of [" & NameList.DATA_RETRIVE_INTERVAL & "]", TraceEventType.Error.ToString)
                End Try
                Try
                    curveupdate = Double.Parse(DataController.getSettingValueByName(NameList.CURVE_UPDATE_INTERVAL))
                    mCurveUpdateInterval = curveupdate
                Catch ne As Exception
                    Trace.WriteLine("Failed to use the setting value of [" & NameList.CURVE_UPDATE_INTERVAL & "]", TraceEventType.Error.ToString)
                End Try
                ' Preparation fails whenever collecting or passing the inputs fails.
                If Not collectDataForCorrSim() Then
                    Trace.WriteLine(String.Format(Messages.ERR_FAILED_TO_COLLECT_DATA), TraceEventType.Error.ToString)
                    Return False
                End If
                Return True
            Catch e As Exception
                Trace.Write("ERROR: Due to this exception:" & e.Message & e.StackTrace, TraceEventType.Error.ToString)
                Return False
            End Try
        End Function 'prepareSimulation

        ''' <summary>
        ''' Checked
        ''' Starts Simulation by calling DLL function runSimulation_F
        ''' </summary>
        Public Overrides Sub simulate()
            ' The base state is updated before the run starts on this worker thread.
            MyBase.simulate()
            Try
                ' simulationFihished is called after runSimulation_F returns, unless the state has
                ' become scsDestroyed in the meantime. An exception leads to stopSimulation
                ' instead.
                Call runSimulation_F()
                If msimuState <> SimuState.scsDestroyed Then
                    Me.simulationFihished()
                End If
            Catch e As Exception
                Trace.WriteLine("Failed while running simulation. " & e.Message, TraceEventType.Error.ToString)
                Me.stopSimulation()
            End Try
        End Sub 'simulate

        Public Sub simulateWithoutState()
            ' Makes the same call as simulate but leaves the base state and the finish handling
            ' untouched.
            Call runSimulation_F()
        End Sub 'simulateWithoutState

        ''' <summary>
        ''' Checked
        ''' Pause Simulation by calling DLL function PauseSimu_F
        ''' </summary>
        Public Overrides Sub pauseSimulation()
            Try
                ' The _F call comes first, so the base state changes to paused only if that call
                ' does not throw.
                Call pauseSimu_F()
                MyBase.pauseSimulation()
                Trace.WriteLine("Simulation is paused.", TraceEventType.Suspend.ToString)
            Catch e As Exception
                Trace.WriteLine("Failed to pause simulation. " & e.Message, TraceEventType.Error.ToString)
            End Try
        End Sub 'pauseSimulation

        Public Sub pauseSimulationWithoutState()
            Call pauseSimu_F()
        End Sub 'pauseSimulationWithoutState

        ''' <summary>
        ''' Checked
        ''' Continues Simulation by calling DLL function ContinueSimu_F
        ''' </summary>
        Public Overrides Sub continueSimulation()
            Try
                ' As with pausing, the base state changes only after continueSimu_F returns
                ' normally.
                Call continueSimu_F()
                MyBase.continueSimulation()
                Trace.WriteLine("Simulation continues...", TraceEventType.Start.ToString)
            Catch e As Exception
                Trace.WriteLine("Failed to continue simulation. " & e.Message, TraceEventType.Information.ToString)
            End Try
        End Sub 'continueSimulation

        Public Sub continueSimulationWithoutState()
            Call continueSimu_F()
        End Sub 'continueSimulationWithoutState

        ''' <summary>
        ''' Creates the thread thdRunSimu that runs the simulation
        ''' and a timer that collects data.
        ''' </summary>
        Public Overrides Sub starSimulation()
            Try
                ' As MultiPlexModel does: a model that is not ready starts no run.
                If Not isReadyForSimulation(True) Then Return
                MyBase.starSimulation()
                ' simulate runs on its own thread, so starSimulation returns while the run goes
                ' on.
                thdRunSimu = New Thread(AddressOf simulate)
                thdRunSimu.Start()
                ' The timer is created once and reused. Its Elapsed handler is attached only at
                ' creation, so later starts do not attach it twice.
                If mDataRetriverTimer Is Nothing And TypeOf Me Is PointModel Then
                    mDataRetriverTimer = New System.Timers.Timer(mDataRetriveInterval)
                    AddHandler mDataRetriverTimer.Elapsed, AddressOf getSimulationDataCorrSim
                End If
                ' The interval is reapplied on every start, so a changed mDataRetriveInterval
                ' takes effect. A non-positive interval throws here and is caught below.
                mDataRetriverTimer.Interval = mDataRetriveInterval
                mDataRetriverTimer.Enabled = True
            Catch e As Exception
                Trace.WriteLine("Error occurs when starting simulation because of " & e.Message & ControlChars.NewLine & e.Source, TraceEventType.Error.ToString)
            Finally
                ' clearData runs after the thread has started and the timer is enabled. Because of
                ' Finally, it also runs on the early Return and after a failure.
                Me.clearData()
            End Try
        End Sub 'starSimulation

        ''' <summary>
        ''' Checked
        ''' Stop simulation by calling DLL function StopSimu_F
        ''' </summary>
        Public Overrides Sub stopSimulation()
            Try
                ' Here the base state is changed before stopSimu_F, so the state shows stopped
                ' even if that call throws.
                MyBase.stopSimulation()
                Call stopSimu_F()
                Trace.WriteLine("Point Model simulation has stopped.", TraceEventType.Information.ToString)
            Catch e As Exception
                Trace.WriteLine("Failed to stop simulation. " & e.Message, TraceEventType.Error.ToString)
            End Try
        End Sub 'stopSimulation

        Public Sub stopSimulationWithoutState()
            Call stopSimu_F()
        End Sub 'stopSimulationWithoutState

        Public Overrides Sub simulationFihished()
            MyBase.simulationFihished()
        End Sub 'simulationFihished

#Region "IMPLEMENTATION OF ABSTRACT METHODS"

        Public Overrides Sub makeOutputOptionList()
            ' Output options are built by the composition model when there is one; otherwise
            ' nothing happens.
            If Not Me.collectCompositionModel Is Nothing Then
                Me.collectCompositionModel.makeOutputOptionList()
            End If
        End Sub 'makeOutputOptionList

        Public Overrides Sub buildOutputOptions()
            ' A clone of the species list is loaded, so the option parameter gets a copy rather
            ' than the shared array.
            Me.getOutputOptions.LoadRange(CType(NameList.WATER_SPECS_LIST.Clone, String()))
        End Sub 'buildOutputOptions

        Public Overrides Function getOutputOptions() As ListParameter
            Return CType(Me.getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        End Function 'getOutputOptions

        Public Overrides Function useOutputButton() As Boolean
            ' arePreprocsDone returns False in this class, so the button stays disabled unless a
            ' subclass overrides it.
            Return Me.arePreprocsDone
        End Function 'useOutputButton

        Public Overrides Function useSelectParamButton() As Boolean
            Return False
        End Function 'useSelectParamButton

        ''' <summary>
        ''' used to collect data for corrsim and build the composition table page.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function collectDataForCorrSim() As Boolean
            Try

                Dim composition As ChemistryModel
                Dim flow As FlowModel
                Dim caseType As CorrosionModel.SimulationModelType


                ' The trace and output modes are set before initData_F.
                Call setTraceLevel_F(1)
                Call setTraceUnit_F(traceUnit)
                Call setOutputMode_F(1)

                Call initData_F()

                'Call this function after initData_F.
                Call setIntervalOfOutput_F(DataController.getSettingValueByName(NameList.DATA_OUTPUT_INTERVAL))

                Trace.WriteLine("Start data collecting for simulation...", TraceEventType.Information.ToString)

                'All the model should be collected from case model not from GUI model.
                composition = Me.collectCompositionModel()
                flow = CType(mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL), FlowModel)
                If flow Is Nothing Then
                    Throw New Exception("Flow model is not ready.")
                End If
                ' Passes the corrosion type, temperature, total pressure, the composition's pH and
                ' the steel type, in that order.
                Call setCorrosionCaseData_F(getCorrosionType(), collectTemperature(), mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue, composition.getParameter(NameList.PH).getDoubleValue, mCorrosionCase.getParameter(NameList.STEEL_TYPE).getIntegerValue)
                Call setCompositionData_F(composition.NumOfSpecies, composition.SpecNameIndex(0), composition.generateConcentrationMx(0), composition.getNumberOfReactions, composition.generateChargesMx(0), composition.generateDiffCoefMx(0), composition.generateStoichMx(0, 0), composition.generateRectionRatesMx(0, 0))

                ' The flow type is passed reduced by one, so a flow type of 1 arrives as 0.
                Call setFlowModelData_F(flow.getParameter(NameList.SECTION_DIAMETER).getDoubleValue, composition.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue, flow.getH2SForCorrsim, composition.getParameter(NameList.HAC_GAS_CONTENT).getDoubleValue, flow.getWaterDensity, flow.getKinematicViscosity, flow.getWaterLayerVelocity, flow.getWaterLayerThickness, flow.getFlowType - 1)

                ' Both branches pass the output options and the case directory. They differ only
                ' in the output file name and in the extra isGenOutputFile_F call.
                caseType = CType(mCorrosionCase.getParameter(NameList.SIMU_TYPE).getIntegerValue, CorrosionModel.SimulationModelType)
                If caseType.Equals(CorrosionModel.SimulationModelType.Single_run) Then
                    Dim opt As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
                    Dim optString As String = opt.getStringValue
                    Dim count As Integer = opt.Count
                    ' Every string is passed together with its length, here the option string with
                    ' its count of options.
                    Call setOutputOptions_F(count, optString, optString.Length)
                    Dim caseDir As String = DataController.getCorrosionCase.fileManager.mtempFolderPath
                    ' The folder and the case name are joined with a comma, so "tmp" and "case1"
                    ' give "tmp,case1".
                    caseDir &= "," & DataController.getCorrosionCase.fileManager.CaseName
                    Call setCaseDirAndName_F(caseDir, caseDir.Length)
                    Dim filename As String
                    ' A single run takes its file name from the case's file manager.
                    filename = DataController.getCorrosionCase.fileManager.generateOutputFileName()
                    Call setOutputFileName_F(filename, filename.Length)
                Else
                    Dim opt As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
                    Dim optString As String = opt.getStringValue
                    Dim count As Integer = opt.Count
                    Call setOutputOptions_F(count, optString, optString.Length)
                    Dim caseDir As String = DataController.getCorrosionCase.fileManager.mtempFolderPath
                    caseDir &= "," & DataController.getCorrosionCase.fileManager.CaseName
                    Call setCaseDirAndName_F(caseDir, caseDir.Length)
                    Dim filename As String
                    ' Other run types need setOutputPath to be called first. A Nothing path throws
                    ' on Length, and the method then returns False.
                    filename = Me.outputPath
                    Call setOutputFileName_F(filename, filename.Length)
                    ' call this function, to genreate or not generate an output file.
                    Call isGenOutputFile_F(1)
                End If

                ' A duration of 24 hours is passed as 1440.
                Call setSimulationData_F(getParameter(NameList.SIMU_DURATION).getDoubleValue * 60, False) 'From hours to minutes 
                Return True
            Catch e As Exception
                Trace.WriteLine("Failed to collect data for simulation. Reason: " & e.Message & " Source: " & e.Source, TraceEventType.Error.ToString)
                Return False
            End Try
        End Function 'collectDataForCorrSim

        Public Overrides Sub clearData()
            MyBase.clearData()
            ' The points, the time history and the time factor are reset together, which keeps the
            ' X axis label at minutes consistent with the empty curve.
            mCorrosionRateDiscretePoints.Clear()
            mCurrentSimuTime.Clear()
            timeUnitFactor = 1
            If Not mSimulationPlot Is Nothing Then
                mSimulationPlot.XAxisName = getParameter(NameList.SIMU_TIME).toCommentsString(Unit.MINUTE)
            End If
        End Sub 'clearData

        ''' <summary>
        '''    Runs a test simulation with fixed input data.
        ''' </summary>
        Public Shared Sub testCorrSimDLL()
            ' Uses no case or model, only the literal inputs below, and reports any exception on
            ' the console.
            Dim temp As Double = 80
            Dim pco2 As Double = 11
            Dim ph2s As Double = 6
            Dim steelType As Integer = 0
            Dim liqVelocity As Double = 0.1
            Dim sectionDiameter As Double = 1
            Dim waterDensity As Double = 972.14407821
            Dim kinematicViscosity As Double = 3.64924509079607E-07
            Dim solidFraction As Double = 1
            Dim waterLayerVelocity As Double = 0.0
            Dim flowType As Integer = 0
            ' Number of species
            Const numSpecies As Integer = 9
            Dim concentrations = {0.000001, 0.000000215055641401661, 0.0139377697738169, 0.0000359594460164476, 0.00613750702457687, 0.000000537241254018486, 0.0000177937085743795, 0.00610341542576474, 0.00000120628018718734}
            Dim charges = {1, -1, 0, 0, -1, -2, 2, 1, -1}
            Dim diffCoeff = {9.321E-09, 5.26E-09, 1.96E-09, 2.0E-09, 1.105E-09, 9.2E-10, 7.2E-10, 1.334E-09, 2.032E-09}
            Dim stoichMatrix = {{1, 1, 0, 0, 0, 0, 0, 0, 0}, {0, 0, -1, 1, 0, 0, 0, 0, 0}, {1, 0, 0, -1, 1, 0, 0, 0, 0}, {1, 0, 0, 0, -1, 1, 0, 0, 0}}
            Dim rateConstants = {{0.0168818678500304, 1.25991838666354, 276307071.55397, 1000000000.0}, {78500000000.0, 488.34045994711, 1618873784375.46, 1.14241171515948E+19}}
            Dim reactIndices = {1, 2, 3, 4, 5, 6, 7, 0, 0, 0, 0, 0, 8, 9, 0, 0, 0, 0, 0, 0}
            Try

                Call setTraceLevel_F(2)
                Call setCorrosionCaseData_F(1, temp, pco2, ph2s, steelType)
                Call setFlowModelData_F(liqVelocity, sectionDiameter, 0.0, 0.0, waterDensity, kinematicViscosity, solidFraction, waterLayerVelocity, flowType)
                ' Four reactions are declared, matching the four rows of stoichMatrix.
                Call setCompositionData_F(numSpecies, reactIndices(0), concentrations(0), 4, charges(0), diffCoeff(0), stoichMatrix(0, 0), rateConstants(0, 0))
                Call setSimulationData_F(100, False)
                Call runSimulation_F()
            Catch e As Exception
                System.Console.WriteLine(e.Message)
            End Try
        End Sub 'testCorrSimDLL

        ''' <summary>
        '''  Used to get simulation result data
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function getSimulationTime() As Double
            Dim simulationTime As Double = 0
            ' The value comes back through the argument passed to getSimulationTime_F.
            Call getSimulationTime_F(simulationTime)
            Return simulationTime
        End Function 'getSimulationTime

        ''' <summary>
        '''  Retrieve simulation result data. Used to get simulation result data
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function getCorrosionRate() As Double
            Dim corrosionRate As Double = 0
            ' The value comes back through the argument passed to getCorrosionRate_F.
            Call getCorrosionRate_F(corrosionRate)
            Return corrosionRate
        End Function 'getCorrosionRate

        ''' <summary>
        ''' used to get dynamical simulation results during simulating specified in runSimulation.
        ''' </summary>
        Protected Overrides Sub getSimulationDataCorrSim()
            ' The base handler runs first on each timer tick.
            MyBase.getSimulationDataCorrSim()
            Try

                Dim simuTime As Double = 0
                Dim corrosionRate As Double = 0
                Dim surfacePh As Double = 0
                Dim porosityFeCO3 As Double = 0
                Dim porosityFeS As Double = 0
                Dim precipRateFeCO3 As Double = 0
                Dim precipRateFeS As Double = 0
                ' All seven values are read before any parameter is set, so one tick publishes a
                ' matching set.
                Call getSimulationTime_F(simuTime)
                Call getCorrosionRate_F(corrosionRate)
                Call getSurfacePh_F(surfacePh)
                Call getPorosityFeCO3_F(porosityFeCO3)
                Call getPorosityFeS_F(porosityFeS)
                Call getPrecipitationRateFeCO3_F(precipRateFeCO3)
                Call getPrecipitationRateFeS_F(precipRateFeS)

                getParameter(NameList.CORROSION_RATE).setValue(corrosionRate, True, True)
                ' Raw time is divided by 60, so 90 becomes 1.5 in the SIMU_TIME parameter.
                getParameter(NameList.SIMU_TIME).setValue(simuTime / 60, True, True)
                getParameter(NameList.SURFACE_PH).setValue(surfacePh, True, True)
                getParameter(NameList.POROSITY_FECO3).setValue(porosityFeCO3, True, True)
                getParameter(NameList.POROSITY_FES).setValue(porosityFeS, True, True)
                getParameter(NameList.PRECIPITATION_RATE_FECO3).setValue(precipRateFeCO3, True, True)
                getParameter(NameList.PRECIPITATION_RATE_FES).setValue(precipRateFeS, True, True)

                RaiseEvent onDataRetrivalInterval(getParameter(NameList.SIMU_TIME).getDoubleValue, getParameter(NameList.CORROSION_RATE).getDoubleValue)

                ' Use discrete points to represent the corrosion rate
                If simuTime > 0 Then
                    If mCurrentSimuTime.Count = 0 Then
                        mCurrentSimuTime.Add(simuTime)
                    ElseIf simuTime > mCurrentSimuTime(mCurrentSimuTime.Count - 1) Then
                        mCurrentSimuTime.Add(simuTime)
                        ' Switch the plot time axis to a larger unit when needed.
                        findProperUnitForTime(simuTime)
                        Dim corrPoint = New Point2D(simuTime / timeUnitFactor, corrosionRate)
                        If corrPoint Is Nothing Then
                            Trace.WriteLine("Error: No corrosion plot data was found!")
                        Else
                            mCorrosionRateDiscretePoints.Add(corrPoint)
                        End If
                        ' With an interval of 5, listeners are notified when the curve reaches 5,
                        ' 10, 15 points and so on.
                        If mCorrosionRateDiscretePoints.Count Mod mCurveUpdateInterval = 0 Then
                            notifySimuDataListenerToUpdate()
                            notifySimuProgressListenerToUpdate(getParameter(NameList.SIMU_TIME).getDoubleValue, getParameter(NameList.SIMU_DURATION).getDoubleValue)

                        End If
                    End If
                End If
                ' When the run has finished or been destroyed, polling stops and one last update
                ' is sent, so points added since the last multiple of the interval are shown.
                If msimuState = SimuState.scsFinished Or msimuState = SimuState.scsDestroyed Then
                    mDataRetriverTimer.Enabled = False

                    notifySimuDataListenerToUpdate()

                End If
            Catch e As Exception
                Trace.WriteLine(e.Message, TraceEventType.Error.ToString)
                ' Any error during a poll stops further polling.
                If mDataRetriverTimer.Enabled Then
                    mDataRetriverTimer.Enabled = False
                End If
            End Try

        End Sub 'getSimulationDataCorrSim

        ''' <summary>
        ''' Nothing is calculated automatically for this model.
        ''' </summary>
        Public Overrides Sub autoCalculate()
        End Sub 'autoCalculate

        Public Overridable Sub findProperUnitForTime(ByVal t As Double)
            ' Raw time below 60 uses minutes, 60 up to 1440 uses hours, and 1440 or more uses
            ' days. A factor is applied only when it differs from the current one, so repeated
            ' calls within one range do nothing.
            If t < 60 And timeUnitFactor <> 1 Then
                adjustTimeUnit(1)
                If Not mSimulationPlot Is Nothing Then
                    mSimulationPlot.XAxisName = getParameter(NameList.SIMU_TIME).toCommentsString(Unit.MINUTE)
                End If
            ElseIf t >= 60 And t < 1440 And timeUnitFactor <> 60 Then
                adjustTimeUnit(60)
                If Not mSimulationPlot Is Nothing Then
                    mSimulationPlot.XAxisName = getParameter(NameList.SIMU_TIME).toCommentsString(Unit.HOUR)
                End If
            ElseIf t >= 1440 And timeUnitFactor <> 1440 Then
                adjustTimeUnit(1440)
                If Not mSimulationPlot Is Nothing Then
                    mSimulationPlot.XAxisName = getParameter(NameList.SIMU_TIME).toCommentsString(Unit.DAY)
                End If
            End If

        End Sub 'findProperUnitForTime

        Private Sub adjustTimeUnit(ByVal factor As Double)
            For Each p As Point2D In mCorrosionRateDiscretePoints
                ' Converts each X value from the old factor to the new one. For example, 2 hours
                ' (factor 60) become 2*60/1440 ≈ 0.083 days, so the field must still hold the old
                ' factor here.
                p.setX(p.getX * timeUnitFactor / factor)
            Next
            timeUnitFactor = factor
        End Sub 'adjustTimeUnit

        ''' <summary>
        ''' Use the corrosion rate curve and the simulation time
        ''' to generate a plotable instance.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function getScatterPlot() As ScatterPlot
            Dim numOfcurves As Integer = 1
            If mSimulationPlot Is Nothing Then
                ' The first call creates the plot with a minutes X label, a mm/year Y label and a
                ' bounding box 1 wide and 4.5 high.
                mSimulationPlot = New ScatterPlot(New Series() {mCorrosionCurve}, getParameter(NameList.SIMU_TIME).toCommentsString(Unit.MINUTE), getParameter(NameList.CORROSION_RATE).toCommentsString(Unit.MM_PER_YEAR), New RectangleF(0, 0, numOfcurves, 4.5))
            Else
                ' The time in days is converted to Integer, so a run shorter than about half a day
                ' gives 0 and leaves the bounding box unchanged.
                Dim simuTime As Integer = getParameter(NameList.SIMU_TIME).getModelValue(Unit.DAY, False)
                If simuTime > 0 Then
                    mSimulationPlot.setBoundingBox(New RectangleF(0, 0, simuTime, 4.5))
                End If
            End If
            ' Series colors are regenerated on every call, not only on creation.
            mSimulationPlot.createSeriesColors()
            Return mSimulationPlot
        End Function 'getScatterPlot

        Public Sub changeBoundingSize(ByVal newW As Double, ByVal newH As Double)
            ' Nothing is resized before getScatterPlot has created the plot.
            If mSimulationPlot Is Nothing Then
                Return
            End If
            mSimulationPlot.changeBoundingSize(newW, newH)
        End Sub 'changeBoundingSize

        Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
            ' Writes the duration, then a blank line and a comment line naming the options, then
            ' the count and the option string, for example "3," followed by the string.
            writeParamsToCaseFile(caseFileStream, CType(New String() {NameList.SIMU_DURATION}, String()))
            caseFileStream.WriteLine(ControlChars.NewLine & NameList.CASE_FILE_COMMENTS_STARTER & NameList.OUTPUT_OPTIONS)
            Dim op As ListParameter = Me.getOutputOptions
            caseFileStream.WriteLine(op.Count.ToString & "," & op.getStringValue)
        End Sub 'writeCaseFile

        Public Overrides Function arePreprocsDone() As Boolean
            Return False
        End Function 'arePreprocsDone

        Public Overrides Function makeParameterState() As ModelState
            Return ModelState.IntermediateOK
        End Function 'makeParameterState

        Public Overrides Function makeOptionState() As ModelState
            ' ToBeConfirmed is kept as it is. Otherwise, at least one output option gives Success.
            If mState = ModelState.ToBeConfirmed Then
                Return CType(mState, ModelState)
            End If
            If getOutputOptions.Count > 0 Then
                Return ModelState.Success
            Else
                Return ModelState.ToBeConfirmed
            End If
        End Function 'makeOptionState

        Public Overrides Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
            ' starSimulation calls this with True, so a failed check is also traced as a warning.
            Return Me.isCorrosionPossible(showMessage)
        End Function 'isReadyForSimulation

        Public Overrides Function isCorrosionPossible(Optional ByVal showError As Boolean = True) As Boolean
            Dim flow As FlowModel = CType(Me.mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL), FlowModel)
            ' A missing flow model throws rather than returning False.
            If flow Is Nothing Then Throw New MulticorpException("Flow model is not ready.")
            ' Simulation is allowed only when the flow regime is water wetting. The warning is
            ' written only when showError is True.
            Dim flowRegimeOK As Boolean = flow.isWaterWetting
            If flowRegimeOK = False Then
                If showError Then
                    Dim noWaterWettingMsg As String = "WARNING: Flow regime is not water wetting " & "therefore simulation is disabled, please adjust flow " & "parameters so flow regime is water wetting."
                    Trace.WriteLine(noWaterWettingMsg, TraceEventType.Warning.ToString)
                End If
            End If
            Return flowRegimeOK
        End Function 'isCorrosionPossible

        Public Overridable Function collectCompositionModel() As ChemistryModel
            ' Read from the case model, not from the GUI model, as collectDataForCorrSim requires.
            Return CType(mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION), ChemistryModel)
        End Function 'collectCompositionModel

        Public Overridable Function collectTemperature() As Double
            ' An overridable hook that collectDataForCorrSim uses to get the temperature it passes
            ' on.
            Return mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
        End Function 'collectTemperature

#End Region 'IMPLEMENTATION OF ABSTRACT METHODS

    End Class 'PointModel

End Namespace 'edu.obrelia.zalbemex.multicorp.basemodel
