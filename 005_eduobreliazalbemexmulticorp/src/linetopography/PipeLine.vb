Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.Utilities
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.observer

Imports Microsoft.Office.Interop

Namespace linetopography
    <System.Serializable()> _
    Partial Public Class PipeLine
        Inherits AbstractPipeline

        ''' <summary>
        ''' Zero means the next genSectionName call seeds this counter from the current section
        ''' count; removeAllSections resets it to zero for that reason.
        ''' </summary>
        Private currentNameIndex As Integer = 0
        ''' <summary>
        ''' Zero-based index of the section the run has reached; getNextSection advances it and
        ''' resetPipeLine returns it to zero.
        ''' </summary>
        Private currentRunSection As Integer = 0

        ''' <summary>
        ''' Construct the pipeline object with input corrosion case object.
        ''' </summary>
        ''' <param name="cc">corrosion case the pipeline works for</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef cc As AbstractCase)
            MyBase.New(cc, NameList.MODEL_NAME_PIPELINE)
            identifyState()
        End Sub

        Public Sub New()
            mModelName = NameList.MODEL_NAME_PIPELINE
            mDisplayName = NameList.MODEL_TYPE_PIPELINE
        End Sub

        ''' <summary>
        ''' Check if all subprocesses are done (inputs of every sections are provided and solved)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function areSubProcsDone() As Boolean
            Return mIsInputCompleted And mIsCalculationDone
        End Function

        Public Overrides Function arePreprocsDone() As Boolean
            Return True
        End Function

        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_PIPELINE
        End Function

        ''' <summary>
        ''' Return graph title
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getPlotTitle() As String
            Return NameList.TABNAME_PIPELINE
        End Function

        ''' <summary>
        ''' Returns x title
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getPlotXAxisName() As String
            Return "Length / (m)"
        End Function

        ''' <summary>
        ''' Return y title
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getPlotYAxisName() As String
            Return "Elevation / (m)"
        End Function

        Public Overrides Function getSectionTable() As Hashtable
            Return DirectCast(getParamGroup(NameList.PIPELINE_CONTROL_PANEL), AbstractModel).getParamGroupTable()
        End Function

        Public Overrides Function getPlotXAxisParam() As AbstractParameter
            ' The axes are taken from the first section's parameters, so at least one section must
            ' exist.
            Return DirectCast(getSection(0), AbstractModel).getParameter(NameList.START_X_PARAMETER)
        End Function

        Public Overrides Function getPlotYAxisParam() As AbstractParameter
            Return DirectCast(getSection(0), AbstractModel).getParameter(NameList.START_Y_PARAMETER)
        End Function

        ''' <summary>
        ''' Return series of data for plot. While data in the same line
        ''' section was put in same series, data from different line sections
        ''' were putted in different series
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getPlotSeries() As ArrayList
            Dim result As New ArrayList
            Try
                'Data for each series
                Dim serI As ArrayList
                'X and Y data
                Dim x As Double
                Dim y As Double
                'For each line sections
                Dim pipeSections() As ParamGroup = getAllSections()
                ' Each section becomes its own two-point series from start to end, so sections are
                ' drawn as separate lines.
                For Each section As PipeSection In pipeSections
                    'Initialize the data for the series
                    serI = New ArrayList
                    'Get start point data
                    x = DirectCast(section, AbstractModel).getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue()
                    y = DirectCast(section, AbstractModel).getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue()
                    serI.Add(New Point2D(x, y))
                    'Get end point data
                    x = DirectCast(section, AbstractModel).getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue()
                    y = DirectCast(section, AbstractModel).getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue()
                    serI.Add(New Point2D(x, y))

                    Dim s As New Series(serI, section.DisplayName)
                    s.LineThickness = 4
                    result.Add(s)
                Next
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to get pipe section plot information!", TraceEventType.Error.ToString)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Generate a unique old name for a section
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function genSectionName() As String
            ' The counter only moves when the candidate name is already a key, so two calls with
            ' no section added in between return the same name.
            Try
                ' Seeding from the count skips names that are most likely taken: with "Section 0",
                ' "Section 1" and "Section 2" present, the count is 3 and the first candidate is
                ' "Section 3".
                If (currentNameIndex = 0) Then
                    currentNameIndex = getSectionTable().Values.Count
                End If

                Dim result As String = "Section " & currentNameIndex.ToString()
                ' Keys are model names, so this loop steps past gaps left by renames or copies,
                ' e.g. from "Section 3" to "Section 4" when 3 is taken.
                While (getSectionTable().ContainsKey(result))
                    currentNameIndex += 1
                    result = "Section " & currentNameIndex.ToString()
                End While
                Return result
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to generate an unique section name!", TraceEventType.Error.ToString)
                ' An empty name is returned on failure, and callers still pass it on as a key.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Read the input values from for each parameter
        ''' </summary>
        ''' <remarks>
        ''' read parameters and overriding default values for pipeline model.
        ''' </remarks>
        Public Overrides Sub readDefaultValue()
            MyBase.readDefaultValue()
            updateState()
        End Sub

        ''' <summary>
        ''' Generate object from xml file
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub readSubModels(inputDoc As XDocument)
            MyBase.readSubModels(inputDoc)
            updateState()
        End Sub

        Protected Overrides Sub generateParamsOfNode(xNode As XElement)
            MyBase.generateParamsOfNode(xNode)
        End Sub

        ''' <summary>
        ''' Length Calculator
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getCurrentLength() As Double
            ' Whole lengths of the finished sections plus the progress inside the current one;
            ' with finished sections of 100 m and 50 m and 20 m into the third, the result is 170
            ' m.
            Dim total As Double
            For i As Integer = 0 To currentRunSection - 1
                total += getSection(i).getLength()
            Next
            ' This needs currentRunSection to point at an existing section; past the end
            ' getSection returns Nothing and this call fails.
            total += getSection(currentRunSection).getCurrentLength()

            Return total
        End Function

        Public Overrides Function getAllSections() As ParamGroup()
            Return DirectCast(getParamGroup(NameList.PIPELINE_CONTROL_PANEL), AbstractModel).getParamGroups()
        End Function

        ''' <summary>
        ''' Change the display name of a section
        ''' </summary>
        ''' <param name="modelName">old name</param>
        ''' <param name="displayName">new display name</param>
        ''' <remarks></remarks>
        Public Overrides Sub changeSectionName(modelName As String, displayName As String)
            Try
                Dim section As PipeSection = getPipeSection(modelName)
                ' Only the display name changes; the model name stays the table key, so later
                ' lookups by the old name still work.
                DirectCast(section, AbstractModel).DisplayName = displayName
            Catch ex As Exception
                Trace.WriteLine("Failed to change section name " & ex.Message, TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Get the specific pipeline's pipesection
        ''' </summary>
        ''' <param name="index">
        ''' Index start from 0
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getSection(index As Integer) As PipeSection
            Dim sections() As ParamGroup = getAllSections()
            Try
                Return DirectCast(sections(index), PipeSection)
            Catch ex As Exception
                ' An index past the end returns Nothing, which is how getNextSection reports that
                ' the last section has been passed.
                Trace.WriteLine("Unable to find section " & index & ": " & ex.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Get the requested seciton from the pipeline.
        ''' if the section is not found, return null.
        ''' </summary>
        ''' <param name="name">old name of the section</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function getSection(name As String) As PipeSection
            ' This is a linear search by model name over all sections; Nothing means no section
            ' has that key.
            Dim sections() As ParamGroup = getAllSections()

            For Each section As ParamGroup In sections
                If (DirectCast(section, AbstractModel).ModelName = name) Then
                    Return section
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Check whether the input section is the latest section in the pipeline
        ''' </summary>
        ''' <param name="section">Curent selected section</param>
        ''' <returns>
        ''' Return TRUE if the section
        ''' is the last. False other wise
        ''' </returns>
        ''' <remarks></remarks>
        Public Overrides Function isLastSection(ByRef section As PipeSection) As Boolean
            Dim pipeSections() As ParamGroup = getAllSections()
            ' True when the run index is on the final entry; with three sections that is index 2.
            If pipeSections.Count = currentRunSection + 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reset pipe line, prepare for new calculation
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub resetPipeLine()
            'Reset all start point for every section to zero
            Dim aSection() As ParamGroup = getAllSections()

            For Each pipeSec As PipeSection In aSection
                ' Each section's position is reset so a new run starts at its beginning.
                pipeSec.currentPoint = 0
            Next

            'Set current section index to zero
            currentRunSection = 0
        End Sub

        ''' <summary>
        ''' Get next section event is fired after current point passes end point of the
        ''' input section
        ''' </summary>
        ''' <param name="section">Current section</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getNextSection(ByRef section As PipeSection) As PipeSection
            currentRunSection += 1
            Return getSection(currentRunSection)
        End Function

        ''' <summary>
        ''' Remove all pipe sections in the pipeline
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub removeAllSections()
            Dim sections() As ParamGroup = getAllSections()

            If sections.Length > 0 Then
                For Each rawsec As ParamGroup In sections
                    Dim pipesec As PipeSection = DirectCast(rawsec, PipeSection)

                    ' The section with display order 0 is kept, so at least one section remains
                    ' after clearing.
                    If pipesec.DisplayOrder = 0 Then
                        Continue For
                    End If
                    removeSection(pipesec, False)
                Next
                notifyListenerOnPipeSectionChanged(Nothing, PipeLineChange.Clear)
                ' With only the first section left, the next generated name is seeded again from
                ' the section count.
                Me.currentNameIndex = 0
                Trace.WriteLine("All pipe sections were removed.", TraceEventType.Information.ToString)
            Else
                Trace.WriteLine("WARNING: No sections were found to remove!", TraceEventType.Error.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Automatically perform this computatation
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub autoCalculate()
            'doing flowmodel Auto Calculation
            DataController.getCorrosionCase().getModel(NameList.MODEL_NAME_FLOW_MODEL)?.autoCalculate()
            'pipeline only do calculation
            calculating()
        End Sub

        Public Overrides Sub calculating()
            'Programmatically calculation;
            Trace.WriteLine(String.Format(Messages.TRACE_MODEL_CALCULATION_STARTED, NameList.MODEL_NAME_PIPELINE), TraceEventType.Start.ToString)
            ' calculate sets the done flag when every section is calculated; only then does the
            ' corrosion model run, which follows the pipeline calculation.
            calculate()
            'finally to update state.
            updateState()

            Dim cm As CorrosionModel = CType(DataController.getCorrosionCase().getModel(NameList.MODEL_NAME_CORROSION_MODEL), CorrosionModel)
            If (cm IsNot Nothing) AndAlso mIsCalculationDone Then
                cm.calculating()
            End If

        End Sub

        ''' <summary>
        ''' Execute calculations of each segmentation
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub calculate()
            Try
                Dim sb As String
                'Calculate all pipe sections in the pipeline
                For i As Integer = 0 To getAllSections().Count - 1
                    getSection(i).setInputsAndOutputs()
                    getSection(i).calculating()
                Next
                mIsCalculationDone = True
                sb = String.Format(Messages.TRACE_MODEL_CALCULATION_DONE, NameList.MODEL_TYPE_PIPELINE)
                Trace.WriteLine(sb, TraceEventType.Stop.ToString)
                Trace.WriteLine(sb, TraceEventType.Information.ToString)
            Catch ex As Exception
                Trace.WriteLine("ERROR: " & NameList.MODEL_TYPE_PIPELINE & " calculation failed!", TraceEventType.Error.ToString)
                mIsCalculationDone = False
            End Try
        End Sub

        ''' <summary>
        ''' Return total number of segmentation points
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function getTotalPointCount() As Double
            ' The count starts at one for the starting point, and each section adds one point per
            ' step, so sections of 10 and 5 steps give 16.
            Dim totalSeg As Double = 1
            For i As Integer = 0 To getAllSections().Count - 1
                totalSeg += DirectCast(getSection(i), AbstractModel).getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue()
            Next

            Return totalSeg
        End Function

        ''' <summary>
        ''' Copy the pipe section and add it to the data table
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub copySelectedSection()
            copySection(getSelectionPipeSection())
        End Sub

        ''' <summary>
        ''' Copy selected sections and inject to the pipeline
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub copySection(selectedSec As PipeSection)
            If selectedSec Is Nothing Then
                Trace.WriteLine("No section is selected for copy", TraceEventType.Warning.ToString)
                Return
            End If

            Try
                Dim prefix As String = "Copy of "
                Dim s As PipeSection = DirectCast(selectedSec.Clone(Me, True), PipeSection)
                s.ModelName = genSectionName()

                Dim sections() As ParamGroup = getAllSections()
                ' The copy goes directly after the original, so every later section is pushed down
                ' one display slot first to keep the orders distinct.
                Dim selectedSecIndex As Integer = Array.IndexOf(sections, selectedSec)
                For i As Integer = selectedSecIndex + 1 To sections.Count - 1
                    sections(i).DisplayOrder += 1
                Next
                s.DisplayOrder = selectedSec.DisplayOrder + 1

                ' Any existing prefix is stripped first, so copying "Copy of A" yields "Copy of A"
                ' again rather than "Copy of Copy of A".
                s.DisplayName = prefix & selectedSec.DisplayName.Replace(prefix, "")

                ' The copy is registered under its new model name; genSectionName checked that key
                ' against this table just above.
                getSectionTable().Add(s.ModelName, s)
                Trace.WriteLine("Line section [" & selectedSec.DisplayName & "] was copied successfully.", TraceEventType.Information.ToString)

                setModified(True)
                ' Any change to the section list makes earlier results stale, so the calculation
                ' flag is cleared with every add, copy or remove.
                mIsCalculationDone = False
                notifyListenerOnPipeSectionChanged(s, PipeLineChange.Add)
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to copy line section [" & selectedSec.DisplayName & "]!", TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Add section before the selected section
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub addSectionBefore()
            addSection(genSectionName(), getSelectionPipeSection(), ParamTable.Placement.BEFORE)
        End Sub

        ''' <summary>
        ''' Add section after the selected section
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub addSectionAfter()
            addSection(genSectionName(), getSelectionPipeSection(), ParamTable.Placement.AFTER)
        End Sub

        Public Overrides Sub addSection()
            Me.addSection(genSectionName())
        End Sub

        ''' <summary>
        ''' Overload the method and takes the name of the pipe section as a parameter
        ''' Added to the pipeline
        ''' </summary>
        ''' <param name="modelName">name of the pipe section</param>
        ''' <remarks>
        ''' Add section after the selected section
        ''' </remarks>
        Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
            addSection(modelName, Nothing, ParamTable.Placement.AT_END, displayName)
        End Sub

        ''' <summary>
        ''' Add section to the pipeline
        ''' </summary>
        ''' <param name="pos">position where the section should be added.</param>
        ''' <remarks>
        ''' </remarks>
        Public Overloads Sub addSection(modelName As String, selectedSec As PipeSection,
                              pos As ParamTable.Placement,
                              Optional displayName As String = Nothing)
            Dim p As PipeSection = Nothing
            Try
                Dim table As ParamTable = Nothing

                ' "Section 0" is the permanent first section; when it already exists and a display
                ' name is given, it is renamed in place instead of added again.
                If modelName = "Section 0" Then
                    Dim s As PipeSection = getSection("Section 0")
                    If Not s Is Nothing And displayName IsNot Nothing Then
                        changeSectionName("Section 0", displayName)
                        notifyListenerOnPipeSectionChanged(s, PipeLineChange.Refresh)
                        Return
                    End If
                End If

                If p Is Nothing Then
                    ' here ParamGroup contains a list of line sections
                    table = DirectCast(getParamGroup(NameList.PIPELINE_CONTROL_PANEL), ParamTable)
                    ' New rows are keyed by modelName in the section table, so the name must not
                    ' be in use already.
                    Dim sections() As ParamGroup = getAllSections()
                    p = table.addNewRow(modelName)
                    If selectedSec IsNot Nothing AndAlso pos <> ParamTable.Placement.AT_END Then
                        Dim newOrder = selectedSec.DisplayOrder
                        Dim firstMoved As Integer = Array.IndexOf(sections, selectedSec)
                        If pos = ParamTable.Placement.AFTER Then
                            newOrder += 1
                            firstMoved += 1
                        End If
                        For i As Integer = firstMoved To sections.Length - 1
                            sections(i).DisplayOrder += 1
                        Next
                        p.DisplayOrder = newOrder
                    End If
                End If
                If Not displayName Is Nothing Then
                    p.DisplayName = displayName
                End If

                If (Not p.hasParentModel) Then
                    p.setParent(table)
                End If

                Trace.WriteLine("Line section [" & p.DisplayName & "] was added successfully.", TraceEventType.Information.ToString)
                setModified(True)
                mIsCalculationDone = False
                notifyListenerOnPipeSectionChanged(p, PipeLineChange.Add)
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to add line section [" & modelName & "]!", TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Remove selected pipe section from the paramter table
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub removeSelectedSection(Optional notify As Boolean = True)
            If mSelectedSection Is Nothing Then
                Trace.WriteLine("WARNING: No pipe sections were removed. Please select a pipe section then delete it.", TraceEventType.Warning.ToString)
                Return
            End If

            'Index of the section you are going to delete,
            'after the deletion, the section after it would move up to it's index
            Dim delSecIdx As Integer = Array.IndexOf(getAllSections(), mSelectedSection)
            removeSection(mSelectedSection, notify)

            'If the last section is selected, set it to null
            'then the second last will be selected automatically
            If delSecIdx > 0 Then
                mSelectedSection = getSection(delSecIdx - 1)
            Else
                mSelectedSection = Nothing
            End If
        End Sub

        Public Overloads Sub removeSection(name As String)
            'As name here represents the key value and it is unique, so accordingly all the rows 
            'are identified by key value which is the name of the section
            removeSection(getSection(name))
        End Sub

        ''' <summary>
        ''' Remove the selected pipe section from the parameter table
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub removeSection(p As PipeSection, Optional notify As Boolean = True)
            Try
                If p Is Nothing Then Return

                ' The first section can never be removed; its display name is restored to the
                ' default and listeners are refreshed so the view shows it again.
                If p.ModelName = "Section 0" Then
                    changeSectionName("Section 0", "Section 0")
                    notifyListenerOnPipeSectionChanged(p, PipeLineChange.Refresh)
                    Trace.WriteLine("WARNING: No pipe sections were removed. First section can not be deleted.", TraceEventType.Information.ToString)
                    Return
                End If

                ' Sections are stored under their model name, not their display name, so renamed
                ' sections are still removed by their original key.
                getSectionTable().Remove(p.ModelName)
                'Reset section number on deleting all
                If getSectionTable().Count = 0 Then
                    Me.currentNameIndex = 0
                End If

                setModified(True)
                mIsCalculationDone = False
                ' removeAllSections passes False here and sends a single Clear notification at the
                ' end instead of one per section.
                If notify Then
                    notifyListenerOnPipeSectionChanged(p, PipeLineChange.Remove)
                End If
                Trace.WriteLine("Line section [" & p.DisplayName & "] was deleted successfully.", TraceEventType.Information.ToString)

            Catch ex As Exception
                Dim l As String = ""
                If p IsNot Nothing Then
                    l = " [" & p.DisplayName & "]"
                End If
                Trace.WriteLine("ERROR: Failed to delete line section" & l & "!", TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' This method will be called when some actions happended in pipeline model,
        ''' therefore listener would be notified of such changes
        ''' </summary>
        ''' <param name="p">The pipe section changes</param>
        ''' <param name="change">Change type</param>
        ''' <remarks></remarks>
        Public Sub notifyListenerOnPipeSectionChanged(p As PipeSection, change As PipeLineChange)
            If mModelListener Is Nothing Then
                Return
            End If

            ' Only PipeLineChangeListener instances receive section events; other listeners in the
            ' list are skipped.
            For Each listener As IListener In mModelListener
                If TypeOf listener Is PipeLineChangeListener Then
                    DirectCast(listener, PipeLineChangeListener).onPipeSectionChanged(p, change)
                End If
            Next
            'also update parent state
            updateState()
        End Sub

        ''' <summary>
        ''' Update the state of the pipeline
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub updateState()
            ' Input counts as complete as soon as one section exists; the sections' own inputs are
            ' not checked here.
            If getAllSections().Length > 0 Then
                mIsInputCompleted = True
            Else
                mIsInputCompleted = False
            End If

            ' The state is set here only when both flags are true; otherwise it is left to
            ' identifyState.
            If (mIsCalculationDone And mIsInputCompleted) Then
                MyBase.CurrentState = 2
            End If

            identifyState()
            notifyStateListeners()
        End Sub

        Public Overrides Sub setSelectedPipeSection(secName As String)
            ' A Hashtable returns Nothing for a missing key, so an unknown name clears the
            ' selection instead of throwing.
            mSelectedSection = getSectionTable()(secName)
        End Sub

        Public Overrides Function getSelectionPipeSection() As PipeSection
            Return mSelectedSection
        End Function

        Public Overrides Function getPipeSection(secName As String) As ParamGroup
            Return getSectionTable()(secName)
        End Function

        Public Overrides Sub addInsulationLayer()
            If mSelectedSection IsNot Nothing Then
                mSelectedSection.addInsulationLayer()
                ' Changing insulation makes earlier results stale, so the done flag is cleared
                ' before the state is recomputed.
                mIsCalculationDone = False
                updateState()
            Else
                Trace.WriteLine("WARNING: No insulation layer was added. Please select a pipe section before adding the layer to it!", TraceEventType.Warning.ToString)
            End If
        End Sub

        Public Overrides Sub removeInsulationLayer()
            If mSelectedSection IsNot Nothing Then
                mSelectedSection.removeInsulationLayer()
                mIsCalculationDone = False
                updateState()
            Else
                Trace.WriteLine("WARNING: No insulation layer was removed. Please select a pipe section before removing the layer from it!", TraceEventType.Warning.ToString)
            End If
        End Sub

        Public Overrides Function getDescId() As String
            Return NameList.PIPELINE_LINE_RUN_DESC
        End Function

        Public Overrides Sub onModelStateChanged(sender As AbstractModel)
            MyBase.onModelStateChanged(sender)

            'nothing done here, because state was identify directly in addSection()
        End Sub

        Public Overrides Function writeInExcel(sheet As Excel.Worksheet, row As Integer, column As Integer) As Integer()
            Dim currentCell(1) As Integer
            currentCell(0) = row
            currentCell(1) = column
            Dim pSecs = getAllSections()

            ' With no sections nothing is written and the starting cell is returned unchanged.
            If pSecs.Count > 0 Then
                ' The model name is written at the given cell, and the section rows follow below
                ' it, one column to the right; from row 5, column 1 with two sections, rows 6 and
                ' 7 start at column 2.
                sheet.Cells(currentCell(0), currentCell(1)).value = ModelName
                sheet.Cells(currentCell(0), currentCell(1)).style = "Heading 4"
                currentCell(1) += 1

                ' Each section returns the cell where it stopped, so the column is put back to
                ' this left edge before the next row; CShort limits it to 32767.
                Dim world_left = CShort(currentCell(1))
                For Each line As ParamRow In pSecs
                    currentCell(0) += 1
                    currentCell = line.writeInExcel(sheet, currentCell(0), currentCell(1))
                    currentCell(1) = world_left
                Next
            End If

            Return currentCell
        End Function

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            ' This bare constructor leaves the corrosion case unset, so it is set just below
            ' before the clone is used.
            Dim p As New PipeLine()

            If parent Is Nothing Then
                p.setCorrosionCase(getCorrosionCase())
            Else
                p.setCorrosionCase(parent)
            End If

            ' The clone refers to the same selected section object and copies both counters, so
            ' naming and run position carry over.
            p.mSelectedSection = mSelectedSection
            p.currentNameIndex = currentNameIndex
            p.currentRunSection = currentRunSection

            Return p
        End Function
    End Class
End Namespace
