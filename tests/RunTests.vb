Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports MulticorpEngine
Imports Xunit

''' <summary>Each run as the main window joins it: new case, options, starSimulation, results loaded when done.</summary>
Public Class RunTests
    Implements SimulationDoneListener

    Private ReadOnly cc As CorrosionCase
    Private ReadOnly finished As New Threading.ManualResetEventSlim

    Public Sub New()
        AbstractModel.isLicenseValid = True
        Engine.StepDelay = 0
        DataController.setupUnitSystem()
        DataController.loadSettings()
        cc = New CorrosionCase("Run" & Guid.NewGuid().ToString("N"), IO.Path.Combine(IO.Path.GetTempPath(), "mctests"), AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(cc)
    End Sub

    Public Sub onSimulationFinished() Implements SimulationDoneListener.onSimulationFinished
        finished.Set()
    End Sub

    ''' <summary>The case's corrosion model after choosing the types (flow 0 = none); runs last two hours.</summary>
    Private Function Choose(ByVal flowType As Integer, ByVal corrosionType As Integer, ByVal simuType As Integer) As CorrosionModel
        If flowType > 0 Then cc.selectFlowType(flowType, False)
        cc.selectCorrosionType(corrosionType)
        cc.selectSimulationType(simuType, False)
        Dim model As CorrosionModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        model?.getParameter(NameList.SIMU_DURATION).setValue(2.0)
        Return model
    End Function

    ''' <summary>Starts the run; True when it finished, its output then loaded into the case's result.</summary>
    Private Function Run(ByVal model As CorrosionModel, Optional ByVal timeout As Integer = 60000) As Boolean
        model.registerListener(Me)
        model.starSimulation()
        If Not finished.Wait(timeout) Then Return False
        Assert.Equal(CorrosionModel.SIMULATION_STATE.Done, CType(model.SimulationState, CorrosionModel.SIMULATION_STATE))
        CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), CorrosionResult).loadCurrentData()
        Return True
    End Function

    ''' <summary>A run refused before it starts: it never finishes and writes no output file.</summary>
    Private Sub AssertDoesNotStart(ByVal model As CorrosionModel)
        Assert.False(Run(model, 500))
        Assert.Null(cc.fileManager.getLatestOutputFile())
    End Sub

    Private ReadOnly Property Result As CorrosionResult
        Get
            Return cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
        End Get
    End Property

    <Fact>
    Public Sub APointRunGivesTheCorrosionRateOverTime()
        Assert.True(Run(Choose(1, 1, 1)))

        Dim rates = CType(Result, SinglePointModelResult).getDataset(NameList.CORROSION_RATE, 0, CorrosionResult.ANALYSIS_TYPE.History)
        Assert.True(rates.getNofPoints() > 1)
        Assert.Equal(120.0, rates.getXValues().Last(), 6)
        ' de Waard-Lotz-Dugstad at 60 °C, 1 bar CO2, pH 5, 1 m/s: a few mm/y.
        Assert.All(rates.getYValues(), Sub(r) Assert.InRange(r, 1.0, 10.0))
    End Sub

    <Fact>
    Public Sub APointRunWithoutAFlowDoesNotStart()
        Dim model = Choose(0, 1, 1)
        AssertDoesNotStart(model)

        ' The flow type chosen after the simulation type lets the run start.
        cc.selectFlowType(1, False)
        Assert.True(Run(model))
    End Sub

    <Fact>
    Public Sub AParametricRunGivesARatePerValueOfTheSweptParameter()
        Dim batch As MultiPlexModel = Choose(1, 1, 2)
        Dim swept = Function(name As String) batch.getRequiredDoubleParametersInGroup().SelectMany(Function(g) g.getAllParameters().Cast(Of LinearRangeParameter)()).
            First(Function(p) p.BaseParam.ParamName = name)
        Dim t As LinearRangeParameter = swept(NameList.TEMPERATURE)
        t.XMLInputNode = <VaryingParameter isVisible="true" minValue="40" maxValue="80" numOfPoints="3"/>
        t.readParamInputAttributes()
        batch.onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), New List(Of LinearRangeParameter))

        Assert.True(Run(batch))
        Dim sweep As MultiplexModelResult = Result
        Assert.Equal({40.0, 60.0, 80.0}, sweep.getValues(NameList.TEMPERATURE))
        Dim rates = sweep.getDataSet({NameList.TEMPERATURE, ""})(0).getYValues()
        Assert.True(rates(0) < rates(1) AndAlso rates(1) < rates(2))
        Assert.Equal(60.0, cc.getParameter(NameList.TEMPERATURE).getDoubleValue())

        ' Rows whose values join to the same text (2 and 22, 22 and 2) each keep their rate.
        For Each name In {NameList.TEMPERATURE, NameList.TOTAL_PRESSURE}
            Dim p As LinearRangeParameter = swept(name)
            p.XMLInputNode = <VaryingParameter isVisible="true" minValue="2" maxValue="22" numOfPoints="2"/>
            p.readParamInputAttributes()
        Next
        batch.onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), New List(Of LinearRangeParameter))
        finished.Reset()
        Assert.True(Run(batch))
        Dim curves = CType(Result, MultiplexModelResult).getDataSet({NameList.TEMPERATURE, NameList.TOTAL_PRESSURE})
        Assert.Equal(2, curves.Length)
        Assert.All(curves.SelectMany(Function(c) c.getYValues()), Sub(r) Assert.InRange(r, 0.1, 20.0))
        Assert.True(curves(0).getYValues()(1) > curves(0).getYValues()(0))

        ' An output cut off in its last row does not load, and the rows before it are not kept.
        Dim output = cc.fileManager.getLatestOutputFile()
        Dim text = IO.File.ReadAllText(output).TrimEnd()
        IO.File.WriteAllText(output, text.Substring(0, text.LastIndexOfAny({","c, ";"c}) + 1))
        Result.loadCurrentData()
        Assert.Equal(AbstractModel.ModelState.NotStarted, Result.getLoadState())
        Assert.False(Result.hasData())
    End Sub

    <Fact>
    Public Sub AParametricRunWithoutASweptParameterDoesNotStart()
        AssertDoesNotStart(Choose(1, 1, 2))
    End Sub

    ''' <summary>Two sections of 200 m in two steps; the second is twice as wide.</summary>
    Private Function TwoSections() As PipeLine
        Dim line As PipeLine = cc.getModel(NameList.MODEL_NAME_PIPELINE)
        line.addSection()
        For i As Integer = 0 To 1
            line.getSection(i).getParameter(NameList.SECTION_LENGTH).setValue(200.0)
            line.getSection(i).getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(2.0)
        Next
        line.getSection(1).getParameter(NameList.SECTION_DIAMETER).setValue(0.2)
        Return line
    End Function

    <Fact>
    Public Sub ALineRunGivesTheRateAlongATwoSectionPipeline()
        Dim model = Choose(1, 1, 3)
        TwoSections()
        Assert.True(Run(model))

        Dim rates = CType(Result, LineModelResult).getSeries(NameList.SECTION_LENGTH, NameList.CORROSION_RATE)
        Assert.Equal({0.0, 100.0, 200.0, 300.0, 400.0}, rates.getXValues())
        ' The wider section has the slower water, so less mass transfer.
        Assert.True(rates.getYValues()(4) < rates.getYValues()(0))
    End Sub

    <Fact>
    Public Sub ALineRunWithoutAFlowDoesNotStart()
        Dim model = Choose(0, 1, 3)
        TwoSections()
        AssertDoesNotStart(model)
    End Sub

    <Fact>
    Public Sub ATopOfLineRunCorrodesInTheWaterCondensingAlongTheLine()
        Dim model = Choose(3, 2, 3)
        Assert.True(Run(model))

        Dim rows = CType(Result, LineModelResult).getLineRunData().Cast(Of edu.obrelia.zalbemex.modeling.Results.PointResult)()
        Assert.Equal(11, rows.Count())
        ' Condensed water under 1 bar CO2 is more acid than the bulk water (pH 5).
        Assert.All(rows, Sub(p)
                             Assert.InRange(p.getValue(NameList.CONDENSATION_RATE), 0.001, 5.0)
                             Assert.InRange(p.getValue(NameList.PH), 3.5, 4.5)
                             Assert.True(p.getValue(NameList.CORROSION_RATE) > 0)
                         End Sub)
    End Sub

    <Fact>
    Public Sub TopOfLineTakesNoPointModel()
        Assert.Null(Choose(3, 2, 1))
    End Sub

End Class
