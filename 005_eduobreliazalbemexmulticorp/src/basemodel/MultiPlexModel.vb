#Region "Imports statements"
Imports System.IO
Imports System.Threading
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.ui
Imports edu.obrelia.zalbemex.modeling.util
#End Region

Namespace basemodel
    <[Serializable]> _
    Partial Public MustInherit Class MultiPlexModel
        Inherits CorrosionModel

#Region "Variables and Properties"

        ''' <summary>
        ''' Emptied and refilled on every selection change. genValuesMatrix makes one axis per
        ''' entry, in list order.
        ''' </summary>
        Protected mVaryingParams As List(Of VaryingParameter) = New List(Of VaryingParameter)

        Protected outputWriter As StreamWriter = Nothing

#End Region

#Region "genConstructor"

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByRef cc As AbstractCase)
            Me.New(cc, NameList.MODEL_NAME_MULTIPLEX_MODEL)
        End Sub

#End Region


#Region "genMethods"

        ''' <summary>
        ''' The built state of MultiPlexModel is just based on if the AggragateModel is ready.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function makeParameterState() As AbstractModel.ModelState

            ' DEFAULT_STATE passes through unchanged. Any other state depends only on whether at
            ' least one parameter is varying.
            If mState = ModelState.DEFAULT_STATE Then

                Return ModelState.DEFAULT_STATE

            Else

                ' varying parameters are given by the user                
                If mVaryingParams.Count > 0 Then
                    Return ModelState.SIMULATION_STATE
                Else
                    ' no varying parameter is selected, so it is in OPTION_STATE
                    Return ModelState.OPTION_STATE

                End If
            End If

        End Function

        ''' <summary>
        ''' The OPTION_STATE is achievable any time.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function makeOptionState() As AbstractModel.ModelState
            Return ModelState.DIALOG_STATE

        End Function

        Public Overridable Sub collectDoubleParameters()
            mDoubleParamGroupList.Clear()
            CType(getCorrosionCase(), AbstractCase).collectVaryingParameters(Me, mDoubleParamGroupList)
            onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), New List(Of LinearRangeParameter))
        End Sub

        Public Sub unSelectParameters()

            Try
                ' Collects every visible parameter so the call below hides all of them and leaves
                ' mVaryingParams empty.
                Dim unselectedParams As New List(Of LinearRangeParameter)

                For Each pGroup As ParamGroup In mDoubleParamGroupList
                    For Each ap As AbstractParameter In pGroup.getAllParameters

                        If ap.IsVisible Then
                            unselectedParams.Add(ap)
                            ' Hidden here before the call, so parameters that fail the Vaild check
                            ' end up hidden too.
                            ap.IsVisible = False
                        End If

                    Next
                Next

                ' The added list is empty, so nothing becomes visible and every group is hidden
                ' afterwards.
                onVaryingParamsSelectionChanged(New List(Of LinearRangeParameter), unselectedParams)

            Catch ex As Exception

            End Try

        End Sub

        Public Sub updateBaseParams()
            Dim allObjs As ArrayList = MyBase.getAllParameters
            If allObjs IsNot Nothing Then
                Dim thisPara As Object
                For Each thisPara In allObjs
                    Try
                        If TypeOf thisPara Is LinearRangeParameter Then
                            ' Rebinds each range parameter to the case parameter with the same
                            ' base name, so its base values follow the current case.
                            CType(thisPara, LinearRangeParameter).setParameter(getCorrosionCase.getParameter(CType(thisPara, LinearRangeParameter).BaseParam.ParamName))
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' this is for safely casting mVaryingParams item to LinearRangeParameter
        ''' </summary>
        ''' <param name="p"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function VaryingToLinearParameter(ByVal p As VaryingParameter) As LinearRangeParameter
            Return p
        End Function
        ''' <summary>
        ''' open the grouping capability of parameters.
        ''' Without the grouping capability, 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getRequiredDoubleParametersInGroup() As List(Of ParamGroup)
            ' For BLC corrosion, the group displayed as "Pipe Properties(V)" is left out. Every
            ' other corrosion type gets the full list.
            If Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.BLC_CORROSION) Then
                Dim aList As New List(Of ParamGroup)

                For Each pg As ParamGroup In _
                        mDoubleParamGroupList

                    If Not CType(pg, AbstractModel).DisplayName.Equals("Pipe Properties(V)") Then
                        aList.Add(pg)
                    End If
                Next

                Return aList
            Else
                ' Returns the member list itself, not a copy, so changing the result changes the
                ' model's groups.
                Return mDoubleParamGroupList
            End If
        End Function
        ''' <summary>
        ''' 
        ''' </summary>
        ''' <param name="paramAdded"></param>
        ''' <param name="paramRemoved"></param>
        ''' <remarks>
        ''' this function may be called before setting currCase as BLC, 
        ''' so in this function, any method that has "BLC/Vertical" in it should not be used?
        ''' </remarks>
        Public Sub onVaryingParamsSelectionChanged(ByVal paramAdded As List(Of LinearRangeParameter), _
                ByVal paramRemoved As List(Of LinearRangeParameter))

            ' Only parameters that pass the Vaild check can become varying. Others keep their
            ' visibility but are never added.
            Dim tempParamList As New List(Of AbstractParameter)

            ' create a temp list of all fully-bounded double parameters

            Dim allObjs As ArrayList

            For Each grp As ParamGroup In mDoubleParamGroupList

                allObjs = grp.getAllParameters

                ' Every parameter in these groups must be a LinearRangeParameter. Any other type
                ' makes this loop throw InvalidCastException.
                For Each thisPara As LinearRangeParameter In allObjs

                    If thisPara.Vaild Then

                        tempParamList.Add(thisPara)
                    End If
                Next

            Next

            ' empty the mVaryingParams
            If mVaryingParams Is Nothing Then
                mVaryingParams = New List(Of VaryingParameter)

            Else
                ' Rebuilt rather than patched, so the list reflects visibility as it stands after
                ' this call.
                mVaryingParams.Clear()

            End If

            For Each ap As AbstractParameter In tempParamList

                Dim tempLinParam As LinearRangeParameter = TryCast(ap, LinearRangeParameter)

                If tempLinParam Is Nothing Then Continue For

                ' if the parameter is supposed to be added into this ParamGroup, then
                ' add it to the Paramgroup


                For Each addedP As LinearRangeParameter In paramAdded
                    ' Matches by name: the candidate's base parameter name against the passed
                    ' parameter's name.
                    If tempLinParam.BaseParam.ParamName = addedP.ParamName Then
                        ap.IsVisible = True
                    End If
                Next

                ' Removal runs after addition, so a name in both lists ends up hidden.
                For Each removedP As LinearRangeParameter In paramRemoved
                    If tempLinParam.BaseParam.ParamName = removedP.ParamName Then
                        ap.IsVisible = False
                    End If
                Next

                ' Visibility is the selection flag. A parameter that was already visible and is in
                ' neither list stays selected.
                If ap.IsVisible Then
                    ' Add into VaryingParams only if it is visible
                    addVaryingParameter(ap)

                End If

            Next

            ' Update param groups
            Dim pgList As ParamGroup() = getParamGroups()
            ' A group is shown only while at least one of its parameters is visible. A group with
            ' none selected is hidden.
            For Each pg As ParamGroup In pgList
                ' set the visibility of each param group to false
                pg.IsVisible = False
                ' if any of its parameter is visible, then make the param group visible
                For Each ap As AbstractParameter In pg.getAllParameters
                    If ap.IsVisible Then
                        pg.IsVisible = True
                        Exit For
                    End If
                Next
            Next

            ' Notify any who needs to know this change
            notifyParameterSelectionListener()

        End Sub

        Public Overrides Function useCreateCaseButton() As Boolean
            Return False
        End Function

        Public Sub notifyParameterSelectionListener()

            ' Only listeners that implement VaryingParameterSelectionListener are told. Other
            ' listeners are skipped.
            For Each imd As IListener In mModelListener

                If TypeOf imd Is VaryingParameterSelectionListener Then

                    CType(imd, VaryingParameterSelectionListener).onVaryingParameterSelectionChanged()

                End If
            Next
        End Sub

        Public Overridable Sub declareParamsToWrap()
            ' Creates the list only when it is absent, so names added earlier are kept.
            If mNamesOfParamToWrap Is Nothing Then
                mNamesOfParamToWrap = New List(Of String)
            End If

        End Sub

        ''' <summary>
        ''' Add a varying parameter into the array list of varyingParams
        ''' </summary>
        ''' <param name="P"></param>
        ''' <remarks></remarks>
        Public Sub addVaryingParameter(ByVal P As VaryingParameter)

            mVaryingParams.Add(P)


        End Sub

        Public Overridable Function getAll_DOUBLE_ParamsInList() As List(Of Parameter)

            Return Nothing

        End Function

        Public Overrides Function getParameterArray() As AbstractParameter()
            Return MyBase.getParameterArray()
        End Function

        Public Function getVaryingParameters() As List(Of VaryingParameter)
            Return mVaryingParams
        End Function

        Protected Sub designCases()
        End Sub

        Public Overridable Sub setVaryingParameter(ByVal VPs As List(Of VaryingParameter))

        End Sub

        Public Function lastParameterRun() As AbstractParameter
            Return Nothing
        End Function

        Public Overrides Sub readParamNode(ByVal xInputDoc As XDocument, ByVal nodeName As String)
            MyBase.readParamNode(xInputDoc, nodeName)
            ' The range groups are built first, so the sweep saved in them is read next.
            collectDoubleParameters()
        End Sub


        Public Overrides Sub generateParamsOfModel(ByVal xNode As XElement, ByVal isOverwriting As Boolean)

            ' Node parameters are generated only for a new case. Any other case action gets only
            ' the base handling.
            If DataController.getCorrosionCase.CASE_ACTION = AggregateModel.CaseAction.[New] Then
                generateParamsOfNode(xNode)

            End If

            MyBase.generateParamsOfModel(xNode, isOverwriting)

        End Sub

        Public Overrides Sub readModelAttributes(ByVal isOverwriting As Boolean)

            MyBase.readModelAttributes(isOverwriting)
            ' attributes for Base module
            finishConstructCurrentValueFields()

        End Sub

        Public Overrides Sub writeCaseFile(ByRef caseFileStream As System.IO.StreamWriter)

        End Sub

        Public Overrides Function wasSimulationSuccess() As Boolean
            Dim cur As Integer = getParameter(NameList.SIMU_COUNT_CURRENT).getIntegerValue
            Dim tot As Integer = getParameter(NameList.SIMU_COUNT_TOTAL).getIntegerValue

            ' Success needs every planned run finished. For example, 12 of 12 succeeds, while 11
            ' of 12 and 0 of 0 do not.
            If tot = 0 Or cur = 0 Then
                Return False
            End If

            Return (cur = tot)

        End Function

        Public Overrides Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)

            MyBase.modifyContent(xDoc, xDocType, xDocPath)

        End Sub

        Public Overrides Sub resetModel()

        End Sub

        Public Function makeNewPointModel(ByRef corrCase As AbstractCase) As PointModel

            Dim p As PointModel = corrCase.makeNewPointModel

            ' Defaults are loaded first, so copySimDuration then sets the duration from this model
            ' on top of them.
            p.readDefaultValue()
            p.copySimDuration(Me)

            Return p

        End Function

        Public Overrides Sub simulate()

            MyBase.simulate()
            ' Output goes to the case temp folder. With AutoFlush, each write reaches the file at
            ' once, so rows written before a pause or stop are already on disk.
            outputWriter = New StreamWriter(DataController.getCorrosionCase(DataController.currentCaseID).fileManager.mtempFolderPath & _
                                            DataController.getCorrosionCase(DataController.currentCaseID).fileManager.generateOutputFileName)
            outputWriter.AutoFlush = True

            ' Create the output file, so that it can be deleted when stop button is clicked before any data is written into this file

            createHeaderForOutputFile(outputWriter)

            prepareSimulation()

            Dim path As String = DataController.getCorrosionCase(DataController.currentCaseID).fileManager.mtempFolderPath
            ' Sent as one string: temp folder path, a comma, then the case name, together with its
            ' length. For example, "tmp\" and "c1" give "tmp\,c1" and 7.
            path = path & "," & DataController.getCorrosionCase(DataController.currentCaseID).fileManager.CaseName
            ' Need this path to create HTML table file during simulation
            PointModel.setCaseDirAndName_F(path, path.Length)

        End Sub

        ''' <summary>
        ''' checks if it's ready for simulation, then if ready starts a thread and runs the 
        ''' simulate method in that thread
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub starSimulation()

            ' Returns without starting a thread when the model is not ready.
            Dim chk As Boolean = Not isReadyForSimulation(True)
            If chk Then
                Return
            End If

            ' simulate runs on its own thread, so this method returns at once. Pause, continue and
            ' stop act on the running run.
            thdRunSimu = New Thread(AddressOf simulate)
            thdRunSimu.Start()

        End Sub

        ''' <summary>
        ''' Should return a hashtable. Each key is a Parameter, and its value is a stepsize, 
        ''' e.g. minValue-0+1-maxValue for the integer parameter, cellNumber of this parameter is (max-min)+1
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function genValuesMatrix() As Dictionary(Of LinearRangeParameter, Double())
            ' One entry per varying parameter, keyed by the parameter. The same parameter listed
            ' twice makes Add throw ArgumentException.
            Dim valuesMatrix As New Dictionary(Of LinearRangeParameter, Double())

            For Each varyingP As VaryingParameter In Me.mVaryingParams
                valuesMatrix.Add(varyingP, varyingP.getValues)
            Next

            Return valuesMatrix
        End Function

        ''' <summary>
        ''' Based on the valueMatrix, generate all possible combinations of params values varying
        ''' e.g.
        ''' P1 = 1 2 3
        ''' P2 = 4 5
        ''' valuesHashtable = {P1 = {1,2,3}, P2 = {4,5}, P3 = {7,8,9,10}}
        ''' generated valueMatricies = {(1,4,7),
        '''                             (1,4,8),...,(1,4,10),...(3,5,9),...
        ''' </summary>
        ''' <param name="valuesMatrix"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function genCombinations(ByVal valuesMatrix As Dictionary(Of LinearRangeParameter, Double())) As List(Of ACombination)

            Dim allCases As New List(Of ACombination)
            Dim allCases_tmp As New List(Of ACombination)

            ' Initialize allCases as the Total Pressure (for bubble entrainment starting pressure)
            If allCases.Count = 0 Then
                ' Every combination starts from the case total pressure, so it is set even when
                ' total pressure does not vary.
                allCases.Add(New ACombination(Me.getCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue))
            End If

            ' Builds the Cartesian product one parameter at a time. With 3, 2 and 4 values, the
            ' list grows 1 to 3 to 6 to 24. No varying parameters leaves the single seed, and a
            ' parameter with no values empties the list.
            For Each entry As KeyValuePair(Of LinearRangeParameter, Double()) In valuesMatrix
                For Each aCase As ACombination In allCases
                    For Each avalue As Double In entry.Value
                        Dim newCase As ACombination = aCase.addValue(entry.Key, avalue)
                        ' When total pressure itself varies, each combination's total pressure
                        ' follows the value picked for it.
                        If CType(entry.Key, VaryingParameter).BaseParam.ParamName = NameList.TOTAL_PRESSURE Then
                            newCase.setTotalPressure(avalue)
                        End If
                        allCases_tmp.Add(newCase)
                    Next
                Next
                ' The expanded list is swapped in here because allCases cannot be changed while
                ' the loop above enumerates it.
                allCases.Clear()
                allCases.AddRange(allCases_tmp)
                allCases_tmp.Clear()
            Next

            Return allCases

        End Function

        Public Shared Sub genCombinations(ByVal valueMatrix As List(Of Double()), ByVal indexParam As Integer, ByVal aCombin As Double(), ByVal allCombins As List(Of Double()))

        End Sub

        Protected Overridable Sub createHeaderForOutputFile(ByVal fs As StreamWriter)

        End Sub
#End Region

        Protected Overridable Sub finishConstructCurrentValueFields()

        End Sub

        Protected Overridable Sub updateCurrentValueFields()

        End Sub

        Public Overrides Sub pauseSimulation()
            Try
                ' The running point model is paused before the base state changes. If it is not
                ' set, the exception is caught and the failure is logged.
                mCurSinglePModel.pauseSimulationWithoutState()
                MyBase.pauseSimulation()
                Trace.WriteLine("Simulation is paused.", TraceEventType.Suspend.ToString)
            Catch ex As Exception
                Trace.WriteLine("Failed to pause " & ex.Message, TraceEventType.Error.ToString)
            End Try
        End Sub

        Public Overrides Sub continueSimulation()
            Try
                mCurSinglePModel.continueSimulationWithoutState()
                MyBase.continueSimulation()
                Trace.WriteLine("Simulation continues...", TraceEventType.Start.ToString)
            Catch ex As Exception
                Trace.WriteLine("Failed to continue simulation.", TraceEventType.Error.ToString)
            End Try
        End Sub

        Public Overrides Sub stopSimulation()
            Try
                MyBase.stopSimulation()
                ' Closing flushes and releases the output file, so it can be deleted after a stop.
                outputWriter.Close()
            Catch ex As Exception
                Trace.WriteLine("Failed to stop simulation.", TraceEventType.Error.ToString)
            End Try
        End Sub

    End Class
End Namespace
