Imports System.IO
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.multicorp.userinterface
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.modeling.observer

Namespace basemodel
''' <summary>
''' This class describes a AbstractCase which is corresponding to a CASE file of the legacy MULTICORP code.
''' Please kindly know that MULTICORP is a legacy code developed in FORTRAN@ZALBEMEX.
''' </summary>
<Serializable()> Public MustInherit Class AbstractCase
    Inherits AggregateModel

#Region ":::::::::: Properties ::::::::::"

    Public Shared MODEL_ACTION As Integer = -1

    Protected isInstanceDisposed As Boolean = False

    ''' <summary>
    ''' a dictionary is for keeping and accessing all contained models.
    ''' </summary>
    ''' <remarks></remarks>
    Protected modelMap As Dictionary(Of String, AbstractModel) = New Dictionary(Of String, AbstractModel)

    Protected useDefaultValues As Boolean = True

    Protected mInstanceIndex As Integer = 0

    ''' <summary>
    ''' Shadows the inherited name and reads and writes the shared
    ''' AbstractModel.mInstancesCurrentCount, so every case changes the same counter.
    ''' </summary>
    Private Shadows Property setInstancesCurrentCount() As Integer
        Get
            Return AbstractModel.mInstancesCurrentCount
        End Get
        Set(ByVal value As Integer)
            AbstractModel.mInstancesCurrentCount = value
        End Set
    End Property


#End Region

#Region ":::::::::: Functions ::::::::::"

    Public Function isLocalizedCorrosionPossible() As Boolean
        If getParameter(NameList.CORROSION_TYPE).getStringValue().Equals(NameList.TLC_CORROSION) Then
            Return False
        ElseIf Not getParameter(NameList.SIMU_TYPE).getStringValue().Equals(NameList.SINGLE_RUN) Then
            Return False
        Else
            Return False
        End If
    End Function

    Public Function isFlowValid() As Boolean
        Dim valid As Boolean = True
        Dim flowType As Integer = getParameter(NameList.FLOW_TYPE).getIntegerValue()
        valid = flowType > 0
        valid = flowType = 1
        Return valid
    End Function

    ''' <summary>
    ''' An unselected engine returns False before the simulation type is read. Both must be chosen
    ''' for the case to be valid.
    ''' </summary>
    Public Function isSimulationValid() As Boolean
        Dim engine As String = getParameter(NameList.SIMULATION_ENGINE).getStringValue()
        If engine.Equals(NameList.TO_SELECT) Then
            Return False
        Else
            Dim simuType As String = getParameter(NameList.SIMU_TYPE).getStringValue()
            Dim valid As Boolean = Not simuType.Equals(NameList.TO_SELECT)
            Return valid
        End If
    End Function

    ''' <summary>
    ''' Only one rule is checked: corrosion type 2 needs flow type 0, 2 or 3. For example, type 2
    ''' with flow 1 is inconsistent, and every other combination passes.
    ''' </summary>
    Public Overrides Function areOptionsConsistent() As Boolean
        Dim corrosionType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue()
        Dim flowType As Integer = getParameter(NameList.FLOW_TYPE).getIntegerValue()
        Dim simuType As Integer = getParameter(NameList.SIMU_TYPE).getIntegerValue()
        Dim consistent As Boolean = True
        If corrosionType = 2 And flowType <> 0 And Not (flowType = 2) And Not (flowType = 3) Then consistent = False
        Return consistent
    End Function

#Region ":: Constructors and overloaded methods ::"

    Public Sub New()
        Trace.WriteLine(MyBase.getClassName)
        mModelName = Me.getModelType()
        mFileManager = New InputFileManager()
        ' The absolute count is raised before it is read, so the first case created gets index 1.
        AbstractModel.mInstancesAbsoluteCount += 1
        mInstanceIndex = AbstractModel.mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub


#End Region

#Region "<:::: Getters and Setters ::::>"
    Public Overrides Function getModelType() As String
        Return NameList.MODEL_TYPE_CORROSION_CASE
    End Function

    ''' <summary>
    ''' Select the corrosion type, which is an instance of the type of base models
    ''' </summary>
    ''' <param name="corrosionType"></param>
    ''' <remarks></remarks>
    Public Overrides Sub selectCorrosionType(ByVal corrosionType As Integer)

        ' The range check runs before anything changes, so an out-of-range value leaves the
        ' parameter as it was and onCorrosionTypeChanged is not called.
        If (corrosionType < 0 Or corrosionType > 2) Then 'Basic Corrosion Types: NONE = 0, FIXED_RATE = 1, TLC = 2
            Throw New Exception("Corrosion type must be within [0,2]")
        Else
            getParameter(NameList.CORROSION_TYPE).setValue(corrosionType, True, True)
            onCorrosionTypeChanged()
        End If
    End Sub


    ''' <summary>
    ''' Clear the corrosion results
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clear()
        CorrosionResult.clear() 'clear the results
    End Sub

    ''' <summary>
    ''' Generate a corrosion case file according to the user-specified path
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub generateCaseFile()
        Try
            Dim saveMulticorpDlg As New SaveFileDialog
            Dim mcaseStrm As FileStream = Nothing
            Dim caseStrmWrt As StreamWriter = Nothing
            saveMulticorpDlg.Filter = NameList.FILTER_MULTICORP_CASE
            saveMulticorpDlg.FilterIndex = 0
            saveMulticorpDlg.RestoreDirectory = True
            saveMulticorpDlg.CheckFileExists = False
            saveMulticorpDlg.CheckPathExists = True
            saveMulticorpDlg.OverwritePrompt = True
            saveMulticorpDlg.Title = NameList.CASE_CREATE_TITLE

            ' Nothing is written if the dialog is cancelled. FileMode.Create truncates an existing
            ' file once the overwrite prompt is accepted.
            If saveMulticorpDlg.ShowDialog() = DialogResult.OK Then
                mcaseStrm = File.Open(saveMulticorpDlg.FileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                caseStrmWrt = New StreamWriter(mcaseStrm)
                ' Each line reaches the file as soon as it is written.
                caseStrmWrt.AutoFlush = True

                ' writeCaseFile is overridable, so a subclass can add sections after the header.
                getCorrosionCase().writeCaseFile(caseStrmWrt)

                caseStrmWrt.Close()
                Trace.WriteLine("Case file was generated successfully and saved at " + saveMulticorpDlg.FileName, TraceEventType.Information.ToString)
            End If
        Catch ex As Exception
            ' Failures are only traced and not rethrown, so the caller cannot tell whether the
            ' file was written.
            Trace.WriteLine("Failed to generate a case file" + vbCrLf +
               "Details: " + ex.Message + vbCrLf +
               "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Write the case file in accordance to the MULTICORP plain text structure
    ''' </summary>
    ''' <param name="caseFileStream"></param>
    ''' <remarks></remarks>
    Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
        writeCaseFileHeader(caseFileStream)
    End Sub

    Public Overrides Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, Optional ByVal newFileName As String = "")
        ' Only a modified case is written. Otherwise only a trace line is emitted.
        If isModified() Then
            Dim langSettingValue As Integer = CType(DataController.getSettingValueByName(NameList.LANGUAGE), Integer)
            langSettingValue = CType(getParameter(NameList.CASE_LANGUAGE).getValue, Integer)

            language = NameList.LANGUAGE_OPTIONS(langSettingValue)

            fileManager.saveXMLTemp(generateInputXMLDoc, "")
            ' The modified flag is cleared only after saveXMLTemp returns, so an exception there
            ' leaves the case marked modified.
            setModified(False)
            Trace.WriteLine("Saved " + ModelName + " successfully" +
                            " to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT,
                            TraceEventType.Information.ToString)
        Else
            Trace.WriteLine("The " + ModelName + " has already been saved" +
                " to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT,
                TraceEventType.Information.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Every header line starts with "#", and a blank line ends the header. The timestamp uses
    ''' local time and the local zone, so it depends on the machine's settings.
    ''' </summary>
    Public Sub writeCaseFileHeader(ByVal caseFileStream As StreamWriter)
        caseFileStream.WriteLine("# MULTICORP " + (New MulticorpVersion).MinorVersion)
        caseFileStream.WriteLine("# Case File format of MULTICORP 5: " + fileManager.CaseName)
        caseFileStream.WriteLine("# Input file name: " + fileManager.InputFilePath)
        caseFileStream.WriteLine("# Author: " & System.Environment.UserName)
        caseFileStream.WriteLine("# Date and time: " + DateTime.Now().ToLocalTime().ToString + ", " +
                                 TimeZoneInfo.Local.ToString())
        caseFileStream.WriteLine("")
    End Sub


    Public Overridable Sub useCompositionModel(ByVal useEmptyModel As Boolean)
        'do nothing
    End Sub

    Public Overridable Sub useCondensation(ByVal corrosionType As Integer, ByVal useEmptyModel As Boolean)
        'do nothing
    End Sub

    Public Overridable Sub selectSimulationType(ByVal simulationType As Integer, ByVal useEmptyModel As Boolean)
        'do nothing
    End Sub


    Public Overridable Sub onCorrosionTypeChanged()
        'do nothing
    End Sub

    Public Overridable Sub onFlowTypeChanged()
        'do nothing
    End Sub

    Public Overridable Sub onSimulationEngineChanged()
        'do nothing
    End Sub

    Public Overridable Sub onSimulationTypeChanged()
        'do nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown name instead of throwing, so callers must check the result.
    ''' </summary>
    Public Overrides Function getModel(ByVal modelName As String) As AbstractModel
        If modelMap.ContainsKey(modelName) Then
            Return modelMap(modelName)
        Else
            Return Nothing
        End If
    End Function

    Public Function getModels() As AbstractModel()
        Dim models As List(Of AbstractModel) = New List(Of AbstractModel)
        For Each model As AbstractModel In modelMap.Values
            models.Add(model)
        Next
        Return models.ToArray
    End Function

    ''' <summary>
    ''' Removing a name that is not present does nothing.
    ''' </summary>
    Public Overrides Sub clearModel(ByVal modelName As String)
        If modelMap.ContainsKey(modelName) Then
            modelMap.Remove(modelName)
        End If
    End Sub


    ''' <summary>
    ''' The first model registered under a type is kept. A later call with the same type is ignored,
    ''' so clearModel must come first to replace it.
    ''' </summary>
    Public Overrides Sub setModel(ByVal modelType As String, ByVal model As AbstractModel)
        'will add a new key-value pair into dictionary if the key does not exist yet
        If Not modelMap.ContainsKey(modelType) Then
            modelMap.Add(modelType, model)
        Else
            'key already exists
        End If
    End Sub

    ''' <summary>
    ''' The case is its own root, so models that ask for their case reach this instance.
    ''' </summary>
    Public Overrides Function getCorrosionCase() As AggregateModel
        Return Me
    End Function

    Public Function getCorrosionType() As Integer
        Return CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).getOptionIndex()
    End Function

    ''' <summary>
    ''' evaluate if the corrosion case is ready for line model calculations
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function readyForLineModel() As Boolean
        ' Only corrosion type 1 can be ready. It needs the chemistry model, the flow model and the
        ' pipeline to have their prerequisites done, and every other type returns False at once.
        Dim prereqDone As Boolean = False
        Select Case getParameter(NameList.CORROSION_TYPE).getIntegerValue
            Case 0
                Return False
            Case 1
                prereqDone = isPrereqDone(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)) And
                    isPrereqDone(getModel(NameList.MODEL_NAME_FLOW_MODEL))
            Case Else
                Return False
        End Select
        ' The pipeline check is applied only after the type 1 checks. And does not short-circuit,
        ' so all three checks run.
        prereqDone = prereqDone And
            isPrereqDone(getModel(NameList.MODEL_NAME_PIPELINE))
        Return prereqDone
    End Function

#End Region

#Region ":: Compiling ::"

    Private Sub notifyCorrosionTypeListeners()
        ' The listener list may be Nothing. Only listeners that implement the matching interface
        ' are notified.
        If mModelListener Is Nothing Then Exit Sub
        Dim iListener As IListener
        For Each iListener In mModelListener
            If TypeOf iListener Is CorrosionTypeListener Then
                CType(iListener, CorrosionTypeListener).onCorrosionTypeChanged()
            End If
        Next
    End Sub

    Private Sub notifySimulationTypeListeners()
        If mModelListener Is Nothing Then Exit Sub
        Dim iListener As IListener
        For Each iListener In mModelListener
            If TypeOf iListener Is SimulationTypeListener Then
                CType(iListener, SimulationTypeListener).onSimulationTypeChanged()
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Composition, flow and corrosion models must all be set, or a NullReferenceException is
    ''' thrown. The condensation model is not reset here.
    ''' </summary>
    Public Overrides Sub resetModel()
        mCompositionModel.resetModel()
        mFlowModel.resetModel()
        mCorrosionModel.resetModel()
    End Sub

    ''' <summary>
    ''' Composition runs first, then flow. Condensation is optional and runs last, only when
    ''' present.
    ''' </summary>
    Public Overridable Sub preCalculate()
        Trace.Write("Start calculation of combined models.", TraceEventType.Start.ToString)

        mCompositionModel.doCalculation()
        mFlowModel.doCalculation()
        If mCondensationModel IsNot Nothing Then
            mCondensationModel.doCalculation()
        End If

        Trace.Write("Finish calculation of combined models.", TraceEventType.Stop.ToString)

    End Sub

    Public Sub collectVaryingParameters(ByVal mDoubleParamGroupList As List(Of ParamGroup))

    End Sub

    ''' <summary>
    ''' Option 2 is TLC in the numbering checked by selectCorrosionType.
    ''' </summary>
    Public Function isTLCSelected() As Boolean
        Return (CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = 2)
    End Function

    Public Function isCO2Selected() As Boolean
        Return (CType(getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = 3)
    End Function

    Public Function hasCondensationModel() As Boolean
        Return (Me.mCondensationModel IsNot Nothing)
    End Function

    ''' <summary>
    ''' Requires mCurrentSection to be set. Both values are copied from the current section into
    ''' case parameters.
    ''' </summary>
    Public Sub updateSection()
        getParameter(NameList.SECTION_INCLINATION).setValue(mCurrentSection.getInclination, True, True)
        getParameter(NameList.SECTION_DIAMETER).setValue(mCurrentSection.getDiameter, True, True)
    End Sub

#Region "/Calculating "

    Private Sub doAutoCalculate(ByRef model As AbstractModel)
        ' And does not short-circuit, so areSubProcsDone is evaluated even when model is Nothing.
        If model IsNot Nothing And areSubProcsDone() Then
            model.autoCalculate()
        End If
    End Sub
#End Region

#End Region

End Class
End Namespace
