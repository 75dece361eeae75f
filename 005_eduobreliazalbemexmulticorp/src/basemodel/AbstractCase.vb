' Holds the sub-models of one corrosion case and routes them by name: named fields hold the
' composition, flow, corrosion, condensation, pipeline, result and other models, and a dictionary
' holds any other name, with setModel, getModel and clearModel reading and writing both. The case
' checks its option parameters for validity and consistency, writes a case file through a save
' dialog, and saves itself through its file manager when modified. For parametric and line runs it
' builds range parameter groups over the numeric inputs of the case and its sub-models. resetModel
' and preCalculate need the composition and flow models set first, and resetModel also needs the
' corrosion model. Two placeholder models, EmptyComposition and EmptyGasLiquidFlow, return NaN
' where a real model would compute a value.
#Region " Imports "

Imports System.Diagnostics.Trace
Imports System.IO
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.component
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.test
Imports edu.obrelia.zalbemex.modeling.ui.util
Imports edu.obrelia.zalbemex.multicorp.core
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.userinterface

#End Region

Namespace basemodel

#Region " AbstractCase class "

    '*********************************************************************
    ''' <summary>
    ''' Base model of model
    ''' </summary>
    '*********************************************************************
    <Serializable()> Partial Public MustInherit Class AbstractCase
        Inherits AggregateModel

        ''' <summary>
        ''' Position of the corrosion; the values are the CORROSION_TYPE options that callers pass.
        ''' </summary>
        Public Enum CorrosionPosition
            ''' <summary>
            ''' POINT is 1 and TOP_OF_LINE is 2, so TOP_OF_LINE equals the corrosion type value 2
            ''' that isTLCSelected, areOptionsConsistent and readyForLineModel test.
            ''' </summary>
            POINT = 1
            TOP_OF_LINE = 2
        End Enum

        ''' <summary>
        ''' Shared by every instance; it starts at -1 and the shared constructor sets it to -1
        ''' again.
        ''' </summary>
        Public Shared MODEL_ACTION As Integer = -1

        Protected isInstanceDisposed As Boolean = False

        ''' <summary>
        ''' a dictionary is for keeping and accessing all contained models.
        ''' </summary>
        ''' <remarks></remarks>
        Protected modelMap As Dictionary(Of String, AbstractModel) = New Dictionary(Of String, AbstractModel)

        Protected useDefaultValues As Boolean = True

        ''' <summary>
        ''' Filled through setModel and read through getModel. resetModel, preCalculate and
        ''' updateSection use these fields without a null check, so the models they touch must be
        ''' set before those calls.
        ''' </summary>
        Protected mCompositionModel, mCondensationModel, mPourbaixModel, mSliceModel As AbstractModel
        Protected mFlowModel As FlowModel
        Protected mCorrosionModel, mLocCorrModel As CorrosionModel
        Protected mPipelineModel As PipeLine
        Protected mCorrosionResult As CorrosionResult
        Protected mCurrentSection As PipeSection
        ''' <summary>
        ''' Index of the point being worked on, read and written only through getCurrentPoint and
        ''' setCurrentPoint.
        ''' </summary>
        Protected mCurrentPoint As Integer

        ''' <summary>
        ''' Reads and writes the counter shared by all AbstractModel instances, so the constructor's
        ''' increment through it is seen by every model.
        ''' </summary>
        Private Property setInstancesCurrentCount() As Integer
            Get
                setInstancesCurrentCount = AbstractModel.mInstancesCurrentCount
            End Get
            Set(ByVal Value As Integer)
                AbstractModel.mInstancesCurrentCount = Value
            End Set
        End Property

        Shared Sub New()
            MODEL_ACTION = -1
        End Sub

#Region "Properties & their getter/setter"
        ''' <summary>
        ''' Both checks must pass: a TLC corrosion type gives False whatever the simulation type,
        ''' and so does a single-run-free simulation type, e.g. a batch run with general corrosion.
        ''' </summary>
        Public Function isLocalizedCorrosionPossible() As Boolean
            If Me.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then Return False
            If Not Me.getParameter(NameList.SIMU_TYPE).getStringValue.Equals(NameList.SINGLE_RUN) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The result depends only on the second assignment: flow type 1 gives True and every other
        ''' value, including 3 or 4, gives False.
        ''' </summary>
        Public Function isFlowValid() As Boolean
            Dim valid As Boolean = True
            Dim flowType As Integer = getParameter(NameList.FLOW_TYPE).getIntegerValue()
            valid = flowType > 0
            valid = flowType = 1
            Return valid
        End Function

        ''' <summary>
        ''' The engine is checked before the simulation type, so an unselected engine gives False
        ''' even when a simulation type is chosen.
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

#End Region

        ''' <summary>
        ''' Only one rule is checked: corrosion type 2 (TLC) needs flow type 0 or a gas flow, 3 or 4
        ''' (NameList.FLOW_TYPE_OPTIONS). For example, type 2 with flow 1 is inconsistent, and every
        ''' other combination passes.
        ''' </summary>
        Public Overrides Function areOptionsConsistent() As Boolean
            Dim corrosionType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue()
            Dim flowType As Integer = getParameter(NameList.FLOW_TYPE).getIntegerValue()
            Dim simuType As Integer = getParameter(NameList.SIMU_TYPE).getIntegerValue()
            Dim consistent As Boolean = True
            If corrosionType = 2 And flowType <> 0 And Not (flowType = 3) And Not (flowType = 4) Then consistent = False
            Return consistent
        End Function

#Region "Initialization methods"

        ''' <summary>
        ''' getModelType is overridable, so a derived override runs here before the derived
        ''' constructor's own body does.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            isInstanceDisposed = False
            useDefaultValues = True
            mInstanceIndex = 0
            Trace.WriteLine(getClassName())
            mModelName = getModelType()

            mFileManager = New InputFileManager

            ' The absolute count only grows here, and the new value becomes this case's index:
            ' with two cases built earlier, the count goes from 2 to 3 and this case gets index 3.
            AbstractModel.mInstancesAbsoluteCount = AbstractModel.mInstancesAbsoluteCount + 1
            mInstanceIndex = AbstractModel.mInstancesAbsoluteCount
            setInstancesCurrentCount = setInstancesCurrentCount + 1
        End Sub

        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_CORROSION_CASE
        End Function

        ''' <summary>
        ''' Assign corrosion type to this model and set parameters related to the selected corrosion type to be visible.
        ''' The default type is condensation.
        ''' </summary>
        ''' <param name="corrosionType"></param>
        ''' <remarks></remarks>
        Public Overrides Sub selectCorrosionType(ByVal corrosionType As Integer)
            ' An out-of-range value throws before the parameter is touched, so a rejected call
            ' leaves the case unchanged and fires no hook.
            If corrosionType < 0 Or corrosionType > 2 Then Throw New Exception("Corrosion type must be within [0,2]")

            Me.getParameter(NameList.CORROSION_TYPE).setValue(corrosionType, True, True)

            ' notify listeners of corrosion type change
            onCorrosionTypeChanged()
        End Sub

        Public Sub clear()
            CorrosionResult.clear()
        End Sub

        ''' <summary>
        ''' Cancelling the dialog writes nothing. Any failure while opening or writing is logged to
        ''' Trace and not rethrown, so callers get no signal that the file was not made.
        ''' </summary>
        Public Overrides Sub generateCaseFile()
            Try
                Dim saveDialog As New System.Windows.Forms.SaveFileDialog
                Dim caseFile As FileStream = Nothing
                Dim caseFileSw As StreamWriter = Nothing

                ' open a save dialog for user to check where to save the case file
                saveDialog.Filter = NameList.FILTER_MULTICORP_CASE
                saveDialog.FilterIndex = 0
                saveDialog.RestoreDirectory = True
                saveDialog.CheckFileExists = False
                saveDialog.CheckPathExists = True
                saveDialog.OverwritePrompt = True
                saveDialog.Title = NameList.CASE_CREATE_TITLE
                If saveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' FileMode.Create truncates an existing file; OverwritePrompt has already
                    ' asked the user to confirm that.
                    caseFile = File.Open(saveDialog.FileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    caseFileSw = New StreamWriter(CType(caseFile, Stream))
                    ' With AutoFlush each write reaches the file at once, so if writeCaseFile
                    ' throws midway the lines written so far stay on disk.
                    caseFileSw.AutoFlush = True
                    Try
                        ' getCorrosionCase returns this instance, so the call dispatches to the
                        ' derived class's writeCaseFile override.
                        getCorrosionCase().writeCaseFile(caseFileSw)
                    Finally
                        ' Closing the StreamWriter also closes the FileStream under it, so the
                        ' file is released even when writing throws; the outer Catch then logs the
                        ' error.
                        caseFileSw.Close()
                    End Try
                    Trace.WriteLine("Case file was generated successfully and saved at " + saveDialog.FileName, TraceEventType.Information.ToString)
                End If
            Catch caseFileEx As Exception
                Trace.WriteLine("Failed to generate a case fileDetails: " + caseFileEx.Message + vbCrLf + "StackTrace: " + caseFileEx.StackTrace, TraceEventType.Error.ToString)
            End Try
        End Sub

        Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
            writeCaseFileHeader(caseFileStream)
            ' Add sub routines to derived classes to write case file with simulation models' parameters.
        End Sub

        Public Overrides Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, Optional ByVal newFileName As String = "")
            If isModified() Then
                ' The language setting read here is replaced on the next line by the case's own
                ' CASE_LANGUAGE option index, which picks the entry of LANGUAGE_OPTIONS; index 1
                ' selects LANGUAGE_OPTIONS(1), and an index outside the array throws.
                Dim siLanguage As Integer = CInt(DataController.getSettingValueByName(NameList.LANGUAGE))
                siLanguage = CInt(Me.getParameter(NameList.CASE_LANGUAGE).getValue)
                language = NameList.LANGUAGE_OPTIONS(siLanguage)
                ' The modified flag is cleared only after saveXmlTemp returns and, unless inTemp, the
                ' archive is written. If either fails, the case stays modified and the next save
                ' writes again.
                fileManager.saveXmlTemp(generateInputXMLDoc(), newFileName)
                If Not inTemp AndAlso Not fileManager.saveMCORP() Then Exit Sub
                setModified(False)
                Trace.WriteLine("Saved " + ModelName + " successfully to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT, TraceEventType.Information.ToString)
            Else
                ' An unmodified case writes nothing; only the message is logged.
                Trace.WriteLine("The " + ModelName + " has already been saved to file " + fileManager.CaseName + NameList.MULTICORP_ARCHIVE_FILE_EXT, TraceEventType.Information.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Every header line starts with "# " and a blank line ends the header. The text comes from
        ''' the file manager's case name and input path, the current user and the local time with
        ''' its time zone.
        ''' </summary>
        Public Sub writeCaseFileHeader(ByVal caseFileStream As StreamWriter)
            Dim version = New MulticorpVersion()
            caseFileStream.WriteLine("# MULTICORP " & version.MinorVersion)
            caseFileStream.WriteLine("# Case File format of MULTICORP 5: " & fileManager.CaseName)
            caseFileStream.WriteLine("# Input file name: " & fileManager.InputFilePath)
            caseFileStream.WriteLine("# Author: " + Environment.UserName)
            caseFileStream.WriteLine("# Date and time: " & Date.Now.ToLocalTime.ToString + ", " + TimeZoneInfo.Local.ToString)
            caseFileStream.WriteLine("")
        End Sub

#End Region

        ''' <summary>
        ''' These hooks do nothing here; derived cases override them to swap models or react when
        ''' the corrosion, flow, simulation type or engine changes. selectCorrosionType calls
        ''' onCorrosionTypeChanged after setting the parameter.
        ''' </summary>
        Public Overridable Sub useCompositionModel(ByVal useEmptyModel As Boolean)
        End Sub

        Public Overridable Sub useCondensation(ByVal corrosionType As Integer, ByVal useEmptyModel As Boolean)
        End Sub

        Public Overridable Sub selectSimulationType(ByVal simulationType As Integer, ByVal useEmptyModel As Boolean)
        End Sub

        Public Overridable Sub onCorrosionTypeChanged()
        End Sub

        Public Overridable Sub onFlowTypeChanged()
        End Sub

        Public Overridable Sub onSimulationTypeChanged()
        End Sub

        Public Overridable Sub onSimulationEngineChanged()
            'do nothing
        End Sub

        ''' <summary>
        ''' Each concrete case supplies its own PointModel type.
        ''' </summary>
        Public MustOverride Function makeNewPointModel() As PointModel


#Region "Key method of model"

        ''' <summary>
        ''' Answers to both the MODEL_NAME_* and the MODEL_TYPE_* keys; other names are looked up in
        ''' modelMap. Returns Nothing for alias names that setModel accepts and for unknown names.
        ''' </summary>
        Public Overrides Function getModel(ByVal modelName As String) As AbstractModel
            Select Case modelName
                Case NameList.MODEL_NAME_COMPOSITION, NameList.MODEL_TYPE_CHEMISTRY_MODEL
                    Return mCompositionModel
                Case NameList.MODEL_NAME_FLOW_MODEL
                    Return mFlowModel
                Case NameList.MODEL_NAME_CORROSION_MODEL
                    Return mCorrosionModel
                Case NameList.MODEL_NAME_LOCALIZED_CORROSION
                    Return mLocCorrModel
                Case NameList.MODEL_NAME_CONDENSATION
                    Return mCondensationModel
                Case NameList.MODEL_NAME_PIPELINE, NameList.MODEL_TYPE_PIPELINE
                    Return mPipelineModel
                Case NameList.MODEL_NAME_CORROSION_RESULT
                    Return mCorrosionResult
                Case NameList.MODEL_NAME_POURBAIX_MODEL
                    Return mPourbaixModel
                Case NameList.MODEL_NAME_SLICE_MODEL
                    Return mSliceModel
                Case Else
                    ' Checking the key first avoids a KeyNotFoundException, so an unknown name
                    ' falls through to Return Nothing.
                    If modelMap.ContainsKey(modelName) Then
                        Return modelMap(modelName)
                    End If
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Only models held in modelMap are returned, not those in the named fields. A new array is
        ''' built on each call, in the dictionary's enumeration order.
        ''' </summary>
        Public Function getModels() As AbstractModel()
            Dim models As List(Of AbstractModel) = New List(Of AbstractModel)
            For Each model As AbstractModel In modelMap.Values
                models.Add(model)
            Next
            Return models.ToArray
        End Function

        ''' <summary>
        ''' MODEL_NAME_CORROSION_RESULT has no case here, so that slot keeps its model. Other names
        ''' are removed from modelMap.
        ''' </summary>
        Public Overrides Sub clearModel(ByVal modelName As String)
            Select Case modelName
                Case NameList.MODEL_NAME_COMPOSITION, NameList.MODEL_TYPE_CHEMISTRY_MODEL
                    mCompositionModel = Nothing
                Case NameList.MODEL_NAME_FLOW_MODEL
                    mFlowModel = Nothing
                ' The run-type names clear the same corrosion slot that setModel fills for them.
                Case NameList.MODEL_NAME_CORROSION_MODEL,
                     NameList.BATCH_RUN,
                     NameList.SINGLE_RUN,
                     NameList.MODEL_NAME_TOPCORP
                    mCorrosionModel = Nothing
                Case NameList.MODEL_NAME_LOCALIZED_CORROSION
                    mLocCorrModel = Nothing
                Case NameList.MODEL_NAME_CONDENSATION
                    mCondensationModel = Nothing
                Case NameList.MODEL_NAME_PIPELINE, NameList.MODEL_TYPE_PIPELINE
                    mPipelineModel = Nothing
                Case NameList.MODEL_NAME_POURBAIX_MODEL
                    mPourbaixModel = Nothing
                Case NameList.MODEL_NAME_SLICE_MODEL
                    mSliceModel = Nothing
                ' A name that is neither a slot key nor in modelMap is ignored.
                Case Else
                    If modelMap.ContainsKey(modelName) Then
                        modelMap.Remove(modelName)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Several names share one slot: both flow names fill mFlowModel, and BATCH_RUN, SINGLE_RUN
        ''' and MODEL_NAME_TOPCORP fill mCorrosionModel. getModel answers only to the MODEL_NAME_*
        ''' keys. A model of the wrong type throws InvalidCastException. Any other name goes into
        ''' modelMap, where the first model registered under it is kept.
        ''' </summary>
        Public Overrides Sub setModel(ByVal modelName As String, ByVal model As AbstractModel)
            Select Case modelName
                Case NameList.MODEL_NAME_COMPOSITION, NameList.MODEL_TYPE_CHEMISTRY_MODEL
                    mCompositionModel = model
                Case NameList.MODEL_NAME_FLOW_MODEL, NameList.MODEL_NAME_OIL_WATER_WW_FLOW
                    mFlowModel = CType(model, FlowModel)
                Case NameList.MODEL_NAME_CORROSION_MODEL,
                     NameList.BATCH_RUN,
                     NameList.SINGLE_RUN,
                     NameList.MODEL_NAME_TOPCORP
                    mCorrosionModel = CType(model, CorrosionModel)
                Case NameList.MODEL_NAME_LOCALIZED_CORROSION
                    mLocCorrModel = CType(model, CorrosionModel)
                Case NameList.MODEL_NAME_CONDENSATION
                    mCondensationModel = model
                Case NameList.MODEL_NAME_PIPELINE, NameList.MODEL_TYPE_PIPELINE
                    mPipelineModel = CType(model, PipeLine)
                Case NameList.MODEL_NAME_CORROSION_RESULT
                    mCorrosionResult = CType(model, CorrosionResult)
                Case NameList.MODEL_NAME_POURBAIX_MODEL
                    mPourbaixModel = model
                Case NameList.MODEL_NAME_SLICE_MODEL
                    mSliceModel = model
                Case Else
                    'will add a new key-value pair into dictionary if the key does not exist yet
                    If Not modelMap.ContainsKey(modelName) Then
                        modelMap.Add(modelName, model)
                    Else
                        'key already exists
                    End If
            End Select
        End Sub

        Public Overrides Function getCorrosionCase() As AggregateModel
            Return Me
        End Function

        Public Overrides Function getCurrentPoint() As Integer
            Return mCurrentPoint
        End Function

        ''' <summary>
        ''' point is only read, so passing it ByRef has no effect on the caller's variable.
        ''' </summary>
        Public Overrides Sub setCurrentPoint(ByRef point As Integer)
            mCurrentPoint = point
        End Sub

#End Region

#Region " Corrosion and simulation type handling "


#Region "functions related to corrosion type"

        Public Function getCorrosionType() As Integer
            ' Casts to OptionParameter, so a CORROSION_TYPE parameter of another type throws
            ' InvalidCastException.
            Return CType(Me.getParameter(NameList.CORROSION_TYPE), OptionParameter).getOptionIndex
        End Function

        ''' <summary>
        ''' Type 1 needs the composition and flow models done and type 2 needs the condensation
        ''' model; either then also needs the pipeline. Type 0 or any other value returns False
        ''' before the pipeline is checked. With type 2, condensation done and the pipeline not
        ''' done, the result is False.
        ''' </summary>
        Public Overrides Function readyForLineModel() As Boolean
            Dim ret As Boolean = False

            Select Case Me.getParameter(NameList.CORROSION_TYPE).getIntegerValue
                Case 0 ' UNDEFINED
                    Return False
                Case 1 ' General corrosion - no condensation
                    ret = isPrereqDone(getModel(NameList.MODEL_NAME_COMPOSITION)) And _
                        isPrereqDone(getModel(NameList.MODEL_NAME_FLOW_MODEL))
                Case 2 ' Condensation
                    ret = isPrereqDone(getModel(NameList.MODEL_NAME_CONDENSATION))
                Case Else
                    Return False
            End Select
            ret = ret And isPrereqDone(getModel(NameList.MODEL_NAME_PIPELINE))

            Return ret
        End Function

        ''' <summary>
        ''' Walks the model's listeners and calls only those that implement CorrosionTypeListener;
        ''' without a listener list it returns at once.
        ''' </summary>
        Private Sub notifyCorrosionTypeListeners()
            If mModelListener Is Nothing Then Return
            For Each listener As IListener In mModelListener
                If TypeOf listener Is CorrosionTypeListener Then
                    CType(listener, CorrosionTypeListener).onCorrosionTypeChanged()
                End If
            Next
        End Sub

#End Region

#Region "handle simulation type"

        ''' <summary>
        ''' Same walk as for corrosion type, but calls only SimulationTypeListener implementations.
        ''' </summary>
        Private Sub notifySimulationTypeListeners()
            If mModelListener Is Nothing Then Return
            For Each listener As IListener In mModelListener
                If TypeOf listener Is SimulationTypeListener Then
                    CType(listener, SimulationTypeListener).onSimulationTypeChanged()
                End If
            Next
        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Resets only the composition, flow and corrosion models, and all three must be set.
        ''' </summary>
        Public Overrides Sub resetModel()
            mCompositionModel.resetModel()
            mFlowModel.resetModel()
            mCorrosionModel.resetModel()
        End Sub

        ''' <summary>
        ''' The order is composition, then flow, then condensation when present. The Start and Stop
        ''' names of TraceEventType are used as the categories of Trace.Write.
        ''' </summary>
        Public Overridable Sub preCalculate()
            Write("Start calculation of combined models.", TraceEventType.Start.ToString)
            mCompositionModel.doCalculation()
            mFlowModel.doCalculation()
            If mCondensationModel IsNot Nothing Then
                mCondensationModel.doCalculation()
            End If
            Write("Finish calculation of combined models.", TraceEventType.Stop.ToString)
        End Sub

        ''' <summary>
        ''' The range groups of a parametric or line run, one per model of the case's conditions and the pipe
        ''' properties, each a range parameter (hidden until chosen) per numeric input. They are the model's own
        ''' groups (saved with it); those it holds already (read from its case file) are kept, bound anew.
        ''' </summary>
        Public Sub collectVaryingParameters(ByVal model As AbstractModel, mDoubleParamGroupList As List(Of ParamGroup))
            ' The old groups are cloned before the table is cleared, so existing groups and their
            ' ranges can be reused below; groups whose source is not in the list below are not put
            ' back.
            Dim old As Hashtable = model.getParamGroupTable().Clone()
            model.getParamGroupTable().Clear()
            ' The sources are the case itself, composition, flow and the pipeline's "Pipe
            ' Properties" group. A missing pipeline yields Nothing through ?., and every Nothing
            ' entry is skipped on the next line.
            For Each m As AbstractModel In New AbstractModel() {Me, mCompositionModel, mFlowModel, mPipelineModel?.getParamGroup("Pipe Properties")}
                If m Is Nothing Then Continue For
                ' Each group is keyed by the source's display name plus "(V)", e.g. a source named
                ' X gets group "X(V)". A Hashtable returns Nothing for a missing key, so a new
                ' group is made only when none was kept.
                Dim g As ParamGroup = If(old(m.DisplayName & "(V)"), New ParamGroup(model, m.DisplayName & "(V)"))
                model.getParamGroupTable()(g.ModelName) = g
                For Each p As AbstractParameter In m.getAllParameters()
                    ' Only non-output parameters of type Parameter get a range.
                    If TypeOf p Is Parameter AndAlso Not p.IsOutput Then
                        ' A range found in the group is reused and keeps its visibility; only a
                        ' newly made range starts hidden. Parameter P maps to range "P(V)".
                        Dim r As LinearRangeParameter = If(g.getParameter(p.ParamName & "(V)"), New LinearRangeParameter(g, CType(p, Parameter)) With {.IsVisible = False})
                        ' Rebinding to the live parameter and validating the range keeps a reused
                        ' range tied to the current model instead of the one it was read with.
                        r.setParameter(p)
                        r.ValidateRange()
                        g.addParameter(r)
                    End If
                Next
                ' Groups are appended to the caller's list, which is not cleared here, so a second
                ' call adds them again.
                mDoubleParamGroupList.Add(g)
            Next
        End Sub

        Public Function isTLCSelected() As Boolean
            ' Compares the option's current index with 2.
            Return CType(Me.getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = 2
        End Function

        Public Function isCO2Selected() As Boolean
            ' Compares the option's current index with 3.
            Return CType(Me.getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption = 3
        End Function

        Public Function hasCondensationModel() As Boolean
            Return (mCondensationModel IsNot Nothing)
        End Function

        ''' <summary>
        ''' Copies the inclination and diameter of mCurrentSection into the case's parameters;
        ''' mCurrentSection must be set first.
        ''' </summary>
        Public Sub updateSection()
            Me.getParameter(NameList.SECTION_INCLINATION).setValue(mCurrentSection.getInclination(), True, True)
            Me.getParameter(NameList.SECTION_DIAMETER).setValue(mCurrentSection.getDiameter(), True, True)
        End Sub

        Private Sub doAutoCalculate(ByRef model As AbstractModel)
            ' With And both operands are evaluated, so areSubProcsDone runs even when model is
            ' Nothing; autoCalculate runs only when a model is given and areSubProcsDone returns
            ' True.
            If model IsNot Nothing And areSubProcsDone() Then
                model.autoCalculate()
            End If
        End Sub
    End Class

#End Region

#Region "EmptyComposition model for Co2 in case condensation is not selected"

    Partial Public Class EmptyComposition
        Inherits ChemistryModel

        Public Overrides Sub setupParamsDependency()
            ' Makes TOTAL_PRESSURE the depending parameter of both the CO2 and the H2S gas
            ' content.
            CType(getParameter(NameList.CO2_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
            CType(getParameter(NameList.H2S_GAS_CONTENT), Parameter).setDependingParam(NameList.TOTAL_PRESSURE)
        End Sub

        Public Overrides Function getK_CO2_ca() As Double
            ' The placeholder has no constant to give, and NaN carries through any arithmetic that
            ' uses it.
            Return Double.NaN
        End Function
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            ' parent is not used; the copy is attached to this model's case, and the cast throws
            ' if that case is not an AbstractCase.
            Dim theCase As AbstractCase = CType(getCorrosionCase(), AbstractCase)
            Return (New EmptyComposition(theCase))
        End Function
    End Class

#End Region

#Region "EmptyFlow_Model for Co2 in case condensation is not selected"

    Partial Public Class EmptyGasLiquidFlow
        Inherits FlowModel

        Public Overrides Function getFlowType() As Integer
            ' Returns the fixed value 99 rather than reading the FLOW_TYPE parameter.
            Return 99
        End Function

        Public Overrides Function IsLogScale() As Boolean
            Return True
        End Function

        Public Overrides Function calcPressureDrop() As Double
            ' No pressure drop is computed, and NaN carries through any arithmetic that uses it.
            Return Double.NaN
        End Function
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            ' As with EmptyComposition, parent is not used and the new flow is attached to this
            ' model's case.
            Dim owner As AbstractCase = CType(getCorrosionCase(), AbstractCase)
            Return New EmptyGasLiquidFlow(owner)
        End Function

    End Class

#End Region

End Namespace
