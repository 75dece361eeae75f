Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.freecorp.composition
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.util.units
Imports Xunit

''' <summary>
''' Tests the case logic against a BareCase, wiring single models to it by hand; xUnit makes a new
''' CaseTests for each Fact, so every test starts from fresh default values.
''' </summary>
Public Class CaseTests

    ' The merged AbstractCase with the default case parameters; like CorrosionCase it finds the
    ' parameters it lacks in its composition, but it builds no models itself.
    Private Class BareCase
        Inherits AbstractCase
        ''' <summary>
        ''' A parameter the case lacks is looked up in its composition model; while no composition
        ''' model is set, the ?. gives Nothing and so does the whole call.
        ''' </summary>
        Public Overrides Function getParameter(ByVal paraName As String) As AbstractParameter
            Return If(MyBase.getParameter(paraName), mCompositionModel?.getParameter(paraName))
        End Function
        ''' <summary>
        ''' These overrides are left empty so the case builds no models, and both functions return
        ''' Nothing; each test builds and registers the models it needs, as PipeLine and
        ''' CompositionModel do below.
        ''' </summary>
        Public Overrides Function makeNewPointModel() As PointModel : End Function
        Public Overrides Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean) : End Sub
        Public Overrides Function getCurrentSection() As ParamRow : End Function
        Public Overrides Sub setCurrentSection(ByRef section As ParamRow) : End Sub
    End Class

    Private ReadOnly cc As New BareCase

    ''' <summary>
    ''' The licence flag and the unit system are set before the case reads its defaults, and the
    ''' case is registered with DataController last.
    ''' </summary>
    Public Sub New()
        AbstractModel.isLicenseValid = True
        DataController.setupUnitSystem()
        cc.readDefaultValue()
        DataController.setCorrosionCase(cc)
    End Sub

    ''' <summary>
    ''' Stands in for the flow-type combo box as the sender passed to onOptionChanged, holding
    ''' FLOW_TYPE_OPTIONS with the given index selected.
    ''' </summary>
    Private Shared Function Pick(ByVal index As Integer) As ComboBox
        Dim box As New ComboBox
        box.Items.AddRange(NameList.FLOW_TYPE_OPTIONS)
        box.SelectedIndex = index
        Return box
    End Function

    <Fact>
    Public Sub TopOfLineCorrosionTakesOnlyAGasFlow()
        cc.selectCorrosionType(2)
        Dim flow As OptionParameter = cc.getParameter(NameList.FLOW_TYPE)

        ' Under corrosion type 2, option 1 is refused with False and leaves the parameter at 0,
        ' while option 3 is accepted with True.
        Assert.False(flow.onOptionChanged(Pick(1), EventArgs.Empty))
        Assert.Equal(0, flow.getIntegerValue())
        Assert.True(flow.onOptionChanged(Pick(3), EventArgs.Empty))
        ' Switching from type 2 to type 3 throws, and the next assertion checks that the failed
        ' call left the corrosion type at 2.
        Assert.Throws(Of Exception)(Sub() cc.selectCorrosionType(3))
        Assert.Equal(2, cc.getCorrosionType())
    End Sub

    <Fact>
    Public Sub AValueEnteredInAnotherUnitIsHeldToTheLimitsOfItsBaseUnit()
        Dim temperature As Parameter = cc.getParameter(NameList.TEMPERATURE)
        ' 300 K reads back as 300 − 273.15 = 26.85, so the value is held in °C, compared to 6
        ' decimals.
        temperature.setValue(300.0, Unit.KELVIN)
        Assert.Equal(26.85, temperature.getDoubleValue(), 6)
        ' 200 K is −73.15 °C, beyond the hard limit, so the conversion does not save it from
        ' OutOfHardLimitsException.
        Assert.Throws(Of OutOfHardLimitsException)(Sub() temperature.setValue(200.0, Unit.KELVIN))
    End Sub

    <Fact>
    Public Sub ASectionAddedToThePipelineEndsWhereItsLengthAndInclinationLead()
        ' The pipeline reads its defaults and is given the case before any section is added.
        Dim line As New PipeLine()
        line.readDefaultValue()
        line.setCorrosionCase(cc)
        line.addSection()
        Dim first As PipeSection = line.getSection(0)
        first.getParameter(NameList.SECTION_LENGTH).setValue(200.0, False)
        first.getParameter(NameList.SECTION_INCLINATION).setValue(30.0, False)
        ' Two steps keep the default 100 m step, so no flow model is asked to recalculate.
        first.getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(2.0, False)

        ' After the end points are calculated, a section is added and the first one removed; the
        ' first section's computed values must still be readable afterwards.
        line.calculating()
        line.addSection()
        line.removeSection(first)

        Assert.Same(line, cc.getModel(NameList.MODEL_NAME_PIPELINE))
        ' For a length of 200 at 30°, x = 200 · cos 30° ≈ 173.205 and y = 200 · sin 30° = 100,
        ' each checked to 6 decimals.
        Assert.Equal(200 * Math.Cos(Math.PI / 6), first.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue(), 6)
        Assert.Equal(100.0, first.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue(), 6)
        ' The names are sorted before the comparison, so the order that getAllSections returns
        ' does not matter.
        Assert.Equal({"Section 0", "Section 1"}, line.getAllSections().Select(Function(g) g.ModelName).OrderBy(Function(n) n))
        Assert.Equal(1 + 2 + 10, line.getTotalPointCount())

        ' A section entered by its end point keeps its steps over the length that point gives.
        Dim second As PipeSection = line.getSection(0)
        ' Input type 1 makes the end point the input. The point (30, 40) gives a length of √(30² +
        ' 40²) = 50, and the step count of 1 must come back unchanged.
        second.getParameter(NameList.SECTION_INPUT_TYPE).setValue(1, False)
        second.getParameter("End Point", NameList.END_X_PARAMETER).setValue(30.0, False)
        second.getParameter("End Point", NameList.END_Y_PARAMETER).setValue(40.0, False)
        second.getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(1.0, False)
        line.calculating()
        Assert.Equal(50.0, second.getLength(), 6)
        Assert.Equal(1.0, second.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue())
    End Sub

    <Fact>
    Public Sub CondensedWaterUnderCO2IsAcidAndHalfALogUnitPerDecadeOfPressure()
        Dim water As New CompositionModel()
        water.readDefaultValue()
        water.setCorrosionCase(cc)
        ' The option index is looked up by its label in PH_TYPE_OPTIONS rather than fixed as a
        ' number.
        water.getParameter(NameList.PH_TYPE).setValue(Array.IndexOf(NameList.PH_TYPE_OPTIONS, NameList.OPT_PH_PURE_WATER), False)
        water.setInputsAndOutputs()

        water.calculating()
        Dim pH1 As Double = water.getParameter(NameList.PH).getDoubleValue()
        water.getParameter(NameList.CO2_GAS_CONTENT).setValue(0.1, False)
        water.calculating()
        Dim pH01 As Double = water.getParameter(NameList.PH).getDoubleValue()

        Assert.Same(water, cc.getModel(NameList.MODEL_NAME_COMPOSITION))
        ' At default conditions, pure water under CO2 must be acid, with a pH from 3.7 to 4.2
        ' inclusive.
        Assert.InRange(pH1, 3.7, 4.2)
        ' The difference is compared at 1 decimal, so it must round to 0.5. For water holding only
        ' CO2, [H+] ≈ √(K · pCO2), so a tenfold change of CO2 moves the pH by log10 √10 = 0.5.
        Assert.Equal(0.5, pH01 - pH1, 1)
        Assert.True(water.getParameter(NameList.WATER_SPEC_HCO3).getDoubleValue() > 0)
        ' Marshall-Franck at 60 °C and 983.2 kg/m3: pKw 13.03.
        Assert.Equal(13.03, -Math.Log10(water.getK_water()), 2)
    End Sub

End Class

''' <summary>The case as the program builds it: CorrosionCase with its factories and prototypes.</summary>
Public Class CorrosionCaseTests

    Private ReadOnly cc As CorrosionCase

    ''' <summary>A new case from the default document, registered as the program does.</summary>
    Public Sub New()
        ' A GUID in "N" form (32 hex digits) keeps each test's case name unique in the shared
        ' mctests folder. Unlike BareCase, these tests load the settings before the case is built.
        AbstractModel.isLicenseValid = True
        DataController.setupUnitSystem()
        DataController.loadSettings()
        cc = New CorrosionCase("Case" & Guid.NewGuid().ToString("N"), IO.Path.Combine(IO.Path.GetTempPath(), "mctests"), AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(cc)
    End Sub

    <Fact>
    Public Sub EachFlowTypeBuildsItsFlowModelWhoseWaterVelocityFollowsFromFlowRateAndDiameter()
        ' Index 0 of the flow-type options is skipped; every other index must build the model
        ' whose class name is the matching FLOW_TYPE_OPTIONS_TAGS entry.
        For flowType As Integer = 1 To NameList.FLOW_TYPE_OPTIONS.Length - 1
            cc.selectFlowType(flowType, False)
            Dim flow As FlowModel = cc.getModel(NameList.MODEL_NAME_FLOW_MODEL)
            Assert.Equal(NameList.FLOW_TYPE_OPTIONS_TAGS(flowType), flow.GetType().Name)

            ' With input type 1 and 864 m³/d, v = 0.01 / (π · 0.1² / 4) = 0.01 / 0.007854 ≈ 1.2732
            ' m/s, checked to 6 decimals.
            flow.getParameter(NameList.INPUT_TYPE).setValue(1)
            flow.getParameter(NameList.WATER_FLOW_RATE).setValue(864.0)
            flow.doCalculation()
            ' 864 m³/d = 0.01 m³/s through the default 0.1 m pipe.
            Assert.Equal(0.01 / (Math.PI * 0.1 ^ 2 / 4), flow.getWaterLayerVelocity(), 6)
        Next
    End Sub

    <Fact>
    Public Sub TopOfLineBuildsTheCondensationModelThatGivesACondensationRate()
        ' Flow type 3 is chosen before corrosion type 2, and the flow model is calculated before
        ' the condensation model.
        cc.selectFlowType(3, False)
        cc.selectCorrosionType(2)
        Dim condensation As AbstractModel = cc.getModel(NameList.MODEL_NAME_CONDENSATION)
        cc.getModel(NameList.MODEL_NAME_FLOW_MODEL).doCalculation()
        condensation.doCalculation()

        ' Saturated gas at 60 °C over a wall cooled from outside at 10 °C.
        Assert.InRange(condensation.getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue(), 10.0, 60.0)
        ' Both results are only bounded: the interface temperature must lie between the wall and
        ' gas temperatures, and the rate between 0.01 and 5.0.
        Assert.InRange(condensation.getParameter(NameList.CONDENSATION_RATE).getDoubleValue(), 0.01, 5.0)
    End Sub

    <Fact>
    Public Sub EachSimulationTypeBuildsItsCorrosionModel()
        cc.selectFlowType(1, False)
        cc.selectCorrosionType(1)
        ' Entry 0 is never read because the loop starts at 1; entries 1 to 3 name the model class
        ' expected for each simulation type.
        Dim expected As String() = {"", "MulticorpModel", "BatchModel", "LineModel"}
        For simuType As Integer = 1 To NameList.SIMU_TYPE_OPTIONS.Length - 1
            cc.selectSimulationType(simuType, False)
            Assert.Equal(expected(simuType), cc.getModel(NameList.MODEL_NAME_CORROSION_MODEL).GetType().Name)
        Next
    End Sub

End Class
