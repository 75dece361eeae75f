Imports System.IO
Imports edu.obrelia.zalbemex.license.licensing
Imports edu.obrelia.zalbemex.license.ui
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.process
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.process

''' <summary>
''' Main window: the process tree of the current case, a plain editor for the selected model's
''' parameters, the trace panel, and the case, simulation and licence commands. The case commands
''' stay disabled until the licence check has passed.
''' </summary>
Public Class multicorpWindowShell
    Implements Traceable, ILicensingUI, SimulationDoneListener, SimulationDataListener

    ''' <summary>
    ''' Case file given at start-up; Shown opens it only once the licence check has passed.
    ''' </summary>
    Private mStartFile As String
    ''' <summary>
    ''' Created in Shown, so it is Nothing before the window first shows; FormClosing checks for
    ''' that.
    ''' </summary>
    Private mLicenseManager As HomeGrownLicenseManager
    ''' <summary>
    ''' Sends everything written to Trace into this window's trace box through the Traceable methods
    ''' below; it is added on Load and removed on closing.
    ''' </summary>
    Private mTraceListener As MPanelTraceListener
    ''' <summary>
    ''' Model whose parameters the editor shows. showProcessTree uses it to keep the same node
    ''' selected, and AfterSelect uses it to skip rebuilding the editor for the model it already
    ''' shows.
    ''' </summary>
    Private mEditedModel As AbstractModel
    ''' <summary>
    ''' True while showProcessTree clears and refills the tree, so the AfterSelect events raised
    ''' during the rebuild do not reload the editor.
    ''' </summary>
    Private mBuildingTree As Boolean

    Public Sub New(Optional ByVal caseFile As String = Nothing)
        InitializeComponent()
        ' Only stored here; the licence check has not run yet, so the case cannot be opened.
        mStartFile = caseFile
        ' One image per ProcessState value: locked, in progress, done, not required.
        For Each c In {Color.Gray, Color.Orange, Color.Green, Color.LightBlue}
            Dim b As New Bitmap(12, 12)
            Using g = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            ' An image's index is its colour's position in the list, 0 to 3, so changing the order
            ' of the colours changes which state shows which colour.
            stateImages.Images.Add(b)
        Next
    End Sub

#Region "Licence"
    ''' <summary>
    ''' The listener is added before Shown runs the licence check, so the warnings that check writes
    ''' to Trace already reach the trace box.
    ''' </summary>
    Private Sub multicorpWindowShell_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        mTraceListener = New MPanelTraceListener(Me)
        Trace.Listeners.Add(mTraceListener)
    End Sub

    ''' <summary>
    ''' The check runs once the window shows, so the registration form opens over it. Only a True
    ''' result opens the gate.
    ''' </summary>
    Private Sub multicorpWindowShell_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' The manager reads no public key.
        mLicenseManager = New HomeGrownLicenseManager(Nothing, NameList.APP_SETTINGS_FOLDER_PATH & "registration.dat", Me, NameList.Application.Name)
        ' A False result leaves AbstractModel.isLicenseValid unchanged, and periodic revalidation
        ' is not started.
        If mLicenseManager.checkAuthorization() Then
            AbstractModel.isLicenseValid = True
            mLicenseManager.StartPeriodicRevalidation()
        End If
        ' Reads the shared flag, not the local result, so the menu follows whatever value
        ' AbstractModel.isLicenseValid holds at this point.
        enableCaseCommands(AbstractModel.isLicenseValid)
        If AbstractModel.isLicenseValid AndAlso mStartFile IsNot Nothing Then openCase(mStartFile)
    End Sub

    ''' <summary>
    ''' Switches every case, simulation and licence command together. Exit is not in the list, so
    ''' the window can always be closed.
    ''' </summary>
    Private Sub enableCaseCommands(ByVal enabled As Boolean)
        For Each item In {newCaseMenuItem, openMenuItem, saveMenuItem, saveAsMenuItem, exportMenuItem, flotoolsMenuItem, caseFileMenuItem, settingsMenuItem, saveSettingsMenuItem, runMenuItem, pauseMenuItem, continueMenuItem, stopMenuItem, addSectionMenuItem, activationsMenuItem, deactivateMenuItem}
            item.Enabled = enabled
        Next
        statusLabel.Text = If(enabled, "Licence valid.", "The licence check has not passed: case commands stay disabled.")
    End Sub

    ''' <summary>
    ''' Ends the licence session and shuts the manager down only if Shown created one. The trace
    ''' listener is removed so later Trace output no longer targets this window.
    ''' </summary>
    Private Sub multicorpWindowShell_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If mLicenseManager IsNot Nothing Then
            mLicenseManager.endSession()
            mLicenseManager.Shutdown()
        End If
        Trace.Listeners.Remove(mTraceListener)
    End Sub

    ''' <summary>
    ''' Each call the registration form makes to the wrapped callback overwrites registered, so the
    ''' result is that of the last validation attempt. ShowDialog blocks until the form closes, and
    ''' if no attempt was made the result stays False.
    ''' </summary>
    Public Function getRegistrationInfo(ByVal validationCallback As Func(Of User, Boolean)) As Boolean Implements ILicensingUI.getRegistrationInfo
        Dim registered As Boolean = False
        Using form As New RegisterForm(Function(u As User) As Boolean
                                           registered = validationCallback(u)
                                           Return registered
                                       End Function)
            form.ShowDialog(Me)
        End Using
        Return registered
    End Function

    ''' <summary>
    ''' Returns the chosen button's name ("Yes", "No", "OK", "Cancel").
    ''' </summary>
    Public Function showMessageForInvalidSession(ByVal validityMsg As String, ByVal options As MessageOptions) As String Implements ILicensingUI.showMessageForInvalidSession
        ' Called from another thread, it runs itself on the window's thread with Invoke, which
        ' waits, and hands back the button name from there.
        If InvokeRequired Then Return CStr(Invoke(New Func(Of String, MessageOptions, String)(AddressOf showMessageForInvalidSession), validityMsg, options))
        Trace.WriteLine(validityMsg, TraceEventType.Warning.ToString)
        Dim buttons = {MessageBoxButtons.YesNoCancel, MessageBoxButtons.YesNo, MessageBoxButtons.OK, MessageBoxButtons.OKCancel}
        ' The option's value minus one picks the buttons: value 1 gives YesNoCancel, 3 gives OK.
        ' DialogResult.ToString then yields names such as "Yes" or "Cancel".
        Return MessageBox.Show(validityMsg, Text, buttons(options - 1)).ToString()
    End Function

    Public Sub notifyNoInternetConnection() Implements ILicensingUI.notifyNoInternetConnection
        MessageBox.Show("The licence server cannot be reached.", Text)
    End Sub

    ''' <summary>
    ''' One line per activated machine with its user and activation time. A seat limit without a
    ''' value is shown as "none". The Activations command calls it as well.
    ''' </summary>
    Public Sub showActivations(ByVal machines As List(Of MachineInfo), ByVal seatLimit As Integer?) Implements ILicensingUI.showActivations
        MessageBox.Show(String.Join(vbCrLf, machines.Select(Function(m) m.MachineName & " (" & m.MachineUser & "), " & m.ActivatedAt)) & vbCrLf &
                        "Seat limit: " & If(seatLimit.HasValue, seatLimit.ToString(), "none"), Text)
    End Sub

    Public Sub notifyOfflineGracePeriod(ByVal reason As String, ByVal daysUsed As Integer, ByVal graceDays As Integer) Implements ILicensingUI.notifyOfflineGracePeriod
        ' Example: reason "Server unreachable.", 3 and 14 give "Server unreachable. Offline grace
        ' period: 3 of 14 days used."
        statusLabel.Text = String.Format("{0} Offline grace period: {1} of {2} days used.", reason, daysUsed, graceDays)
    End Sub

    Public Sub clearOfflineGracePeriod() Implements ILicensingUI.clearOfflineGracePeriod
        ' Same text that enableCaseCommands(True) writes, so the status line looks as it did right
        ' after a passed check.
        statusLabel.Text = "Licence valid."
    End Sub

    Private Sub activationsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles activationsMenuItem.Click
        runCommand(Sub()
                       ' A Nothing reply, or a reply without a list, gets a message. Exceptions go
                       ' through runCommand to the trace and the status line.
                       Dim r = mLicenseManager.listActivations()
                       If r Is Nothing OrElse r.Activations Is Nothing Then
                           MessageBox.Show("The licence server gave no activations.", Text)
                       Else
                           showActivations(r.Activations, r.SeatLimit)
                       End If
                   End Sub)
    End Sub

    Private Sub deactivateMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles deactivateMenuItem.Click
        ' Only the reply's Success flag picks the message; a thrown exception is reported by
        ' runCommand instead.
        runCommand(Sub() MessageBox.Show(If(mLicenseManager.deactivateSelf().Success, "This machine has been deactivated.", "Deactivation failed."), Text))
    End Sub
#End Region

#Region "Trace"
    Public Sub printInfo(ByVal message As String) Implements Traceable.printInfo
        ' Writes that arrive after the window is closed are dropped.
        If traceBox.IsDisposed Then Return
        If traceBox.InvokeRequired Then
            ' BeginInvoke does not wait, so a writer on another thread, such as a running
            ' simulation, is not held up by the window.
            traceBox.BeginInvoke(New Action(Of String)(AddressOf printInfo), message)
        Else
            traceBox.AppendText(message & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Every TraceMessage goes through printInfo as its ToString text, so it takes the same thread
    ''' handling.
    ''' </summary>
    Public Sub print(ByVal msg As TraceMessage) Implements Traceable.print
        printInfo(msg.ToString())
    End Sub

    ''' <summary>
    ''' A failing command is reported in the trace and on the status line.
    ''' </summary>
    Private Sub runCommand(ByVal command As Action)
        ' Catches every exception type, so a failing command never leaves the handler that called
        ' it. The trace gets the whole exception under the Error category, and the status line
        ' gets only its message.
        Try
            command()
        Catch ex As Exception
            Trace.WriteLine(ex, TraceEventType.Error.ToString)
            statusLabel.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' A menu click takes no focus, so an edited box gets no Leave: its edit is applied first.
    ''' </summary>
    Private Sub menu_DropDownItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs) Handles fileMenu.DropDownItemClicked, simulationMenu.DropDownItemClicked, licenceMenu.DropDownItemClicked
        ' Runs, for each modified box, the same Action that its Leave handler runs (kept in the
        ' box's Tag). The edit therefore reaches the model before the clicked command reads it.
        For Each box In paramEditor.Controls.OfType(Of TextBox)().Where(Function(b) b.Modified).ToList()
            CType(box.Tag, Action)()
        Next
    End Sub
#End Region

#Region "Case commands"
    Private Function currentCase() As AggregateModel
        Dim cc As AggregateModel = DataController.getCorrosionCase()
        ' Every case command calls this inside runCommand, so with no case open the message
        ' appears on the status line and the command does nothing.
        If cc Is Nothing Then Throw New MulticorpException("No case is open.")
        Return cc
    End Function

    ''' <summary>
    ''' Makes the case the current one and shows its process tree.
    ''' </summary>
    Public Sub setCase(ByVal cc As AggregateModel)
        ' The case must be registered first, because showProcessTree reads it back through
        ' currentCase.
        DataController.setCorrosionCase(cc)
        ' Clearing the edited model makes the rebuilt tree fall back to the General Inputs node.
        mEditedModel = Nothing
        showProcessTree()
        Trace.WriteLine("Case " & cc.fileManager.CaseName & " is open.", TraceEventType.Information.ToString)
    End Sub

    ''' <summary>
    ''' The case splits its file name at "\": the folder is joined to the name with it, as for a new case.
    ''' </summary>
    Private Sub openCase(ByVal file As String)
        ' GetFullPath resolves a relative start-up argument against the current directory, so a
        ' bare file name opens from there.
        runCommand(Sub() setCase(New CorrosionCase(Path.GetDirectoryName(Path.GetFullPath(file)) & "\" & Path.GetFileName(file), AggregateModel.CaseAction.OPEN)))
    End Sub

    Private Sub newCaseMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles newCaseMenuItem.Click
        Using dialog As New SaveFileDialog With {.Title = NameList.CASE_CREATE_TITLE, .Filter = NameList.FILTER_MULTICORP_ARCHIVE}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The case gets the name and the folder separately. For example C:\cases\line1 with
            ' any extension gives "line1" and "C:\cases\".
            runCommand(Sub() setCase(New CorrosionCase(Path.GetFileNameWithoutExtension(dialog.FileName), Path.GetDirectoryName(dialog.FileName) & "\", AggregateModel.CaseAction.CREATE)))
        End Using
    End Sub

    Private Sub openMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles openMenuItem.Click
        Using dialog As New OpenFileDialog With {.Title = NameList.CASE_OPEN_TITLE, .Filter = NameList.FILTER_MULTICORP_ARCHIVE}
            If dialog.ShowDialog(Me) = DialogResult.OK Then openCase(dialog.FileName)
        End Using
    End Sub

    Private Sub saveMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles saveMenuItem.Click
        ' Save As makes the same call with True as the second argument, and only after the case's
        ' own file dialog was confirmed.
        runCommand(Sub() currentCase().save(False, False))
    End Sub

    Private Sub saveAsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles saveAsMenuItem.Click
        runCommand(Sub()
                       ' saveFileDialog's result decides whether anything is saved; a cancelled
                       ' dialog leaves the case unsaved.
                       If currentCase().fileManager.saveFileDialog() Then currentCase().save(False, True)
                   End Sub)
    End Sub

    ''' <summary>
    ''' Writes the case into a new workbook and saves it next to the case file.
    ''' </summary>
    Private Sub exportMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exportMenuItem.Click
        runCommand(Sub()
                       Dim cc = currentCase()
                       ' Excel is started through COM automation, and the new workbook is kept on
                       ' the case's file manager so writeInExcel and SaveAs share it.
                       Dim excel As Microsoft.Office.Interop.Excel.Application = MulticorpRunner.createObject("Excel.Application")
                       cc.fileManager.ExcelBook = excel.Workbooks.Add()
                       ' Excel worksheets and cells count from 1, so writing starts in the
                       ' top-left cell of the first sheet.
                       cc.writeInExcel(cc.fileManager.ExcelBook.Worksheets(1), 1, 1)
                       ' Same folder and base name as the case's input file, with the Excel
                       ' extension. For example C:\cases\line1.xyz becomes C:\cases\line1 followed
                       ' by that extension.
                       Dim file = Path.ChangeExtension(cc.fileManager.InputFilePath, CStr(NameList.EXCEL_FILE_EXT))
                       cc.fileManager.ExcelBook.SaveAs(file)
                       Trace.WriteLine("Exported to " & file, TraceEventType.Information.ToString)
                   End Sub)
    End Sub

    ''' <summary>
    ''' The Flotools report of the current case's result; only a line run's result writes one.
    ''' </summary>
    Private Sub flotoolsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles flotoolsMenuItem.Click
        Using dialog As New SaveFileDialog With {.Title = NameList.FLOTOOLS_REPORT_CREATE_TITLE, .Filter = NameList.FILTER_FLOTOOLS}
            ' The dialog comes before the case lookup, so with no case open the message appears
            ' after a file has been chosen. A case whose result model is not a CorrosionResult
            ' fails in the cast, and runCommand reports it.
            If dialog.ShowDialog(Me) = DialogResult.OK Then runCommand(Sub() CType(currentCase().getModel(NameList.MODEL_TYPE_CORROSION_RESULT), CorrosionResult).generateFlotoolsReport(dialog.FileName))
        End Using
    End Sub

    Private Sub caseFileMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles caseFileMenuItem.Click
        runCommand(Sub() currentCase().generateCaseFile())
    End Sub

    ''' <summary>
    ''' The user settings in the editor, as any model; Save settings writes them to the user's settings file.
    ''' </summary>
    Private Sub settingsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles settingsMenuItem.Click
        ' mEditedModel becomes the settings, which no tree node carries. The next showProcessTree
        ' therefore falls back to the General Inputs node.
        runCommand(Sub() showParameters(DataController.getAllSettings()))
    End Sub

    Private Sub saveSettingsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles saveSettingsMenuItem.Click
        runCommand(Sub() DataController.getAllSettings().saveSettings())
    End Sub

    Private Sub exitMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exitMenuItem.Click
        Close()
    End Sub
#End Region

#Region "Simulation"
    ''' <summary>
    ''' Run, Pause, Continue and Stop all go through this method, so without a chosen simulation
    ''' type each of them reports the same message.
    ''' </summary>
    Private Function corrosionModel() As CorrosionModel
        Dim model As CorrosionModel = currentCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        If model Is Nothing Then Throw New MulticorpException("Choose a simulation type first.")
        Return model
    End Function

    Private Sub runMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles runMenuItem.Click
        runCommand(Sub()
                       Dim model = corrosionModel()
                       ' The window receives both the data and the finished callbacks, and both
                       ' arrive from the simulation thread.
                       model.registerListener(Me)
                       model.starSimulation()
                   End Sub)
    End Sub

    Private Sub pauseMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pauseMenuItem.Click
        runCommand(Sub() corrosionModel().pauseSimulation())
    End Sub

    Private Sub continueMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles continueMenuItem.Click
        runCommand(Sub() corrosionModel().continueSimulation())
    End Sub

    Private Sub stopMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stopMenuItem.Click
        runCommand(Sub() corrosionModel().stopSimulation())
    End Sub

    ''' <summary>
    ''' A section at the end of a line run's pipeline, shown in the pipeline's editor.
    ''' </summary>
    Private Sub addSectionMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles addSectionMenuItem.Click
        runCommand(Sub()
                       ' The pipeline model's IsVisible marks a line run; showProcessTree gives
                       ' the pipeline a node on the same condition.
                       Dim line As AbstractModel = currentCase().getModel(NameList.MODEL_NAME_PIPELINE)
                       If line Is Nothing OrElse Not line.IsVisible Then Throw New MulticorpException("Choose a line run first.")
                       line.addSection()
                       ' The editor is refreshed first and sets mEditedModel to the pipeline, so
                       ' the rebuilt tree keeps the pipeline node selected.
                       showParameters(line)
                       showProcessTree()
                   End Sub)
    End Sub

    Public Sub onRetriveDataFromCorrSim() Implements SimulationDataListener.onRetriveDataFromCorrSim
        ' The model is looked up on the calling thread. Its time, rate and plot are read only when
        ' the queued code runs, so they may already be later than this retrieval.
        Dim model As CorrosionModel = DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        BeginInvoke(New MethodInvoker(Sub()
                                          statusLabel.Text = String.Format("Simulating: time {0:G4}, corrosion rate {1:G4}", model.getSimulationTime(), model.getCorrosionRate())
                                          ' A point run's curve, redrawn as often as the model reports (every Curve Refresh Interval retrievals, and at the end).
                                          Dim plot = model.getScatterPlot()
                                          ' Assigning Plot invalidates the plot area even when the
                                          ' same plot comes back with more points.
                                          If plot IsNot Nothing Then plotArea.Plot = plot
                                          ' The last retrieval may come after the run has finished: the editor then shows its values.
                                          If model.SimulationState = CorrosionModel.SIMULATION_STATE.Done Then showParameters(mEditedModel)
                                      End Sub))
    End Sub

    Public Sub clearData() Implements SimulationDataListener.clearData
    End Sub

    ''' <summary>
    ''' Comes from the simulation thread, also when a run stops: only a finished run's results are
    ''' loaded, on the window's thread.
    ''' </summary>
    Public Sub onSimulationFinished() Implements SimulationDoneListener.onSimulationFinished
        Dim model As CorrosionModel = DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        ' runCommand wraps showResults so that a failure while loading results reaches the trace
        ' and the status line on the window's thread.
        If model.SimulationState = CorrosionModel.SIMULATION_STATE.Done Then BeginInvoke(New MethodInvoker(Sub() runCommand(AddressOf showResults)))
    End Sub

    Private Sub showResults()
        ' The order matters: the result data is loaded first, so the rebuilt tree states and the
        ' editor both show the loaded values.
        Dim cc = currentCase()
        Dim model As CorrosionModel = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        CType(cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), CorrosionResult).loadCurrentData()
        For Each p In model.getParameterArray()
            ' Only output parameters that hold a result are listed, one Information line each, as
            ' "name = value".
            If p.IsOutput AndAlso p.HasResult Then Trace.WriteLine(p.DisplayName & " = " & p.getStringValue(), TraceEventType.Information.ToString)
        Next
        showProcessTree()
        showParameters(mEditedModel)
    End Sub
#End Region

#Region "Process tree and parameter editor"
    ''' <summary>
    ''' Rebuilds the tree from the models the current case holds; the node of the edited model
    ''' stays selected.
    ''' </summary>
    Public Sub showProcessTree()
        ' With no case open this throws before anything changes, so the old tree stays as it was.
        Dim cc = currentCase()
        ' The flag is cleared again before SelectedNode is set below, so that final selection does
        ' raise AfterSelect.
        mBuildingTree = True
        processTree.BeginUpdate()
        ' The old nodes stop listening to their models: out of the tree they have no TreeView.
        For Each n As TreeNode In processTree.Nodes
            ' Only top-level nodes carry a model in their Tag, and each one is detached from that
            ' model's listeners before being dropped.
            CType(n.Tag, AbstractModel).removeListener(n)
        Next
        processTree.Nodes.Clear()
        ' General Inputs is tagged with the case itself, and the three update calls set its texts
        ' for the case's corrosion, flow and simulation type.
        Dim general As New GeneralInputProcNode(NameList.MODEL_NAME_CORROSION_CASE, "General Inputs")
        addProcNode(cc, general)
        general.updateCorrosionTypeText()
        general.updateFlowTypeText()
        general.updateSimulationTypeText()
        Dim m As AbstractModel = cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        If m IsNot Nothing Then addProcNode(m, New ModelNode(m, "Water Chemistry"))
        m = cc.getModel(NameList.MODEL_TYPE_CONDENSATION)
        If m IsNot Nothing Then addProcNode(m, New ModelNode(m, "Condensation"))
        m = cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
        If m IsNot Nothing Then addProcNode(m, New FlowProcNode(NameList.MODEL_NAME_FLOW_MODEL, "Flow"))
        m = cc.getModel(NameList.MODEL_NAME_PIPELINE)
        ' The pipeline appears only for a line run, which is marked by its visibility.
        If m IsNot Nothing AndAlso m.IsVisible Then addProcNode(m, New PipeLineProcNode(NameList.MODEL_NAME_PIPELINE, "Pipeline"))
        m = cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        If m IsNot Nothing Then addProcNode(m, New SimulationProcNode(NameList.MODEL_NAME_CORROSION_MODEL, "Simulation"))
        m = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
        If m IsNot Nothing Then addProcNode(m, New PostProcNode(NameList.MODEL_NAME_CORROSION_RESULT, "Results"))
        processTree.ExpandAll()
        processTree.EndUpdate()
        mBuildingTree = False
        ' Only top-level nodes are searched. When mEditedModel is Nothing, as after setCase, no
        ' node matches and General Inputs is chosen.
        Dim selected As TreeNode = If(processTree.Nodes.Cast(Of TreeNode)().FirstOrDefault(Function(n) n.Tag Is mEditedModel), general)
        ' With a window handle this raises AfterSelect, which shows the node's model and sets
        ' mEditedModel. The check below then finds them equal and does not build the editor a
        ' second time.
        processTree.SelectedNode = selected
        ' Without a window handle the tree raises no AfterSelect.
        If selected.Tag IsNot mEditedModel Then showParameters(CType(selected.Tag, AbstractModel))
    End Sub

    ''' <summary>
    ''' The node gets its model and joins the tree before it builds its sub-process nodes, works out
    ''' its state and sets its tooltip, so it already belongs to the tree when those run.
    ''' </summary>
    Private Sub addProcNode(ByVal m As AbstractModel, ByVal node As ProcessNode)
        node.Tag = m
        processTree.Nodes.Add(node)
        node.buildSubProcs()
        node.identifyNodeState()
        node.setToolTipText()
    End Sub

    Private Sub processTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles processTree.AfterSelect
        ' Selections raised by the rebuild itself are ignored; showProcessTree chooses the node
        ' afterwards.
        If mBuildingTree Then Return
        Dim node = e.Node
        ' A node without a Tag stands for its nearest tagged ancestor, so clicking a sub-step
        ' shows its top-level model.
        While node IsNot Nothing AndAlso node.Tag Is Nothing
            node = node.Parent
        End While
        ' Reselecting the model already shown keeps the editor as it is, with any result choices
        ' made in it.
        If node IsNot Nothing AndAlso node.Tag IsNot mEditedModel Then showParameters(CType(node.Tag, AbstractModel))
    End Sub

    Private Sub showParameters(ByVal model As AbstractModel)
        ' Set before any editor is built, so the range rows' handlers capture the model chosen
        ' here, also while addParameters recurses into groups.
        mEditedModel = model
        paramEditor.SuspendLayout()
        ' The controls are copied to a list first, because disposing a control removes it from
        ' Controls while the loop runs.
        For Each c In paramEditor.Controls.Cast(Of Control)().ToList()
            c.Dispose()
        Next
        addParameters(model)
        ' Result choices come after the result's own parameters, in the same three-column rows.
        If TypeOf model Is CorrosionResult Then addResultChoices(CType(model, CorrosionResult))
        paramEditor.ResumeLayout()
    End Sub

    ''' <summary>
    ''' What a loaded result can show, each choice drawn in the plot area: a point run's analysis type,
    ''' curve, species and layer or output time, a parametric run's primary (and secondary) swept
    ''' parameter and the value of each other one, a line run's value along the pipeline.
    ''' </summary>
    Private Sub addResultChoices(ByVal result As CorrosionResult)
        If TypeOf result Is LineModelResult Then
            ' Nothing is drawn until a quantity is chosen. Each choice then draws one series with
            ' section length on x and that quantity on y.
            Dim y = addChoice("Along the pipeline", {NameList.CORROSION_RATE, NameList.PH, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.CONDENSATION_RATE})
            AddHandler y.SelectedIndexChanged, Sub() runCommand(Sub() showResultPlot(result, {CType(result, LineModelResult).getSeries(NameList.SECTION_LENGTH, y.Text)}, NameList.SECTION_LENGTH, y.Text))
        ElseIf TypeOf result Is MultiplexModelResult Then
            Dim batch = CType(result, MultiplexModelResult)
            ' Lists the swept parameters; a curve is drawn once one of them is chosen here.
            Dim primary = addChoice("Primary", batch.getDataNames())
            ' A second swept parameter gives one curve per value.
            Dim secondary = If(batch.getDataNames().Length > 1, addChoice("Secondary", {""}.Concat(batch.getDataNames()).ToArray()), New ComboBox())
            ' Any other swept parameter is drawn at the value chosen for it.
            Dim values As New Dictionary(Of String, ComboBox)
            If batch.getDataNames().Length > 1 Then
                For Each swept In batch.getDataNames()
                    ' One value box is made per swept parameter, including the primary and the
                    ' secondary. For example, with sweeps A, B and C, primary A and secondary B,
                    ' draw leaves only C's box enabled.
                    values(swept) = addChoice(swept & " value", batch.getValues(swept).Select(Function(v) v.ToString()).ToArray())
                Next
            End If
            Dim draw = Sub() runCommand(Sub()
                                            For Each v In values
                                                v.Value.Enabled = v.Key <> primary.Text AndAlso v.Key <> secondary.Text
                                            Next
                                            ' Draws nothing until a primary parameter is chosen;
                                            ' getDataSet receives the primary and secondary names.
                                            If primary.SelectedIndex >= 0 Then showResultPlot(result, batch.getDataSet({primary.Text, secondary.Text}), primary.Text, NameList.CORROSION_RATE)
                                        End Sub)
            AddHandler primary.SelectedIndexChanged, draw
            AddHandler secondary.SelectedIndexChanged, draw
            For Each v In values
                Dim swept = v.Key, combo = v.Value
                AddHandler combo.SelectedIndexChanged, Sub()
                                                           ' The batch is told which value of this parameter to
                                                           ' fix before the plot is redrawn.
                                                           runCommand(Sub() batch.selectData(swept, combo.SelectedIndex))
                                                           draw()
                                                       End Sub
                ' Setting the index after the handler is attached raises it, so each swept
                ' parameter starts at its first value through selectData. draw then finds no
                ' primary chosen and draws nothing.
                combo.SelectedIndex = 0
            Next
        ElseIf TypeOf result Is SinglePointModelResult Then
            Dim point = CType(result, SinglePointModelResult)
            Dim type = addChoice("Analysis Type", [Enum].GetNames(GetType(CorrosionResult.ANALYSIS_TYPE)))
            ' GetNames lists the names in the enum's value order, so the index matches the value
            ' when the values run from 0. The handler is attached later, so this assignment calls
            ' no selectAnalysisType.
            type.SelectedIndex = result.CurrentAnalysisType
            Dim data = addChoice("Data", {NameList.CORROSION_RATE, NameList.PH_FROM_SIMULATION, NameList.POROSITY, NameList.CONCENTRATION, NameList.FLUX, NameList.CORROSION_ALLOWANCE, NameList.OVERALL_CORROSION_RATE})
            ' A result without species names gets an empty list.
            Dim species = addChoice("Species", If(point.getSpeciesNames(), {}))
            ' Chosen before the handler is attached, so no plot is drawn yet.
            If species.Items.Count > 0 Then species.SelectedIndex = 0
            ' A History curve is taken at one layer, a Profile at one output time.
            Dim index = addChoice("Layer or Time", {})
            Dim listIndices = Sub()
                                  index.Items.Clear()
                                  If result.CurrentAnalysisType = CorrosionResult.ANALYSIS_TYPE.Profile Then
                                      ' Profile: one entry per loop, for example "30 min", with
                                      ' the simulation time in minutes.
                                      index.Items.AddRange(Enumerable.Range(0, point.getNumOfLoops()).Select(Function(i) point.getSimulationTime(i) & " " & Util.Units.Unit.MINUTE.getName()).ToArray())
                                  Else
                                      ' Otherwise one entry per layer, showing its distance in
                                      ' micrometres.
                                      index.Items.AddRange(Enumerable.Range(0, point.getNumOfLayers()).Select(Function(i) point.getDistance(i) & " " & Util.Units.Unit.MICROMETER.getName()).ToArray())
                                  End If
                                  ' On later calls, from an analysis type change, the index
                                  ' handler is attached, so choosing index 0 redraws for the new
                                  ' type.
                                  If index.Items.Count > 0 Then index.SelectedIndex = 0
                              End Sub
            listIndices()
            Dim draw = Sub() runCommand(Sub()
                                            ' Math.Max makes an empty layer or time list ask for
                                            ' entry 0. The x axis is distance for a Profile and
                                            ' time for a History.
                                            If data.SelectedIndex >= 0 Then showResultPlot(result, {point.getDataset(data.Text, Math.Max(index.SelectedIndex, 0), result.CurrentAnalysisType, CStr(species.SelectedItem))},
                                                                                           If(result.CurrentAnalysisType = CorrosionResult.ANALYSIS_TYPE.Profile, NameList.DISTANCE, NameList.TIME), data.Text)
                                        End Sub)
            AddHandler type.SelectedIndexChanged, Sub() runCommand(Sub()
                                                                       ' The type is set on the result first, because
                                                                       ' listIndices reads CurrentAnalysisType to decide
                                                                       ' between loops and layers.
                                                                       result.selectAnalysisType(CType(type.SelectedIndex, CorrosionResult.ANALYSIS_TYPE))
                                                                       listIndices()
                                                                   End Sub)
            AddHandler data.SelectedIndexChanged, draw
            AddHandler species.SelectedIndexChanged, draw
            AddHandler index.SelectedIndexChanged, draw
        End If
    End Sub

    ''' <summary>
    ''' Adds one three-cell row: label, combo box, and an empty label in the unit column, so the
    ''' rows that follow stay aligned. DropDownList allows only the listed items.
    ''' </summary>
    Private Function addChoice(ByVal name As String, ByVal items As String()) As ComboBox
        Dim combo As New ComboBox With {.Name = name, .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        combo.Items.AddRange(items)
        paramEditor.Controls.Add(New Label With {.Text = name, .AutoSize = True, .Anchor = AnchorStyles.Left})
        paramEditor.Controls.Add(combo)
        paramEditor.Controls.Add(New Label())
        Return combo
    End Function

    ''' <summary>
    ''' Choosing the data marks it selected, drawing it marks the graph displayed; the Results node's
    ''' steps follow.
    ''' </summary>
    Private Sub showResultPlot(ByVal result As CorrosionResult, ByVal series As Util.Plot.Series(), ByVal xName As String, ByVal yName As String)
        ' The data counts as selected even when every series turns out to be Nothing.
        result.IsDataSelected = True
        series = series.Where(Function(d) d IsNot Nothing).ToArray()
        ' An empty box makes the plot area fit its range to the points alone.
        Dim plot As New Util.Plot.ScatterPlot(series, xName, yName, RectangleF.Empty)
        plot.createSeriesColors()
        plotArea.Plot = plot
        ' Example: a line result whose series is Nothing gives an empty plot and IsGraphDisplayed
        ' False.
        result.IsGraphDisplayed = series.Length > 0
        ' Single expects exactly one Results node at the top level, which showProcessTree adds
        ' when the case has a result model. The node then recomputes its state from the two flags.
        processTree.Nodes.OfType(Of PostProcNode)().Single().identifyNodeState()
    End Sub

    ''' <summary>
    ''' One row per visible parameter, in display order, then the model's groups: an option as a
    ''' combo box, a number as a text box with its unit (set on leaving it), a check box parameter
    ''' as a check box. Each editor is named after its parameter.
    ''' </summary>
    Private Sub addParameters(ByVal model As AbstractModel)
        Dim params = model.getParameterArray()
        ' Sorted in place by display order, so rows appear in that order whatever order the model
        ' returns them in.
        Array.Sort(params, New ParameterDisplayOrderComparer())
        For Each p In params
            Dim editor As Control = Nothing
            Dim unit As String = ""
            ' Hidden parameters get no row. Range parameters are the exception: a hidden one shows
            ' an empty box, so it can be chosen later.
            If Not p.IsVisible AndAlso Not TypeOf p Is LinearRangeParameter Then
            ElseIf TypeOf p Is LinearRangeParameter Then
                ' A sweep as "min max points" in the base unit; an empty box drops it.
                Dim lp = CType(p, LinearRangeParameter)
                ' A chosen sweep is shown as first value, last value and count. For example,
                ' values 10, 20, 30 show as "10 30 3".
                Dim box As New TextBox With {.Text = If(lp.IsVisible, String.Join(" ", lp.getValues().First(), lp.getValues().Last(), lp.getValues().Length), ""), .Width = 120}
                Dim batch = CType(mEditedModel, MultiPlexModel) ' the row's own model, also when the editor shows another
                box.Tag = New Action(Sub() runCommand(Sub()
                                                          ' A box that was left without typing changes
                                                          ' nothing, so the sweep stays as it was.
                                                          If Not box.Modified Then Return
                                                          Dim v = box.Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                                                          ' The three fields are read as minimum, maximum and
                                                          ' number of points. They are written into a
                                                          ' VaryingParameter element, and the parameter reads
                                                          ' them back with its own attribute reader.
                                                          lp.XMLInputNode = If(v.Length = 0, <VaryingParameter isVisible="false"/>, <VaryingParameter isVisible="true" minValue=<%= v(0) %> maxValue=<%= v(1) %> numOfPoints=<%= v(2) %>/>)
                                                          lp.readParamInputAttributes()
                                                          ' After every range change the batch gets the
                                                          ' notification, with two empty lists.
                                                          batch.onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), New List(Of LinearRangeParameter))
                                                          ' The check runs after the new range is applied, so
                                                          ' an out-of-limit range stays set and is reported on
                                                          ' the status line.
                                                          If lp.IsVisible AndAlso Not lp.Vaild Then Throw New MulticorpException(lp.DisplayName & ": the range lies outside the parameter's limits.")
                                                      End Sub))
                editor = box
                unit = lp.BaseParam.getBaseUnitName()
            ElseIf TypeOf p Is OptionParameter Then
                Dim op = CType(p, OptionParameter)
                Dim combo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
                combo.Items.AddRange(op.getOptions())
                ' Set before the handler is attached, so building the editor calls no
                ' onOptionChanged.
                combo.SelectedIndex = op.getOptionIndex()
                AddHandler combo.SelectedIndexChanged, Sub(s, e) runCommand(Sub()
                                                                               ' An accepted option rebuilds the process tree, so
                                                                               ' node texts and states follow it. A refused one
                                                                               ' puts the combo back to the parameter's current
                                                                               ' index.
                                                                               If op.onOptionChanged(s, e) Then showProcessTree() Else combo.SelectedIndex = op.getOptionIndex()
                                                                           End Sub)
                editor = combo
            ElseIf p Is TryCast(model, CorrosionModel)?.getOutputOptions() Then
                ' The output options as a checked list; checking selects an option, unchecking deselects it.
                Dim cm = CType(model, CorrosionModel)
                Dim list As New CheckedListBox With {.CheckOnClick = True, .Width = 220}
                ' The stored value is a comma-separated list. For example "A,B" makes items A and
                ' B start checked; the handler is attached afterwards, so this pre-checking calls
                ' nothing.
                Dim selected = p.getStringValue().Split(","c)
                For Each item In CType(p, ListParameter).getItems()
                    list.Items.Add(item, selected.Contains(item))
                Next
                AddHandler list.ItemCheck, Sub(s, e) runCommand(Sub()
                                                                   Dim item = CStr(list.Items(e.Index))
                                                                   ' ItemCheck fires before the box changes, so the new
                                                                   ' state comes from e.NewValue, not from the list.
                                                                   If e.NewValue = CheckState.Checked Then cm.selectOutputOption(item) Else cm.deselectOutputOption(item)
                                                               End Sub)
                editor = list
            ElseIf TypeOf p Is CheckBoxParameter Then
                Dim cp = CType(p, CheckBoxParameter)
                ' Starts from the parameter's state; the handler is attached afterwards, so the
                ' initial state is not written back.
                Dim check As New CheckBox With {.CheckState = cp.CheckStates, .AutoSize = True}
                AddHandler check.CheckedChanged, Sub() runCommand(Sub() cp.setValue(check.CheckState))
                editor = check
            ElseIf TypeOf p Is Parameter Then
                Dim np = CType(p, Parameter)
                ' Shown in the parameter's current unit; output parameters are read-only.
                Dim box As New TextBox With {.Text = np.getViewValue(np.getCurrentUnit()), .ReadOnly = np.IsOutput, .Width = 120}
                box.Tag = New Action(Sub() runCommand(Sub()
                                                          ' The text is parsed with the current culture. Text
                                                          ' that cannot be parsed throws, runCommand reports
                                                          ' it, and the rewrite below is skipped.
                                                          If box.Modified Then np.setValue(Double.Parse(box.Text), np.getCurrentUnit())
                                                          ' The box is rewritten from the parameter, so it
                                                          ' shows the value the model actually kept.
                                                          box.Text = np.getViewValue(np.getCurrentUnit())
                                                      End Sub))
                editor = box
                unit = np.getCurrentUnitName()
            End If
            ' Only text boxes apply their edit on Leave. The other editors act at once through
            ' their change events.
            If TypeOf editor Is TextBox Then AddHandler editor.Leave, Sub() CType(editor.Tag, Action)()
            If editor IsNot Nothing Then
                editor.Name = p.ParamName
                ' A disabled parameter still gets its row, so the editor layout stays the same.
                editor.Enabled = p.IsEnabled
                paramEditor.Controls.Add(New Label With {.Text = p.DisplayName, .AutoSize = True, .Anchor = AnchorStyles.Left})
                paramEditor.Controls.Add(editor)
                ' Each parameter fills one row of three cells: name, editor and unit. The unit is
                ' empty for non-numeric editors.
                paramEditor.Controls.Add(New Label With {.Text = unit, .AutoSize = True, .Anchor = AnchorStyles.Left})
            End If
        Next
        Dim groups As IEnumerable(Of ParamGroup) = model.getParamGroups()
        ' A parametric or line run's groups hold its range parameters; all are shown (their visibility marks the chosen ones).
        If TypeOf model Is MultiPlexModel Then groups = CType(model, MultiPlexModel).getRequiredDoubleParametersInGroup()
        For Each g In groups
            ' A parametric or line run shows every group, so hidden range parameters can still be
            ' chosen.
            If g.IsVisible OrElse TypeOf model Is MultiPlexModel Then
                Dim header As New Label With {.Text = g.DisplayName, .Font = New Font(Font, FontStyle.Bold), .AutoSize = True}
                paramEditor.Controls.Add(header)
                ' The group header spans all three columns, above the group's rows.
                paramEditor.SetColumnSpan(header, 3)
                ' The group is rendered like a model, so its parameters and any groups of its own
                ' follow beneath the header.
                addParameters(g)
            End If
        Next
    End Sub
#End Region

End Class
