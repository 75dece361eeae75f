Imports System.IO
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.process
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.process
Imports MulticorpEngine
Imports Xunit

' The main window under Xvfb, not shown: the licence check (on Shown) does not run.
Public Class ShellTests

    <Fact>
    Public Sub CaseCommandsStayDisabledWhileTheGateIsClosed()
        ' With the global flag False, the new window must keep every case, run and activation
        ' command disabled and show a licence message in the status bar.
        AbstractModel.isLicenseValid = False
        Using w As New multicorpWindowShell()
            ' Takes only the first level of drop-down items under each top-level menu, so Single
            ' needs each command name to appear exactly once at that level.
            Dim items = w.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)())
            For Each name In {"newCaseMenuItem", "openMenuItem", "saveMenuItem", "saveAsMenuItem", "exportMenuItem", "runMenuItem", "stopMenuItem", "activationsMenuItem", "deactivateMenuItem"}
                Assert.False(items.Single(Function(i) i.Name = name).Enabled)
            Next
            ' Items(0) is the first status item; the check is case-sensitive and expects this
            ' spelling.
            Assert.Contains("licence", w.Controls.OfType(Of StatusStrip)().Single().Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AFlowTypeChosenInTheEditorBuildsTheFlowModelAndItsNode()
        AbstractModel.isLicenseValid = True
        MulticorpRunner.initialize()
        Using w As New multicorpWindowShell()
            ' Each case gets its own new temp folder, and the trailing backslash marks the path as
            ' a folder.
            w.setCase(New CorrosionCase("flow", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "\", AggregateModel.CaseAction.CREATE))
            ' Setting the index in code raises the combo's selection event as a user's pick would,
            ' which must create the flow model in the case and exactly one FlowProcNode in the
            ' process tree.
            CType(Editor(w, NameList.FLOW_TYPE), ComboBox).SelectedIndex = 1
            Assert.NotNull(DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Assert.Single(CType(Editor(w, "processTree"), TreeView).Nodes.OfType(Of FlowProcNode)())
        End Using
    End Sub

    <Fact>
    Public Sub ASweepAndASectionEnteredInTheWindowReachTheParametricAndLineRuns()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            Dim batch As MultiPlexModel = OpenSimulation(w, 2)
            Type(w, NameList.TEMPERATURE & "(V)", "40 80 3")
            ' OnLeave is protected, so reflection calls it to commit the typed sweep as leaving
            ' the box would; 40 80 3 means 40 to 80 in three points, which gives 40, 60 and 80.
            GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Editor(w, NameList.TEMPERATURE & "(V)"), {EventArgs.Empty})
            Assert.Equal({40.0, 60.0, 80.0}, batch.getVaryingParameters().Single().getValues())

            Dim tree = CType(Editor(w, "processTree"), TreeView)
            ' The first top-level node is selected before the run type is changed to index 3, the
            ' line run.
            tree.SelectedNode = tree.Nodes(0)
            CType(Editor(w, NameList.SIMU_TYPE), ComboBox).SelectedIndex = 3
            ' Adding a section to the default pipeline must leave exactly two sections.
            Click(w, "addSectionMenuItem")
            Assert.Equal(2, CType(DataController.getCorrosionCase().getModel(NameList.MODEL_NAME_PIPELINE), AbstractPipeline).getAllSections().Length)
        End Using
    End Sub

    ''' <summary>A new case in the window with water flow, the first corrosion type and the run type chosen in the editor, the Simulation node selected.</summary>
    Private Shared Function OpenSimulation(ByVal w As multicorpWindowShell, ByVal simuType As Integer) As CorrosionModel
        MulticorpRunner.initialize()
        w.setCase(New CorrosionCase("shell", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "\", AggregateModel.CaseAction.CREATE))
        ' Flow type, corrosion type and run type are set in this order; the run type index comes
        ' from the caller, with 1 for a point run, 2 for a parametric run and 3 for a line run in
        ' these tests.
        CType(Editor(w, NameList.FLOW_TYPE), ComboBox).SelectedIndex = 1
        CType(Editor(w, NameList.CORROSION_TYPE), ComboBox).SelectedIndex = 1
        CType(Editor(w, NameList.SIMU_TYPE), ComboBox).SelectedIndex = simuType
        Dim tree = CType(Editor(w, "processTree"), TreeView)
        Dim created = {w.Handle, tree.Handle} ' a tree with a handle raises AfterSelect; the window's handle lets runs report back
        ' Selecting the node raises AfterSelect on the tree, which has a handle, and the tests
        ' then find the run's editor rows by name.
        tree.SelectedNode = SimulationNode(w)
        ' Callers that assign this to MultiPlexModel rely on the parametric run type having
        ' produced that kind of model; any other model type fails the cast.
        Return DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
    End Function

    Private Shared Function Editor(ByVal w As Form, ByVal name As String) As Control
        ' Searches all nested controls; Single throws when the name matches no control or more
        ' than one.
        Return w.Controls.Find(name, True).Single()
    End Function

    Private Shared Function SimulationNode(ByVal w As Form) As SimulationProcNode
        Return CType(Editor(w, "processTree"), TreeView).Nodes.OfType(Of SimulationProcNode)().Single()
    End Function

    ''' <summary>Text typed into an editor box; the box keeps the focus (no Leave).</summary>
    Private Shared Sub Type(ByVal w As Form, ByVal name As String, ByVal text As String)
        Dim box = CType(Editor(w, name), TextBox)
        box.Text = text
        ' Modified marks the text as typed, so code that commits an edit on Leave or before a
        ' command sees it as pending.
        box.Modified = True
    End Sub

    ''' <summary>Clicks a menu command, enabled as the passed licence check does.</summary>
    Private Shared Sub Click(ByVal w As Form, ByVal name As String)
        Dim item = w.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)()).Single(Function(i) i.Name = name)
        ' PerformClick does nothing on a disabled item, so the item is enabled first.
        item.Enabled = True
        item.PerformClick()
    End Sub

    ''' <summary>Lets the window handle its messages until the condition holds.</summary>
    Private Shared Function Until(ByVal condition As Func(Of Boolean)) As Boolean
        ' Pumps messages between checks so that events posted to the UI thread, such as run
        ' progress, are handled; it gives up and returns False after thirty seconds.
        Return Threading.SpinWait.SpinUntil(Function()
                                                Application.DoEvents()
                                                Return condition()
                                            End Function, 30000)
    End Function

    <Fact>
    Public Sub APendingEditReachesTheMenuCommandAndASweepRowActsOnItsOwnModel()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            Dim batch As MultiPlexModel = OpenSimulation(w, 2)
            Type(w, NameList.TEMPERATURE & "(V)", "40 80 3")
            ' Save is clicked while the sweep box still holds the edit, so the command itself must
            ' commit the pending text before it acts.
            Click(w, "saveMenuItem")
            Assert.Equal({40.0, 60.0, 80.0}, batch.getVaryingParameters().Single().getValues())

            ' The row is kept, and a second case is set before the row's Leave runs: the edit
            ' typed for the first case must still reach the first batch model, giving 20, 30 and
            ' 40, with no cast error in the status bar.
            Dim row = Editor(w, NameList.TEMPERATURE & "(V)")
            Type(w, NameList.TEMPERATURE & "(V)", "20 40 3")
            w.setCase(New CorrosionCase("other", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "\", AggregateModel.CaseAction.CREATE))
            GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(row, {EventArgs.Empty})
            Assert.Equal({20.0, 30.0, 40.0}, batch.getVaryingParameters().Single().getValues())
            Assert.DoesNotContain("cast", w.Controls.OfType(Of StatusStrip)().Single().Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheEditorShowsTheOutputsOfAFinishedRun()
        AbstractModel.isLicenseValid = True
        ' Zero step delay lets the engine run without pauses, so the run finishes quickly.
        Engine.StepDelay = 0
        Using w As New multicorpWindowShell()
            Dim model = OpenSimulation(w, 1)
            ' The run counts as finished once the simulated time box shows the same 3 that is
            ' typed here.
            Type(w, NameList.SIMU_DURATION, "3")
            Click(w, "runMenuItem")
            Assert.True(Until(Function() Editor(w, NameList.SIMU_TIME).Text = "3"))
            Dim rate As Parameter = model.getParameter(NameList.CORROSION_RATE)
            ' The rate box must show the model's own value, formatted in its current unit.
            Assert.Equal(rate.getViewValue(rate.getCurrentUnit()), Editor(w, NameList.CORROSION_RATE).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnOutputOptionCheckedInTheEditorIsSelected()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            Dim model = OpenSimulation(w, 1)
            Dim list = CType(Editor(w, NameList.OUTPUT_OPTIONS), CheckedListBox)
            ' Checking the item sets the model's output options to its text and must mark the
            ' second child of the Simulation node Success; unchecking it leaves an empty string.
            list.SetItemChecked(list.Items.IndexOf("Fe2+"), True)
            Assert.Equal("Fe2+", model.getOutputOptions().getStringValue())
            Assert.Equal(AbstractModel.ModelState.Success, CType(SimulationNode(w).Nodes(1), ProcessNode).getState())
            list.SetItemChecked(list.Items.IndexOf("Fe2+"), False)
            Assert.Equal("", model.getOutputOptions().getStringValue())
        End Using
    End Sub

    <Fact>
    Public Sub PauseContinueAndStopActOnTheRun()
        AbstractModel.isLicenseValid = True
        ' A 20 step delay keeps the run going long enough to pause it while it is Running.
        Engine.StepDelay = 20
        Using w As New multicorpWindowShell()
            Dim model = OpenSimulation(w, 1)
            Dim state = Function() CType(model.SimulationState, CorrosionModel.SIMULATION_STATE)
            Click(w, "runMenuItem")
            Assert.True(Until(Function() Engine.State = Engine.RunState.Running))
            Click(w, "pauseMenuItem")
            ' Pause and Continue are checked at once, without waiting, so they must take effect
            ' during the click; only the stop waits for the engine to reach Destroyed.
            Assert.Equal(Engine.RunState.Paused, Engine.State)
            Assert.Equal(CorrosionModel.SIMULATION_STATE.Paused, state())
            Click(w, "continueMenuItem")
            Assert.Equal(CorrosionModel.SIMULATION_STATE.Running, state())
            Click(w, "stopMenuItem")
            Assert.True(Until(Function() Engine.State = Engine.RunState.Destroyed))
            Assert.Equal(CorrosionModel.SIMULATION_STATE.Stopped, state())
            ' A stopped run must leave the rate box reading 0.
            Assert.Equal("0", Editor(w, NameList.CORROSION_RATE).Text)
        End Using
    End Sub

    ''' <summary>Answers the next file dialog with this title as a user does: types the path and clicks Save.</summary>
    Private Shared Sub AnswerFileDialog(ByVal title As String, ByVal file As String)
        ' The dialog is modal and blocks the click, so it is answered from a timer on the UI
        ' thread, polling every 100 ms for a form with this title; the timer is disposed on the
        ' first hit, so it answers only one dialog.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title)
                                   If dialog Is Nothing Then Return
                                   timer.Dispose()
                                   ' The file name box is the first editable ComboBox whose type
                                   ' is exactly ComboBox; the type check skips subclasses.
                                   dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                   dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub ALineRunsFlotoolsReportIsWrittenWithItsLog()
        AbstractModel.isLicenseValid = True
        ' Points the report command at the flotools executable copied beside the tests.
        NameList.FLOTOOLS_EXECUTABLE = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "flotools_multicorp.exe")
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 3)
            RunToResults(w)
            ' Each report goes in its own new folder, because flotoolsreport.log is written beside
            ' it and is read back below.
            Dim report = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "line.mflo")
            Directory.CreateDirectory(Path.GetDirectoryName(report))
            ' The answer must be armed before the click, because the click does not return until
            ' the dialog closes.
            AnswerFileDialog(NameList.FLOTOOLS_REPORT_CREATE_TITLE, report)
            Click(w, "flotoolsMenuItem")
            ' Keeps only the block header lines in file order, so the blocks must all appear and
            ' in this sequence.
            Dim blocks = File.ReadAllLines(report).Where(Function(l) {"METADATA", "NETWORK", "CATALOG", "PROFILES", "TIMEPROFILES"}.Contains(l))
            Assert.Equal({"METADATA", "NETWORK", "CATALOG", "PROFILES", "TIMEPROFILES"}, blocks)
            Assert.Contains("Number of timesteps", File.ReadAllText(Path.Combine(Path.GetDirectoryName(report), "flotoolsreport.log")))
        End Using
    End Sub

    <Fact>
    Public Sub TheCaseFileIsWrittenWhereTheUserChooses()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 1)
            Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".mccase")
            AnswerFileDialog(NameList.CASE_CREATE_TITLE, file)
            Click(w, "caseFileMenuItem")
            ' The file may appear after the click returns, so the test waits for it while pumping
            ' messages.
            Assert.True(Until(Function() IO.File.Exists(file)))
            Assert.Contains(NameList.OUTPUT_OPTIONS, IO.File.ReadAllText(file))
        End Using
    End Sub

    <Fact>
    Public Sub ASettingChangedInTheEditorIsSavedAndReadOnTheNextStart()
        AbstractModel.isLicenseValid = True
        ' User settings go to a new temp file, so the next initialize reads back only what this
        ' test saved.
        DataController.USER_SETTINGS_PATH = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 1)
            Click(w, "settingsMenuItem")
            Type(w, NameList.CURVE_UPDATE_INTERVAL, "5")
            Click(w, "saveSettingsMenuItem")
        End Using
        ' A second initialize acts as the next start and must load the saved interval of 5.
        MulticorpRunner.initialize()
        Assert.Equal(5.0, CDbl(DataController.getSettingValueByName(NameList.CURVE_UPDATE_INTERVAL)))
    End Sub

    ''' <summary>Runs the case from the menu and selects the Results node once the output is loaded.</summary>
    Private Shared Function RunToResults(ByVal w As Form) As CorrosionResult
        ' The run reports through the UI thread, so the wait on hasData pumps messages; the
        ' Results node is selected only once data exists.
        Engine.StepDelay = 0
        Click(w, "runMenuItem")
        Dim result As CorrosionResult = DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
        Assert.True(Until(Function() result.hasData()))
        CType(Editor(w, "processTree"), TreeView).SelectedNode = ResultsNode(w)
        Return result
    End Function

    Private Shared Function ResultsNode(ByVal w As Form) As PostProcNode
        Return CType(Editor(w, "processTree"), TreeView).Nodes.OfType(Of PostProcNode)().Single()
    End Function

    Private Shared Function Plot(ByVal w As Form) As ScatterPlot
        Return CType(Editor(w, "plotArea"), PlotArea).Plot
    End Function

    ''' <summary>The plot area holds the data set's points, and Select Data and Display are done.</summary>
    Private Shared Sub AssertDrawn(ByVal w As Form, ByVal expected As Series)
        ' Only the first plotted series is compared, and children 1 and 2 of the Results node,
        ' Select Data and Display, must both reach COMPLETE.
        Assert.Equal(expected.getXValues(), Plot(w).getSeries()(0).getXValues())
        Assert.Equal(expected.getYValues(), Plot(w).getSeries()(0).getYValues())
        Assert.All({1, 2}, Sub(i) Assert.Equal(CInt(AbstractModel.ModelState.COMPLETE), CType(ResultsNode(w).Nodes(i), ProcessNode).getState()))
    End Sub

    <Fact>
    Public Sub APointRunsCurveAndItsChosenResultAreDrawn()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            Dim model = OpenSimulation(w, 1)
            Dim result As SinglePointModelResult = RunToResults(w)
            ' Once the run is done, the plot area must show the model's own scatter plot.
            Assert.True(Until(Function() Plot(w) Is model.getScatterPlot()))
            ' The enum value is used as the combo index, so the items must follow the enum's
            ' order.
            CType(Editor(w, "Analysis Type"), ComboBox).SelectedIndex = CorrosionResult.ANALYSIS_TYPE.History
            CType(Editor(w, "Data"), ComboBox).SelectedItem = NameList.CORROSION_RATE
            AssertDrawn(w, result.getDataset(NameList.CORROSION_RATE, 0, CorrosionResult.ANALYSIS_TYPE.History))
        End Using
    End Sub

    <Fact>
    Public Sub APointRunsSpeciesCurveAtAChosenLayerAndAProfileAtTheLastOutputTimeAreDrawn()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 1)
            Dim result As SinglePointModelResult = RunToResults(w)
            Dim species = result.getSpeciesNames()(0)
            CType(Editor(w, "Analysis Type"), ComboBox).SelectedIndex = CorrosionResult.ANALYSIS_TYPE.History
            CType(Editor(w, "Data"), ComboBox).SelectedItem = NameList.CONCENTRATION
            ' Choosing concentration must select the first species without any further pick.
            Assert.Equal(species, CType(Editor(w, "Species"), ComboBox).SelectedItem)
            AssertDrawn(w, result.getDataset(NameList.CONCENTRATION, 0, CorrosionResult.ANALYSIS_TYPE.History, species))
            Dim index = CType(Editor(w, "Layer or Time"), ComboBox)
            ' In History mode the Layer or Time box holds one item per layer; in Profile mode it
            ' holds one per output loop.
            Assert.Equal(result.getNumOfLayers(), index.Items.Count)
            index.SelectedIndex = index.Items.Count - 1
            AssertDrawn(w, result.getDataset(NameList.CONCENTRATION, result.getNumOfLayers() - 1, CorrosionResult.ANALYSIS_TYPE.History, species))
            ' The last layer's curve must differ from the first layer's, so changing the index
            ' really redraws the plot.
            Assert.NotEqual(result.getDataset(NameList.CONCENTRATION, 0, CorrosionResult.ANALYSIS_TYPE.History, species).getYValues(), Plot(w).getSeries()(0).getYValues())

            CType(Editor(w, "Analysis Type"), ComboBox).SelectedIndex = CorrosionResult.ANALYSIS_TYPE.Profile
            Assert.Equal(result.getNumOfLoops(), index.Items.Count)
            index.SelectedIndex = index.Items.Count - 1
            CType(Editor(w, "Data"), ComboBox).SelectedItem = NameList.PH_FROM_SIMULATION
            AssertDrawn(w, result.getDataset(NameList.PH_FROM_SIMULATION, result.getNumOfLoops() - 1, CorrosionResult.ANALYSIS_TYPE.Profile))
        End Using
    End Sub

    <Fact>
    Public Sub AParametricRunsRateOverTheSweptTemperatureIsDrawnAtTheChosenValueOfTheSweptPh()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 2)
            Type(w, NameList.TEMPERATURE & "(V)", "40 80 3")
            ' 4 6 2 sweeps pH from 4 to 6 in two points, so the values are 4 and 6.
            Type(w, NameList.PH & "(V)", "4 6 2")
            Dim result As MultiplexModelResult = RunToResults(w)
            ' Primary sets the swept parameter on the x axis, here temperature at 40, 60 and 80.
            CType(Editor(w, "Primary"), ComboBox).SelectedItem = NameList.TEMPERATURE
            AssertDrawn(w, result.getDataSet({NameList.TEMPERATURE, ""})(0))
            Assert.Equal({40.0, 60.0, 80.0}, Plot(w).getSeries()(0).getXValues())
            Dim atPh4 = Plot(w).getSeries()(0).getYValues()
            ' Index 1 picks pH 6, and the same getDataSet call must now follow that choice, so the
            ' y values change while the x values stay.
            CType(Editor(w, NameList.PH & " value"), ComboBox).SelectedIndex = 1
            AssertDrawn(w, result.getDataSet({NameList.TEMPERATURE, ""})(0))
            Assert.NotEqual(atPh4, Plot(w).getSeries()(0).getYValues())
        End Using
    End Sub

    <Fact>
    Public Sub ALineRunsRateAlongThePipelineIsDrawn()
        AbstractModel.isLicenseValid = True
        Using w As New multicorpWindowShell()
            OpenSimulation(w, 3)
            Dim result As LineModelResult = RunToResults(w)
            ' Choosing the corrosion rate must draw it against section length, the same series the
            ' result gives.
            CType(Editor(w, "Along the pipeline"), ComboBox).SelectedItem = NameList.CORROSION_RATE
            AssertDrawn(w, result.getSeries(NameList.SECTION_LENGTH, NameList.CORROSION_RATE))
        End Using
    End Sub

End Class
