Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports Xunit

''' <summary>The shipped default document, case files and the Excel export.</summary>
Public Class FileTests

    ' The code joins paths with "\" (MONO_IOMAP=all maps them).
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "mcfiles", Guid.NewGuid().ToString("N")) & "\"

    ''' <summary>
    ''' Every test starts with the licence flag, the unit system and the settings in place; cases
    ''' are built in a GUID-named folder, so runs do not share files.
    ''' </summary>
    Public Sub New()
        AbstractModel.isLicenseValid = True
        DataController.setupUnitSystem()
        DataController.loadSettings()
    End Sub

    ''' <summary>A new case with defaults: flow, corrosion and simulation type chosen, 25 °C, pH 5.5, 2 m³/d water.</summary>
    Private Function NewCase() As CorrosionCase
        ' The case is registered before the select calls, and each type is set to 1 before values
        ' are set on its flow and chemistry models.
        Dim cc As New CorrosionCase("Case1", dir, AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(cc)
        cc.selectFlowType(1, False)
        cc.selectCorrosionType(1)
        cc.selectSimulationType(1, False)
        cc.getParameter(NameList.TEMPERATURE).setValue(25.0)
        cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_FLOW_RATE).setValue(2.0)
        cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.PH).setValue(5.5)
        Return cc
    End Function

    <Fact>
    Public Sub EveryModelOfTheDefaultDocumentBuildsWithItsParameters()
        ' The corrosion models read the current case when they are built.
        DataController.setCorrosionCase(New CorrosionCase("Case1", dir, AggregateModel.CaseAction.CREATE))
        ' Each Model element of the default document is built through ProtoManager by its name and
        ' must have the class that the document names.
        For Each m In DataController.getDefaultXDoc().Root.Elements("Model")
            Dim model As AbstractModel = ProtoManager.getProtoManager().getModel(m.@name)
            Assert.Equal(m.@className, model.GetType().FullName)
            For Each p In m.Elements("Parameter")
                Assert.True(model.getParameter(p.@name) IsNot Nothing, m.@name & ": " & p.@name)
                ' EndsWith(".param.Parameter") matches only the plain Parameter class; names such
                ' as "….param.OptionParameter" end differently and skip the default check. The
                ' default is parsed with the invariant culture, so a value such as "0.5" reads the
                ' same under any locale.
                If p.@className.EndsWith(".param.Parameter") Then Assert.Equal(Double.Parse(p.@defaultValue, Globalization.CultureInfo.InvariantCulture), model.getParameter(p.@name).getDoubleValue(), 6)
            Next
            ' Members of ParamGroup and ParamTable elements are reached by the group name plus the
            ' parameter name.
            For Each g In m.Elements().Where(Function(e) e.Name = "ParamGroup" OrElse e.Name = "ParamTable")
                Assert.NotNull(model.getParamGroup(g.@name))
                For Each p In g.Elements("Parameter")
                    Assert.NotNull(model.getParameter(g.@name, p.@name))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub ACaseSavedToAnArchiveOrAsItsInputReadsBackEqual()
        Dim cc = NewCase()
        cc.save(False, False)
        Dim archive = dir & "Case1" & NameList.MULTICORP_ARCHIVE_FILE_EXT
        Dim input = dir & "Case1" & NameList.MULTICORP_INPUT_FILE_EXT
        ' Saving leaves exactly one .mcinput in the file manager's temp folder, or Single fails.
        ' Copying it next to the case gives a second file from which the same case can be opened.
        File.Copy(Directory.GetFiles(cc.fileManager.mtempFolderPath, "*.mcinput").Single(), input)

        For Each file In {archive, input}
            ' Both files must give back every value NewCase set, and simulation type 1 must
            ' rebuild a MulticorpModel.
            Dim reopened As New CorrosionCase(file, AggregateModel.CaseAction.OPEN)
            Assert.Equal(25.0, reopened.getParameter(NameList.TEMPERATURE).getDoubleValue(), 6)
            Assert.Equal(1, reopened.getParameter(NameList.SIMU_TYPE).getIntegerValue())
            Assert.Equal(2.0, reopened.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.WATER_FLOW_RATE).getDoubleValue(), 6)
            Assert.Equal(5.5, reopened.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.PH).getDoubleValue(), 6)
            Assert.Equal("MulticorpModel", reopened.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).GetType().Name)
        Next

        ' A case saved before its simulation type is chosen opens again.
        Dim unchosen As New CorrosionCase("Case2", dir, AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(unchosen)
        unchosen.selectFlowType(1, False)
        unchosen.selectCorrosionType(1)
        unchosen.save(False, False)
        Assert.Equal(0, New CorrosionCase(dir & "Case2" & NameList.MULTICORP_ARCHIVE_FILE_EXT, AggregateModel.CaseAction.OPEN).getParameter(NameList.SIMU_TYPE).getIntegerValue())
        ' So does one saved before its flow type is chosen.
        Dim noFlow As New CorrosionCase("Case3", dir, AggregateModel.CaseAction.CREATE)
        DataController.setCorrosionCase(noFlow)
        noFlow.selectCorrosionType(1)
        noFlow.save(False, False)
        Assert.Equal(0, New CorrosionCase(dir & "Case3" & NameList.MULTICORP_ARCHIVE_FILE_EXT, AggregateModel.CaseAction.OPEN).getParameter(NameList.FLOW_TYPE).getIntegerValue())
    End Sub

    <Fact>
    Public Sub AParametricCaseReopensWithItsSweepAndALineCaseReopens()
        Dim cc = NewCase()
        ' Simulation type 2 gives a MultiPlexModel. Its temperature sweep of 40 to 80 in 3 points
        ' has a step of (80 − 40) / (3 − 1) = 20, giving 40, 60 and 80.
        cc.selectSimulationType(2, False)
        Dim batch As MultiPlexModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        Dim t As LinearRangeParameter = batch.getParameter(NameList.TEMPERATURE & "(V)")
        t.XMLInputNode = <VaryingParameter isVisible="true" minValue="40" maxValue="80" numOfPoints="3"/>
        t.readParamInputAttributes()
        batch.onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), New List(Of LinearRangeParameter))
        cc.save(False, False)
        Dim archive = dir & "Case1" & NameList.MULTICORP_ARCHIVE_FILE_EXT

        Dim reopened As New CorrosionCase(archive, AggregateModel.CaseAction.OPEN)
        Dim sweep = CType(reopened.getModel(NameList.MODEL_TYPE_CORROSION_MODEL), MultiPlexModel).getVaryingParameters().Single()
        ' Same, not Equal: the reopened sweep must point at the reopened case's own temperature
        ' parameter object.
        Assert.Same(reopened.getParameter(NameList.TEMPERATURE), sweep.BaseParam)
        Assert.Equal({40.0, 60.0, 80.0}, sweep.getValues())
        DataController.setCorrosionCase(reopened)
        ' The reopened case is registered before its type is switched to 3; saved over the same
        ' archive, it must then reopen as a LineModel.
        reopened.selectSimulationType(3, False)
        reopened.save(False, False)
        Assert.Equal("LineModel", New CorrosionCase(archive, AggregateModel.CaseAction.OPEN).getModel(NameList.MODEL_TYPE_CORROSION_MODEL).GetType().Name)
    End Sub

    <Fact>
    Public Sub AFileThatIsNoCaseDoesNotOpen()
        ' The folder is created here because no case has been built in it yet, and
        ' File.WriteAllText does not create folders.
        Directory.CreateDirectory(dir)
        File.WriteAllText(dir & "notes.mcinput", "no case")
        Assert.Throws(Of MulticorpException)(Function() New CorrosionCase(dir & "notes.mcinput", AggregateModel.CaseAction.OPEN))
    End Sub

    <Fact>
    Public Sub TheExportWritesTheCaseInputsAndResultsIntoAWorkbookNextToTheCase()
        Dim cc = NewCase()
        Dim run As CorrosionModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        ' A step delay of 0 lets the run finish quickly; SpinUntil waits at most 30000 ms for the
        ' Done state.
        MulticorpEngine.Engine.StepDelay = 0
        run.starSimulation()
        SpinWait.SpinUntil(Function() run.SimulationState = CorrosionModel.SIMULATION_STATE.Done, 30000)
        ' The current results are loaded into the result model before the case is written into the
        ' workbook.
        CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), CorrosionResult).loadCurrentData()
        ' The object comes from MulticorpRunner.createObject under the Excel.Application ProgId.
        ' The case is written from row 1, column 1 of the first sheet, and the book is saved next
        ' to the input file with the Excel extension.
        Dim excel As Microsoft.Office.Interop.Excel.Application = MulticorpRunner.createObject("Excel.Application")
        cc.fileManager.ExcelBook = excel.Workbooks.Add()
        cc.writeInExcel(cc.fileManager.ExcelBook.Worksheets(1), 1, 1)
        Dim book = Path.ChangeExtension(cc.fileManager.InputFilePath, CStr(NameList.EXCEL_FILE_EXT))
        cc.fileManager.ExcelBook.SaveAs(book)

        Dim ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
        ' Maps each sheet's name to the texts of its Data elements in document order, which the
        ' workbook writes row by row, left to right; a repeated sheet name would make ToDictionary
        ' throw.
        Dim sheets = XDocument.Load(book).Descendants(ss + "Worksheet").ToDictionary(Function(w) w.Attribute(ss + "Name").Value,
                                                                                    Function(w) w.Descendants(ss + "Data").Select(Function(d) d.Value).ToList())
        Assert.Contains("Case1", sheets("Sheet1"))
        Assert.Contains(cc.getParameter(NameList.TEMPERATURE).DisplayName, sheets("Sheet1"))
        ' If the temperature reaches the workbook as a number, the "R" format writes 25.0 as "25",
        ' so the plain string matches.
        Assert.Contains("25", sheets("Sheet1"))
        ' SIM DATA: the header, the units, then time and corrosion rate of each step.
        Dim data = sheets(NameList.SIM_DATA_PREFIX)
        Assert.Equal({NameList.SIMU_TIME, NameList.CORROSION_RATE}, data.Take(2))
        ' After "mm/y", the second units cell, come the first step's time and then its corrosion
        ' rate, so IndexOf + 2 picks that rate; it must lie between 0.1 and 20 inclusive.
        Assert.InRange(Double.Parse(data(data.IndexOf("mm/y") + 2), Globalization.CultureInfo.InvariantCulture), 0.1, 20.0)
    End Sub

End Class
