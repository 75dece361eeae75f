Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports Xunit

Public Class CaseTests

    Private ReadOnly cc As CorrosionCase

    ''' <summary>A new case from the default document, registered as the program does.</summary>
    Public Sub New()
        AbstractModel.isLicenseValid = True
        DataController.setupUnitSystem()
        DataController.loadSettings()
        cc = New CorrosionCase("Case" & Guid.NewGuid().ToString("N"), IO.Path.Combine(IO.Path.GetTempPath(), "mctests"), AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(cc)
    End Sub

    <Fact>
    Public Sub EachFlowTypeBuildsItsFlowModelWhoseWaterVelocityFollowsFromFlowRateAndDiameter()
        For flowType As Integer = 1 To NameList.FLOW_TYPE_OPTIONS.Length - 1
            cc.selectFlowType(flowType, False)
            Dim flow As FlowModel = cc.getModel(NameList.MODEL_NAME_FLOW_MODEL)
            Assert.Equal(NameList.FLOW_TYPE_OPTIONS_TAGS(flowType), flow.GetType().Name)

            flow.getParameter(NameList.INPUT_TYPE).setValue(1)
            flow.getParameter(NameList.WATER_FLOW_RATE).setValue(864.0)
            flow.doCalculation()
            ' 864 m³/d = 0.01 m³/s through the default 0.1 m pipe.
            Assert.Equal(0.01 / (Math.PI * 0.1 ^ 2 / 4), flow.getWaterLayerVelocity(), 6)
        Next
    End Sub

    <Fact>
    Public Sub TopOfLineBuildsTheCondensationModelThatGivesACondensationRate()
        cc.selectFlowType(3, False)
        cc.selectCorrosionType(2)
        Dim condensation As AbstractModel = cc.getModel(NameList.MODEL_NAME_CONDENSATION)
        cc.getModel(NameList.MODEL_NAME_FLOW_MODEL).doCalculation()
        condensation.doCalculation()

        ' Saturated gas at 60 °C over a wall cooled from outside at 10 °C.
        Assert.InRange(condensation.getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue(), 10.0, 60.0)
        Assert.InRange(condensation.getParameter(NameList.CONDENSATION_RATE).getDoubleValue(), 0.01, 5.0)
    End Sub

    <Fact>
    Public Sub EachSimulationTypeBuildsItsCorrosionModel()
        cc.selectFlowType(1, False)
        cc.selectCorrosionType(1)
        Dim expected As String() = {"", "MulticorpModel", "BatchModel", "LineModel"}
        For simuType As Integer = 1 To NameList.SIMU_TYPE_OPTIONS.Length - 1
            cc.selectSimulationType(simuType, False)
            Assert.Equal(expected(simuType), cc.getModel(NameList.MODEL_NAME_CORROSION_MODEL).GetType().Name)
        Next
    End Sub

End Class
