<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class multicorpWindowShell
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(multicorpWindowShell))
        Me.menuStrip = New System.Windows.Forms.MenuStrip()
        Me.fileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.newCaseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.openMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveAsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.exportMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.flotoolsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.caseFileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.settingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveSettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.fileSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.exitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.simulationMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.runMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.addSectionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pauseMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.continueMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.stopMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.licenceMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.activationsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.deactivateMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.statusStrip = New System.Windows.Forms.StatusStrip()
        Me.statusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.splitTop = New System.Windows.Forms.SplitContainer()
        Me.processTree = New System.Windows.Forms.TreeView()
        Me.stateImages = New System.Windows.Forms.ImageList(Me.components)
        Me.splitEditor = New System.Windows.Forms.SplitContainer()
        Me.paramEditor = New System.Windows.Forms.TableLayoutPanel()
        Me.plotArea = New PlotArea()
        Me.traceBox = New System.Windows.Forms.TextBox()
        Me.menuStrip.SuspendLayout()
        Me.statusStrip.SuspendLayout()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.splitTop.Panel1.SuspendLayout()
        Me.splitTop.Panel2.SuspendLayout()
        Me.splitTop.SuspendLayout()
        Me.splitEditor.Panel1.SuspendLayout()
        Me.splitEditor.Panel2.SuspendLayout()
        Me.splitEditor.SuspendLayout()
        Me.SuspendLayout()
        '
        'menuStrip
        '
        Me.menuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileMenu, Me.simulationMenu, Me.licenceMenu})
        Me.menuStrip.Location = New System.Drawing.Point(0, 0)
        Me.menuStrip.Name = "menuStrip"
        Me.menuStrip.Size = New System.Drawing.Size(1000, 24)
        '
        'fileMenu
        '
        Me.fileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.newCaseMenuItem, Me.openMenuItem, Me.saveMenuItem, Me.saveAsMenuItem, Me.exportMenuItem, Me.flotoolsMenuItem, Me.caseFileMenuItem, Me.settingsMenuItem, Me.saveSettingsMenuItem, Me.fileSeparator, Me.exitMenuItem})
        Me.fileMenu.Name = "fileMenu"
        Me.fileMenu.Text = "&File"
        '
        'newCaseMenuItem
        '
        Me.newCaseMenuItem.Enabled = False
        Me.newCaseMenuItem.Name = "newCaseMenuItem"
        Me.newCaseMenuItem.Text = "&New case..."
        '
        'openMenuItem
        '
        Me.openMenuItem.Enabled = False
        Me.openMenuItem.Name = "openMenuItem"
        Me.openMenuItem.Text = "&Open..."
        '
        'saveMenuItem
        '
        Me.saveMenuItem.Enabled = False
        Me.saveMenuItem.Name = "saveMenuItem"
        Me.saveMenuItem.Text = "&Save"
        '
        'saveAsMenuItem
        '
        Me.saveAsMenuItem.Enabled = False
        Me.saveAsMenuItem.Name = "saveAsMenuItem"
        Me.saveAsMenuItem.Text = "Save &As..."
        '
        'exportMenuItem
        '
        Me.exportMenuItem.Enabled = False
        Me.exportMenuItem.Name = "exportMenuItem"
        Me.exportMenuItem.Text = "&Export to Excel"
        '
        'flotoolsMenuItem
        '
        Me.flotoolsMenuItem.Enabled = False
        Me.flotoolsMenuItem.Name = "flotoolsMenuItem"
        Me.flotoolsMenuItem.Text = "&Flotools report..."
        '
        'caseFileMenuItem
        '
        Me.caseFileMenuItem.Enabled = False
        Me.caseFileMenuItem.Name = "caseFileMenuItem"
        Me.caseFileMenuItem.Text = "&Case file..."
        '
        'settingsMenuItem
        '
        Me.settingsMenuItem.Enabled = False
        Me.settingsMenuItem.Name = "settingsMenuItem"
        Me.settingsMenuItem.Text = "Se&ttings"
        '
        'saveSettingsMenuItem
        '
        Me.saveSettingsMenuItem.Enabled = False
        Me.saveSettingsMenuItem.Name = "saveSettingsMenuItem"
        Me.saveSettingsMenuItem.Text = "Save settin&gs"
        '
        'exitMenuItem
        '
        Me.exitMenuItem.Name = "exitMenuItem"
        Me.exitMenuItem.Text = "E&xit"
        '
        'simulationMenu
        '
        Me.simulationMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.runMenuItem, Me.pauseMenuItem, Me.continueMenuItem, Me.stopMenuItem, Me.addSectionMenuItem})
        Me.simulationMenu.Name = "simulationMenu"
        Me.simulationMenu.Text = "&Simulation"
        '
        'runMenuItem
        '
        Me.runMenuItem.Enabled = False
        Me.runMenuItem.Name = "runMenuItem"
        Me.runMenuItem.Text = "&Run"
        '
        'addSectionMenuItem
        '
        Me.addSectionMenuItem.Enabled = False
        Me.addSectionMenuItem.Name = "addSectionMenuItem"
        Me.addSectionMenuItem.Text = "&Add pipe section"
        '
        'pauseMenuItem
        '
        Me.pauseMenuItem.Enabled = False
        Me.pauseMenuItem.Name = "pauseMenuItem"
        Me.pauseMenuItem.Text = "&Pause"
        '
        'continueMenuItem
        '
        Me.continueMenuItem.Enabled = False
        Me.continueMenuItem.Name = "continueMenuItem"
        Me.continueMenuItem.Text = "&Continue"
        '
        'stopMenuItem
        '
        Me.stopMenuItem.Enabled = False
        Me.stopMenuItem.Name = "stopMenuItem"
        Me.stopMenuItem.Text = "S&top"
        '
        'licenceMenu
        '
        Me.licenceMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.activationsMenuItem, Me.deactivateMenuItem})
        Me.licenceMenu.Name = "licenceMenu"
        Me.licenceMenu.Text = "&Licence"
        '
        'activationsMenuItem
        '
        Me.activationsMenuItem.Enabled = False
        Me.activationsMenuItem.Name = "activationsMenuItem"
        Me.activationsMenuItem.Text = "List &activations"
        '
        'deactivateMenuItem
        '
        Me.deactivateMenuItem.Enabled = False
        Me.deactivateMenuItem.Name = "deactivateMenuItem"
        Me.deactivateMenuItem.Text = "&Deactivate this machine"
        '
        'statusStrip
        '
        Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusLabel})
        Me.statusStrip.Location = New System.Drawing.Point(0, 678)
        Me.statusStrip.Name = "statusStrip"
        Me.statusStrip.Size = New System.Drawing.Size(1000, 22)
        '
        'statusLabel
        '
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Text = "Case commands are disabled until the licence check has passed."
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.Location = New System.Drawing.Point(0, 24)
        Me.splitMain.Name = "splitMain"
        Me.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.splitMain.Panel1.Controls.Add(Me.splitTop)
        Me.splitMain.Panel2.Controls.Add(Me.traceBox)
        Me.splitMain.Size = New System.Drawing.Size(1000, 654)
        Me.splitMain.SplitterDistance = 460
        '
        'splitTop
        '
        Me.splitTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitTop.Location = New System.Drawing.Point(0, 0)
        Me.splitTop.Name = "splitTop"
        Me.splitTop.Panel1.Controls.Add(Me.processTree)
        Me.splitTop.Panel2.Controls.Add(Me.splitEditor)
        Me.splitTop.Size = New System.Drawing.Size(1000, 460)
        Me.splitTop.SplitterDistance = 300
        '
        'splitEditor
        '
        Me.splitEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitEditor.Name = "splitEditor"
        Me.splitEditor.Panel1.AutoScroll = True
        Me.splitEditor.Panel1.Controls.Add(Me.paramEditor)
        Me.splitEditor.Panel2.Controls.Add(Me.plotArea)
        Me.splitEditor.Size = New System.Drawing.Size(696, 460)
        Me.splitEditor.SplitterDistance = 340
        '
        'plotArea
        '
        Me.plotArea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.plotArea.Name = "plotArea"
        '
        'processTree
        '
        Me.processTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.processTree.HideSelection = False
        Me.processTree.ImageIndex = 0
        Me.processTree.ImageList = Me.stateImages
        Me.processTree.Name = "processTree"
        Me.processTree.SelectedImageIndex = 0
        Me.processTree.ShowNodeToolTips = True
        '
        'stateImages
        '
        Me.stateImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.stateImages.ImageSize = New System.Drawing.Size(12, 12)
        '
        'paramEditor
        '
        Me.paramEditor.AutoSize = True
        Me.paramEditor.ColumnCount = 3
        Me.paramEditor.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.paramEditor.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.paramEditor.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.paramEditor.Dock = System.Windows.Forms.DockStyle.Top
        Me.paramEditor.Name = "paramEditor"
        '
        'traceBox
        '
        Me.traceBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.traceBox.Font = New System.Drawing.Font("Monospace", 8.25!)
        Me.traceBox.Multiline = True
        Me.traceBox.Name = "traceBox"
        Me.traceBox.ReadOnly = True
        Me.traceBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.traceBox.WordWrap = False
        '
        'multicorpWindowShell
        '
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.Controls.Add(Me.splitMain)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.menuStrip)
        Me.MainMenuStrip = Me.menuStrip
        Me.Name = "multicorpWindowShell"
        Me.Text = resources.GetString("$this.Text")
        Me.menuStrip.ResumeLayout(False)
        Me.menuStrip.PerformLayout()
        Me.statusStrip.ResumeLayout(False)
        Me.statusStrip.PerformLayout()
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        Me.splitMain.Panel2.PerformLayout()
        Me.splitMain.ResumeLayout(False)
        Me.splitTop.Panel1.ResumeLayout(False)
        Me.splitTop.Panel2.ResumeLayout(False)
        Me.splitTop.ResumeLayout(False)
        Me.splitEditor.Panel1.ResumeLayout(False)
        Me.splitEditor.Panel1.PerformLayout()
        Me.splitEditor.Panel2.ResumeLayout(False)
        Me.splitEditor.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents menuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents fileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents newCaseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents openMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents saveMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents saveAsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents exportMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents flotoolsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents caseFileMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents settingsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents saveSettingsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents fileSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents exitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents simulationMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents runMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents addSectionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pauseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents continueMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stopMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents licenceMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents activationsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents deactivateMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents statusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents statusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents splitTop As System.Windows.Forms.SplitContainer
    Friend WithEvents processTree As System.Windows.Forms.TreeView
    Friend WithEvents stateImages As System.Windows.Forms.ImageList
    Friend WithEvents splitEditor As System.Windows.Forms.SplitContainer
    Friend WithEvents paramEditor As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents plotArea As PlotArea
    Friend WithEvents traceBox As System.Windows.Forms.TextBox
End Class
