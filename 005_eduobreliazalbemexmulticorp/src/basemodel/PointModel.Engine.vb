Imports System.Threading
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports MulticorpEngine
Namespace basemodel
    ''' <summary>
    ''' The engine part of PointModel: each Shared *_F member hands its call on to the corrosion engine
    ''' (MulticorpEngine.Engine, the stand-in of stubs/Engine). The engine is one per process, as the native
    ''' library was, so its run state is Shared too.
    ''' </summary>
    Partial Public MustInherit Class PointModel

        ''' <summary>The engine's run states, in the order of MulticorpEngine.Engine.RunState.</summary>
        Public Enum SimuState
            ''' <summary>
            ''' CType in msimuState maps the engine's state by numeric value: scsReady is 0,
            ''' scsRunning is 1, and so on. Inserting or reordering members here would silently
            ''' relabel every state read back.
            ''' </summary>
            scsReady
            scsRunning
            scsPaused
            scsFinished
            scsDestroyed
        End Enum

        ''' <summary>
        ''' NonSerialized fields are skipped when the model is serialized, so after deserialization
        ''' this field and the two below are Nothing until code sets them again.
        ''' </summary>
        <NonSerialized()> Protected thdRunSimu As Thread
        <NonSerialized()> Protected mDataRetriverTimer As System.Timers.Timer
        <NonSerialized()> Protected mSimulationPlot As ScatterPlot

        ''' <summary>
        ''' The engine's run state. It shadows CorrosionModel.mSimuState (same name to VB) inside PointModel;
        ''' the model's own simulation state stays there.
        ''' </summary>
        Protected Shared Shadows ReadOnly Property msimuState As SimuState
            Get
                ' An enum conversion keeps the number even if no member matches it. An engine
                ' state outside 0 to 4 comes back as an unnamed SimuState, not as an error.
                Return CType(Engine.State, SimuState)
            End Get
        End Property

        ''' <summary>
        ''' If mCorrosionCase is not an AbstractCase, CType throws InvalidCastException. If it is
        ''' Nothing, the call on the result throws NullReferenceException.
        ''' </summary>
        Public Function getCorrosionType() As Integer
            Return CType(mCorrosionCase, AbstractCase).getCorrosionType()
        End Function

        Public Function getTemperatureKelvin() As Double
            ' collectTemperature is read as Celsius and shifted by 273.15, so 25 °C gives 298.15
            ' K.
            Return Unit.KELVIN.convertFrom(collectTemperature(), Unit.CELSIUS, False)
        End Function

#Region "Engine entry points"
        ''' <summary>
        ''' Each entry point forwards its arguments unchanged. No validation, unit conversion or
        ''' locking happens here, so all instances share one engine and its settings.
        ''' </summary>
        Public Shared Function getCorrSimMajorRelease_F() As Integer
            Return Engine.getCorrSimMajorRelease_F()
        End Function

        Public Shared Function getCorrSimMinorRelease_F() As Integer
            Return Engine.getCorrSimMinorRelease_F()
        End Function

        Public Shared Sub setTraceLevel_F(ByVal level As Integer)
            Engine.setTraceLevel_F(level)
        End Sub

        Public Shared Sub setTraceUnit_F(ByVal unit As Integer)
            Engine.setTraceUnit_F(unit)
        End Sub

        Public Shared Sub setOutputMode_F(ByVal mode As Integer)
            Engine.setOutputMode_F(mode)
        End Sub

        Public Shared Sub isGenOutputFile_F(ByVal flag As Integer)
            Engine.isGenOutputFile_F(flag)
        End Sub

        Public Shared Sub initData_F()
            Engine.initData_F()
        End Sub

        Public Shared Sub setIntervalOfOutput_F(ByVal interval As Double)
            Engine.setIntervalOfOutput_F(interval)
        End Sub

        Public Shared Sub setCorrosionCaseData_F(ByVal corrosionType As Integer, ByVal temperature As Double, ByVal totalPressure As Double, ByVal pH As Double, ByVal steelType As Integer)
            Engine.setCorrosionCaseData_F(corrosionType, temperature, totalPressure, pH, steelType)
        End Sub

        Public Shared Sub setCompositionData_F(ByVal numSpecies As Integer, ByVal specIndex As Integer, ByVal concentration As Double, ByVal numReactions As Integer,
                                               ByVal charge As Integer, ByVal diffCoef As Double, ByVal stoich As Integer, ByVal rate As Double)
            Engine.setCompositionData_F(numSpecies, specIndex, concentration, numReactions, charge, diffCoef, stoich, rate)
        End Sub

        Public Shared Sub setFlowModelData_F(ByVal diameter As Double, ByVal co2Content As Double, ByVal h2sContent As Double, ByVal hacContent As Double,
                                             ByVal waterDensity As Double, ByVal kinematicViscosity As Double, ByVal waterLayerVelocity As Double,
                                             ByVal waterLayerThickness As Double, ByVal flowType As Integer)
            Engine.setFlowModelData_F(diameter, co2Content, h2sContent, hacContent, waterDensity, kinematicViscosity, waterLayerVelocity, waterLayerThickness, flowType)
        End Sub

        ''' <summary>
        ''' The length goes to the engine exactly as passed. Nothing here derives it from options,
        ''' so the caller must supply it, for example 12 for a 12-character string. The two path
        ''' setters below work the same way.
        ''' </summary>
        Public Shared Sub setOutputOptions_F(ByVal count As Integer, ByVal options As String, ByVal length As Integer)
            Engine.setOutputOptions_F(count, options, length)
        End Sub

        Public Shared Sub setCaseDirAndName_F(ByVal dirAndName As String, ByVal length As Integer)
            Engine.setCaseDirAndName_F(dirAndName, length)
        End Sub

        Public Shared Sub setOutputFileName_F(ByVal fileName As String, ByVal length As Integer)
            Engine.setOutputFileName_F(fileName, length)
        End Sub

        Public Shared Sub setSimulationData_F(ByVal duration As Double, ByVal restart As Boolean)
            Engine.setSimulationData_F(duration, restart)
        End Sub

        Public Shared Sub runSimulation_F()
            Engine.runSimulation_F()
        End Sub

        Public Shared Sub pauseSimu_F()
            Engine.pauseSimu_F()
        End Sub

        Public Shared Sub continueSimu_F()
            Engine.continueSimu_F()
        End Sub

        Public Shared Sub stopSimu_F()
            Engine.stopSimu_F()
        End Sub

        ''' <summary>
        ''' time is received ByRef and passed on ByRef, so the engine's value lands in the caller's
        ''' variable. Each getter below returns its result the same way, not as a function value.
        ''' </summary>
        Public Shared Sub getSimulationTime_F(ByRef time As Double)
            Engine.getSimulationTime_F(time)
        End Sub

        Public Shared Sub getCorrosionRate_F(ByRef rate As Double)
            Engine.getCorrosionRate_F(rate)
        End Sub

        Public Shared Sub getSurfacePh_F(ByRef pH As Double)
            Engine.getSurfacePh_F(pH)
        End Sub

        Public Shared Sub getPorosityFeCO3_F(ByRef porosity As Double)
            Engine.getPorosityFeCO3_F(porosity)
        End Sub

        Public Shared Sub getPorosityFeS_F(ByRef porosity As Double)
            Engine.getPorosityFeS_F(porosity)
        End Sub

        Public Shared Sub getPrecipitationRateFeCO3_F(ByRef rate As Double)
            Engine.getPrecipitationRateFeCO3_F(rate)
        End Sub

        Public Shared Sub getPrecipitationRateFeS_F(ByRef rate As Double)
            Engine.getPrecipitationRateFeS_F(rate)
        End Sub
#End Region

    End Class

End Namespace
