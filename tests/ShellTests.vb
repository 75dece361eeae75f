Imports System.IO
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.process
Imports Xunit

' The main window under Xvfb, not shown: the licence check (on Shown) does not run.
Public Class ShellTests

    <Fact>
    Public Sub CaseCommandsStayDisabledWhileTheGateIsClosed()
        AbstractModel.isLicenseValid = False
        Using w As New multicorpWindowShell()
            Dim items = w.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)())
            For Each name In {"newCaseMenuItem", "openMenuItem", "saveMenuItem", "saveAsMenuItem", "exportMenuItem", "runMenuItem"}
                Assert.False(items.Single(Function(i) i.Name = name).Enabled)
            Next
            Assert.Contains("licence", w.Controls.OfType(Of StatusStrip)().Single().Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AFlowTypeChosenInTheEditorBuildsTheFlowModelAndItsNode()
        AbstractModel.isLicenseValid = True
        MulticorpRunner.initialize()
        Using w As New multicorpWindowShell()
            w.setCase(New CorrosionCase("flow", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "\", AggregateModel.CaseAction.CREATE))
            CType(w.Controls.Find(NameList.FLOW_TYPE, True).Single(), ComboBox).SelectedIndex = 1
            Assert.NotNull(DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            Assert.Single(CType(w.Controls.Find("processTree", True).Single(), TreeView).Nodes.OfType(Of FlowProcNode)())
        End Using
    End Sub

    <Fact>
    Public Sub ASweepAndASectionEnteredInTheWindowReachTheParametricAndLineRuns()
        AbstractModel.isLicenseValid = True
        MulticorpRunner.initialize()
        Using w As New multicorpWindowShell()
            w.setCase(New CorrosionCase("sweep", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "\", AggregateModel.CaseAction.CREATE))
            Dim editor = Function(name As String) w.Controls.Find(name, True).Single()
            CType(editor(NameList.FLOW_TYPE), ComboBox).SelectedIndex = 1
            CType(editor(NameList.CORROSION_TYPE), ComboBox).SelectedIndex = 1
            CType(editor(NameList.SIMU_TYPE), ComboBox).SelectedIndex = 2
            Dim tree = CType(editor("processTree"), TreeView)
            Dim handle = tree.Handle ' a tree with a handle raises AfterSelect
            tree.SelectedNode = tree.Nodes.OfType(Of SimulationProcNode)().Single()
            Dim box = CType(editor(NameList.TEMPERATURE & "(V)"), TextBox)
            box.Text = "40 80 3"
            box.Modified = True
            GetType(Control).GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box, {EventArgs.Empty})
            Dim batch As MultiPlexModel = DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            Assert.Equal({40.0, 60.0, 80.0}, batch.getVaryingParameters().Single().getValues())

            tree.SelectedNode = tree.Nodes(0)
            CType(editor(NameList.SIMU_TYPE), ComboBox).SelectedIndex = 3
            Dim addSection = w.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem)()).Single(Function(i) i.Name = "addSectionMenuItem")
            addSection.Enabled = True ' as the licence check does once the window shows
            addSection.PerformClick()
            Assert.Equal(2, CType(DataController.getCorrosionCase().getModel(NameList.MODEL_NAME_PIPELINE), AbstractPipeline).getAllSections().Length)
        End Using
    End Sub

End Class
