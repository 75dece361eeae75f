Imports System.IO
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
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

End Class
