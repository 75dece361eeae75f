Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.corrosion
Imports edu.obrelia.zalbemex.multicorp.factory
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.multicorp.basemodel.manager

Imports edu.obrelia.zalbemex.modeling.controller
Imports System.text
Imports edu.obrelia.zalbemex.multicorp.corrosion.freecorp
Imports edu.obrelia.zalbemex.multicorp.flow.singlephase

Namespace multicorp.corrcase
<Serializable()>
Public Class CorrosionCase
    Inherits AbstractCase

    Private mIsEmptyCompositionModel As Boolean = False
    Private mIsEmptyFlowModel As Boolean = False
    Private mIsEmptyCondensationModel As Boolean = False
    Private mIsEmptuSimulationModel As Boolean = False

    ''' <summary>
    ''' Construction fails with MulticorpException when no valid license is found. newClone uses
    ''' this constructor, so cloning has the same requirement.
    ''' </summary>
    Public Sub New()

        If ((AbstractModel.isLicenseValid = False)) Then

            Throw New MulticorpException(NameList.MODEL_NAME_CORROSION_CASE & " can not be instantiated because no license is found!")

        End If

    End Sub


    '-- For Loading Case
    Sub New(ByVal caseFileName As String, ByVal action As Integer)
        ' Splits the full file name into the case directory and the case name. For example,
        ' "D:\Cases\ProjA\Case1.mcorp" gives casePath "D:\Cases\ProjA\" and case name "Case1"; an
        ' input file keeps its extension, which getInputStream looks for.
        Try

            'Extract casePath and caseName from input caseFileName
            Dim result As String() = caseFileName.Split("\"c)

            'Take only the last part (the file name)
            Dim sub_path As String = result(result.Count - 1)

            'Extract casePath
            Dim casePath As String = caseFileName.Replace(sub_path, "")

            'Extract caseName
            Dim newCaseName As String = result(result.Count - 1).Replace(NameList.MULTICORP_ARCHIVE_FILE_EXT, "")

            'Set fileStructure and other file manager members
            fileManager.setFileStructure(newCaseName, casePath)

            '-- An opened case starts from the default document and reads its file in its own temp folder
            readDefaultValue()
            DataController.setCorrosionCase(Me)
            Dim inputDoc As Xml.Linq.XDocument = fileManager.getInputStream()
            If inputDoc Is Nothing Then Throw New MulticorpException(Messages.ERR_FAILED_TO_CREATE_CORROSIONCASE)
            readInputValue(inputDoc)

            'Use initialize method to load the cases
            initialize(caseFileName, action)
            ' Handlers are attached after initialize, so option values set during initialization
            ' do not fire the type-changed handlers.
            listenToOptionParamters()

            'Tracing
            Trace.WriteLine("--------> Done With Construction " & getClassName())

        Catch ex As Exception

            Throw ex

        End Try
    End Sub

    '-- For creating a new case
    Sub New(ByVal newCaseName As String, ByVal casePath As String, ByVal action As Integer)
        Try
            'Set fileStructure and other file manager members
            fileManager.setFileStructure(newCaseName, casePath)

            'Create dir for the new a new CorrosionCase instance
            fileManager.createDirectory()

            '-- A new case starts from the default document
            readDefaultValue()

            'Use initialize method to load the cases
            initialize(fileManager.InputFilePath, action)
            listenToOptionParamters()

            'Tracing
            Trace.WriteLine("-------->Done With Construction " & getClassName())

        Catch ex As Exception

            Throw ex

        End Try
    End Sub

    Public Overrides Function getModelType() As String

        Return NameList.MODEL_TYPE_CORROSION_CASE

    End Function

    ''' <summary>
    ''' CREATE takes the language from the client setting and marks the case modified. OPEN adds
    ''' nothing before the common steps. Any exception is traced and rethrown, so the calling
    ''' constructor fails.
    ''' </summary>
    Public Sub initialize(ByVal caseFileName As String, ByVal action As Integer)
        Try
            '-- Specify the action - either open or create new
            CASE_ACTION = action

            '-- Setup the case based on the action
            Select Case CASE_ACTION

                Case CaseAction.CREATE

                    '-- Use the default client settings to create case
                    Dim defaultOption As Integer = DataController.getSettingValueByName(NameList.LANGUAGE)
                    ' The setting value indexes LANGUAGE_OPTIONS; an index outside that array
                    ' throws and aborts initialization.
                    language = NameList.LANGUAGE_OPTIONS(defaultOption)

                    '-- Set up langauge
                    getParameter(NameList.CASE_LANGUAGE).setValue(defaultOption)

                    '-- Indicate this CorrosionCase is modified
                    mIsModified = True

                Case CaseAction.OPEN

            End Select

            '-- Setup parameters dependency
            setupParamsDependency()

            '-- Set parameter options answer to user input
            If (getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0) Then
                getParameter(NameList.FLOW_TYPE).HasUseInput = True
            End If

            If (getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 0) Then
                getParameter(NameList.CORROSION_TYPE).HasUseInput = True
            End If

            If (getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0) Then
                getParameter(NameList.SIMU_TYPE).HasUseInput = True
            End If

            '-- Automatically perform calculations
            Me.autoCalculate()

            '-- The default state
            identifyState()

        Catch ex As Exception

            Trace.WriteLine(ex, Messages.getTranslatedMsgDesc(Messages.ERR_FAILED_TO_CREATE_CORROSIONCASE))
            Throw ex

        End Try
    End Sub

    Public Overrides Sub performPreInitializationTasks()
    End Sub

    ''' <summary>
    ''' The language is always reset to the client's saved setting here, replacing whatever value
    ''' the case held.
    ''' </summary>
    Public Overrides Sub performPostInitializationTasks()

        listenToOptionParamters()

        '-- Set language to saved preference
        Dim defaultOption As Integer = DataController.getSettingValueByName(NameList.LANGUAGE)
        language = NameList.LANGUAGE_OPTIONS(defaultOption)
        getParameter(NameList.CASE_LANGUAGE).setValue(defaultOption)

        'setup parameters dependency if this corosion case is opened from GUI
        setupParamsDependency()

        '-- Set parameter options answer to user input
        If (getParameter(NameList.FLOW_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.FLOW_TYPE).HasUseInput = True
        End If

        If (getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.CORROSION_TYPE).HasUseInput = True
        End If

        If (getParameter(NameList.SIMU_TYPE).getIntegerValue <> 0) Then
            getParameter(NameList.SIMU_TYPE).HasUseInput = True
        End If

        'identify model state if this corosion case is opened
        identifyState()

        'Tracing
        Trace.WriteLine("-------->Done With Construction " & getClassName())

    End Sub

    ''' <summary>
    ''' Reads from fileManager.InputFilePath. Returns Nothing on any read or parse failure, after
    ''' tracing, so callers must check the result.
    ''' </summary>
    Public Function loadInputFile(ByVal inputFilePath As String) As Xml.XmlDocument


        Try

            Dim inputXMLDoc As New Xml.XmlDocument
            inputXMLDoc.Load(fileManager.InputFilePath)
            Return inputXMLDoc

        Catch ex As Exception

            Trace.WriteLine("Error when reading xml input file. " & ex.Message, TraceEventType.Error.ToString)
            Return Nothing

        End Try
    End Function

    Public Function isNewCase() As Boolean

        If (CASE_ACTION = CaseAction.CREATE) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function createInstance() As CorrosionCase
        Return New CorrosionCase(Nothing, NameList.APP_TEMP_FOLDER_PATH, CaseAction.CREATE)
    End Function

    Public Overrides Sub useCompositionModel(ByVal useEmptyModel As Boolean)
    End Sub


    Public Overrides Sub useCondensation(ByVal corrosionType As Integer, ByVal useEmptyModel As Boolean)
    End Sub

    ''' <summary>
    ''' The empty-model flag is stored before the type changes; genFlowModelByType reads it to
    ''' choose between an empty and a real flow model.
    ''' </summary>
    Public Overrides Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean)

        mIsEmptyFlowModel = useEmptyModel
        getParameter(NameList.FLOW_TYPE).setValue(flowType)

        'OptionParameter emits an event upon change of options
        onFlowTypeChanged()

    End Sub

    Public Overrides Sub selectSimulationType(ByVal simulationType As Integer, ByVal useEmptyModel As Boolean)

        mIsEmptuSimulationModel = useEmptyModel
        getParameter(NameList.SIMU_TYPE).setValue(simulationType)

        'OptionParameter emits an event upon change of options
        onSimulationTypeChanged()

    End Sub

    Public Function getNameAndID(ByRef model As AbstractModel) As String

        If (Not model Is Nothing) Then
            ' Gives "Name[ID]", or "no-model" for a null reference.
            Return model.ModelName + "[" + CStr(model.ID) + "]"
        Else
            Return "no-model"
        End If

    End Function

    Public Function traceModel(ByRef model As AbstractModel) As String

        If (Not model Is Nothing) Then
            ' Needs the model's corrosion case to be set. For example, a model "M" with ID 3 in
            ' case "C" with ID 1 gives "M[3] ->C[1]".
            Return model.ModelName + "[" + CStr(model.ID) + "] ->" + DirectCast(model, AbstractModel).getCorrosionCase.ModelName + "[" + CStr(DirectCast(model, AbstractModel).getCorrosionCase.ID) + "]"
        Else
            Return "no-model"
        End If

    End Function


    Public Sub traceModelDependency()

        Trace.Write(String.Concat({"corrosioncase models:", getNameAndID(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)), ",", _
                                      getNameAndID(getModel(NameList.MODEL_TYPE_FLOW_MODEL)), ",", _
                                      getNameAndID(mCondensationModel), ",", _
                                      getNameAndID(getModel(NameList.MODEL_TYPE_CORROSION_MODEL)), ",", _
                                      getNameAndID(mPipelineModel), ",", _
                                      getNameAndID(mCorrosionResult)}))

        Trace.Write(traceModel(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)))
        Trace.Write(traceModel(getModel(NameList.MODEL_TYPE_FLOW_MODEL)))
        Trace.Write(traceModel(mCondensationModel))
        Trace.Write(traceModel(getModel(NameList.MODEL_TYPE_CORROSION_MODEL)))
        Trace.Write(traceModel(mPipelineModel))
        Trace.Write(traceModel(mCorrosionResult))

    End Sub


    ''' <summary>
    ''' Handles the event when flow type has been changed
    ''' </summary>
    Public Overrides Sub onFlowTypeChanged()
        Try

            '-- Change the way of creating new model - during user's edit and no longer during calculation
            AbstractCase.MODEL_ACTION = 1

            '-- Flow model
            If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).quitListeningToPrerequisiteModels()
            End If

            If (getParameter(NameList.FLOW_TYPE).getIntegerValue = 0) Then  '-- If flow type is zero
                clearModel(NameList.MODEL_TYPE_FLOW_MODEL)
            Else
                '-- Create instance of flow model
                Dim flowFactory As FlowFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.FLOW)
                flowFactory.createModel(Me, getParameter(NameList.FLOW_TYPE).getIntegerValue)

                If (mPipelineModel Is Nothing) Then
                    '-- if TLC option is chosen BEFORE flow type, the condensationModel is created, and so is the pipe line and we takes the pipeline with
                    '-- Create pipe line model
                    Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                    If mPipelineModel Is Nothing Then
                        mPipelineModel = pipeLineFactory.createModel(Me)
                    End If
                End If

                '-- Importing the pipeline model's pipe properties into flow model
                mPipelineModel.IsVisible = False
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).importParamGroups(mPipelineModel, "Pipe Properties")

                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 1

                ' The flow model listens to the case temperature and pressure and to three of its
                ' own parameters, so it recalculates when any of them changes.
                getParameter(NameList.TEMPERATURE).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getParameter(NameList.TOTAL_PRESSURE).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))

                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SHOW_LESS).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))

            End If

            '-- If corrosion model is created alrady (flow model is not selected before corrosion model), then we need to trigger its listenToPrerequisiteModels() again.
            If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_CORROSION_MODEL).listenToPrerequisiteModels()
                setLinearRangeParamsForSim()
            End If

            '-- Update flag
            getParameter(NameList.FLOW_TYPE).HasUseInput = (getParameter(NameList.FLOW_TYPE).getIntegerValue > 0)
            getParameter(NameList.FLOW_TYPE).notifyParamInputStateListeners(getParameter(NameList.FLOW_TYPE).HasUseInput)

            '-- Inform listeners
            notifyFlowTypeListeners()

            '-- Update state
            identifyState()

        Catch ex As Exception

            Trace.WriteLine(ex.Message + String.Format(Messages.getTranslatedMsgDesc(Messages.ERR_CHANGE_FLOW_TYPE), _
                                                       NameList.FLOW_TYPE_OPTIONS(getParameter(NameList.FLOW_TYPE).getIntegerValue)), _
                            TraceEventType.Error.ToString)

        End Try

    End Sub


    ''' <summary>
    ''' Options 0 and 1 drop the condensation model. Options 2 and 3 build one together with the
    ''' pipeline it depends on. Any other value leaves the current condensation model as it is.
    ''' </summary>
    Public Overrides Sub onCorrosionTypeChanged()
        Try

            Dim corrosionType As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue

            Select Case corrosionType

                Case 0, 1
                    mCondensationModel = Nothing

                Case 2, 3

                    Dim condensationFactory As CondensationFactory

                    condensationFactory = AbstractModelFactory.getFactory( _
                    AbstractModelFactory.AbstractModels.CONDENSATION)

                    mCondensationModel = condensationFactory.createModel(Me, corrosionType)

                    '-- The CondensationModel requires a PipeLineModel in its 
                    '-- setupParamsDependency.  It will be listening to those parameters.
                    If mPipelineModel Is Nothing Then
                        Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)

                        If mPipelineModel Is Nothing Then
                            mPipelineModel = pipeLineFactory.createModel(Me)
                        End If
                    End If

                    '-- Importing the pipeline model's pipe properties into condensation model
                    mPipelineModel.IsVisible = False
                    mCondensationModel.importParamGroups(mPipelineModel, "Pipe Properties")

            End Select

            If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_CORROSION_MODEL).listenToPrerequisiteModels()
                setLinearRangeParamsForSim()
            End If

            ' The corrosion factory takes the corrosion type as an argument. For simulation option
            ' 1 (point model) the corrosion model is therefore rebuilt; other options keep the
            ' existing model and only re-listen above.
            If getParameter(NameList.SIMU_TYPE).getIntegerValue = 1 Then
                onSimulationTypeChanged()
            End If


            '-- Update flag
            getParameter(NameList.CORROSION_TYPE).HasUseInput = (corrosionType > 0)
            getParameter(NameList.CORROSION_TYPE).notifyParamInputStateListeners(getParameter(NameList.CORROSION_TYPE).HasUseInput)

            identifyState()

            notifyCorrosionTypeListeners()

        Catch ex As Exception

            Trace.WriteLine("Failed to switch to corrosion type: " & NameList.CORROSION_TYPE_OPTIONS(getParameter(NameList.CORROSION_TYPE).getIntegerValue), _
                             TraceEventType.Error.ToString)

        End Try
    End Sub


    ''' <summary>
    ''' Resets the simulation type to option 0, because the options offered depend on the engine,
    ''' then informs the engine listeners.
    ''' </summary>
    Public Overrides Sub onSimulationEngineChanged()
        Try
            Dim simuTypeOption As OptionParameter = getParameter(NameList.SIMU_TYPE)

            '-- Select option zero which is always reserved for "Please Select"
            simuTypeOption.setOption(0)

            '-- inform listeners through CorrosionType option parameter
            notifySimulationEngineListeners()

        Catch ex As Exception

            Trace.WriteLine(ex.Message, TraceEventType.Error.ToString)

        End Try
    End Sub


    ''' <summary>
    ''' The existing corrosion model always stops listening and is cleared first; a new one is built
    ''' only for a real selection. A line run also needs the pipeline model, which is created here
    ''' or made visible again after being hidden under the flow or condensation model.
    ''' </summary>
    Public Overrides Sub onSimulationTypeChanged()
        Try

            '-- Don't need to handle this  if, caseAction = OPEN
            If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_CORROSION_MODEL).quitListeningToPrerequisiteModels()
                clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            End If

            Dim simulationType As String = getParameter(NameList.SIMU_TYPE).getStringValue
            Dim simulationTypeIndex As Integer = getParameter(NameList.SIMU_TYPE).getIntegerValue

            If (simulationType.Equals(NameList.LINE_RUN)) Then
                If mPipelineModel Is Nothing Then
                    Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)

                    If mPipelineModel Is Nothing Then
                        mPipelineModel = pipeLineFactory.createModel(Me)
                    End If

                Else
                    '-- Model existed. Just make this visible to GUI
                    mPipelineModel.IsVisible = True
                End If
            End If

            If simulationType.Equals(NameList.TO_SELECT) Then
                '-- In this case, "Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing" is alwyas true when
                '-- we simply select simulation engine and choose no simultion type, i.e. 'Please Select'. So we
                '-- have to clear these themodels every time when we switch simulation type to 'Please Select'
                clearModel(NameList.MODEL_NAME_CORROSION_MODEL)
            Else
                '-- Create instance of corrosion type
                Dim corrosionFactory As CorrosionFactory
                corrosionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CORROSION)

                corrosionFactory.createModel(Me, getParameter(NameList.SIMU_TYPE).getStringValue, getParameter(NameList.CORROSION_TYPE).getIntegerValue)

                '-- to overcome case when simulation type changed chem system need to reapply some kind of calculation
                getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()

                If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
                    getModel(NameList.MODEL_TYPE_FLOW_MODEL).doCalculation()
                End If

                setLinearRangeParamsForSim()

            End If

            '-- Update flag
            getParameter(NameList.SIMU_TYPE).HasUseInput = (getParameter(NameList.SIMU_TYPE).getIntegerValue > 0)
            getParameter(NameList.SIMU_TYPE).notifyParamInputStateListeners(getParameter(NameList.SIMU_TYPE).HasUseInput)

            '-- Clear corrosion result and create new instance of correct type if needed
            clearModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            CorrosionResultManager.createInstance()
            mCorrosionResult = CorrosionResultManager.getInstance()
            mCorrosionResult.listenToPrerequisiteModels()


            identifyState()

            '-- Inform listeners through CorrosionType option parameter
            notifySimulationTypeListeners()

            '-- In version 1, we don't allow the Free to be run.   We use multicorp because
            '-- it is more reliable.  It takes a valid input from multicorp and produces
            '-- consistent results.  The freecorp.exe seems to be producing bad rates.
            '-- Possibly because of modifications to the main driver algorithm.
            If Not isSimulationValid() And Not simulationType.Equals(NameList.TO_SELECT) Then
                Trace.WriteLine(String.Format("Failed to switch to simulation type: {0}.", simulationType), _
                                TraceEventType.Error.ToString)
                Trace.WriteLine(String.Format("{0} is disabled for FREECORP™. Purchase full version to run {0}.", simulationType), _
                                TraceEventType.Error.ToString)
            End If

        Catch ex As Exception
            Dim simulationType As String = getParameter(NameList.SIMU_TYPE).getStringValue
            Trace.WriteLine(String.Format("Failed to switch to simulation type: {0}.", simulationType), _
                             TraceEventType.Error.ToString)

        End Try
    End Sub

    ''' <summary>
    ''' Only a MultiPlexModel is affected. Its double parameters are collected before the base
    ''' parameters are updated, and the selection is then cleared. Other corrosion model types are
    ''' left untouched.
    ''' </summary>
    Public Sub setLinearRangeParamsForSim()

        If TypeOf Me.getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is MultiPlexModel Then
            Dim mpModel As MultiPlexModel
            mpModel = Me.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            mpModel.collectDoubleParameters()
            mpModel.updateBaseParams()
            mpModel.unSelectParameters()

        End If
    End Sub

    ''' <summary>
    ''' Joins the module lines with ", " and removes the trailing separator. For example, "A 1" and
    ''' "B 2" give "A 1, B 2". getModules always returns five entries, so v is never empty when two
    ''' characters are removed.
    ''' </summary>
    Public Shared Function makeVersionText() As String
        Dim v As String = ""
        For Each line As String In getModules()
            v &= line & ", "
        Next
        Return v.Remove(v.Length - 2)
    End Function

    Public Shared Function getModules() As List(Of String)
        Dim modules As New List(Of String)
        modules.Add((New edu.obrelia.zalbemex.multicorp.basemodel.MulticorpVersion()).getBasicInfo())
        modules.Add((New edu.obrelia.zalbemex.multicorp.basemodel.CorrosionCaseVersion().getBasicInfo()))
        modules.Add((New edu.obrelia.zalbemex.freecorp.flow.FreeFlowVersion).getBasicInfo())
        modules.Add((New edu.obrelia.zalbemex.freecorp.corrosion.FreecorpVersion).getBasicInfo())
        modules.Add((New edu.obrelia.zalbemex.util.UtilVersion).getBasicInfo())
        Return modules
    End Function


    ''' <summary>
    ''' Sets MODEL_ACTION to -1, the value opposite to the 1 that onFlowTypeChanged sets.
    ''' </summary>
    Public Sub createFlowModel()
        Try

            Dim flowModel As FlowModel
            flowModel = getModel(NameList.MODEL_TYPE_FLOW_MODEL)

            '-- Change the way of creating new model - during user's edit and no longer during calculation
            AbstractCase.MODEL_ACTION = -1

        Catch ex As Exception

            Trace.WriteLine("ERROR: Failed to create flow model. Reason: " + ex.Message + vbCrLf + ex.StackTrace, TraceEventType.Error.ToString)

        End Try
    End Sub

    Private Function createCondensationModel() As AbstractModel

        Dim condensationModel As AbstractModel
        condensationModel = ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_CONDENSATION)
        condensationModel.setCorrosionCase(Me)
        condensationModel.listenToModel(Me)
        condensationModel.listenToPrerequisiteModels()
        Return condensationModel

    End Function

    ''' <summary>
    ''' Builds the pipeline only when none exists, so an existing pipeline and its listeners are
    ''' kept.
    ''' </summary>
    Private Sub createPipeLineModel()
        If mPipelineModel Is Nothing Then
            mPipelineModel = ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_PIPELINE)
            mPipelineModel.setCorrosionCase(Me)
            mPipelineModel.listenToPrerequisiteModels()
        End If
    End Sub


    Protected Function readDisplayName(ByVal xDoc As Xml.XmlDocument, ByVal modelTagName As String) As String

        Dim displayName As String
        Dim modelNode As Xml.XmlElement = Nothing

        modelNode = getNode(xDoc, 1, modelTagName)

        ' Gives Nothing when the node is missing or has no displayName attribute.
        If modelNode Is Nothing Then
            Return Nothing
        End If
        If modelNode.HasAttribute("displayName") Then
            displayName = modelNode.GetAttribute("displayName")
            Return displayName
        End If
        Return Nothing

    End Function


    ''' <summary>
    ''' The root element must already exist. The case element is appended to the passed document,
    ''' and the same document is returned. Failures are traced and rethrown.
    ''' </summary>
    Public Function createContentForXMLFile(ByVal inputXMLDoc As Xml.Linq.XDocument) As Xml.Linq.XDocument

        Try
            Dim rootNode As Xml.Linq.XElement = inputXMLDoc.Element(NameList.TAG_NAME_MULTICORP_INPUT)
            If (rootNode Is Nothing) Then
                Throw New Exception("Root node [CorrosionCase] is not found.")
            End If
            rootNode.Add(createXElement())
            Return inputXMLDoc

        Catch ex As Exception

            Trace.WriteLine("ERROR: Cannot create input file for corrosion case." + vbCrLf + "Details: " _
                            + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
            Throw ex

        End Try
    End Function


    ''' <summary>
    ''' Adds the case language and the joined module version text to the base attributes.
    ''' </summary>
    Public Overrides Sub createModelAttributes()

        MyBase.createModelAttributes()
        Dim caseLanguage As String
        caseLanguage = getParameter(NameList.CASE_LANGUAGE).getStringValue
        modelAttributes.Add(New Xml.Linq.XAttribute("language", caseLanguage))
        modelAttributes.Add(New Xml.Linq.XAttribute("version", CorrosionCase.makeVersionText()))
    End Sub

    ''' <summary>
    ''' Child elements are written in the order chemistry, flow, condensation, corrosion, pipeline,
    ''' Pourbaix, slice, result. Missing models are skipped.
    ''' </summary>
    Public Overrides Function getChildrenElement() As Xml.Linq.XElement()

        Dim children As New List(Of Xml.Linq.XElement)

        If Not getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing Then
            children.Add(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).createXElement)
        End If

        If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
            children.Add(getModel(NameList.MODEL_TYPE_FLOW_MODEL).createXElement)
        End If

        If Not mCondensationModel Is Nothing Then
            children.Add(mCondensationModel.createXElement)
        End If

        If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
            children.Add(getModel(NameList.MODEL_TYPE_CORROSION_MODEL).createXElement)
        End If

        If Not mPipelineModel Is Nothing Then
            children.Add(mPipelineModel.createXElement)
        End If

        If Not mPourbaixModel Is Nothing Then
            children.Add(mPourbaixModel.createXElement)
        End If

        If Not mSliceModel Is Nothing Then
            children.Add(mSliceModel.createXElement)
        End If

        If Not mCorrosionResult Is Nothing Then
            children.Add(mCorrosionResult.createXElement)
        End If

        Return children.ToArray


    End Function

    ''' <summary>
    ''' Rebuild order when opening a case: chemistry, Pourbaix and slice read first, then the flow
    ''' model is built from the stored FLOW_TYPE, then the condensation and corrosion models, then
    ''' the result. Each model is created before its readInputValue, because the factories build it
    ''' from option values already read.
    ''' </summary>
    Public Overrides Sub readSubModels(ByVal inputDoc As Xml.Linq.XDocument)
        Try

            '-- Read user input for property categories
            If Not getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).readInputValue(inputDoc)
            End If

            If Not mPourbaixModel Is Nothing Then
                mPourbaixModel.readInputValue(inputDoc)
            End If

            If Not mSliceModel Is Nothing Then
                mSliceModel.readInputValue(inputDoc)
            End If

            '-- Create flow model
            Dim flowFactory As FlowFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.FLOW)
            flowFactory.createModel(Me, getParameter(NameList.FLOW_TYPE).getIntegerValue)

            If (mPipelineModel Is Nothing) Then
                '-- Create pipe line model
                Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                If mPipelineModel Is Nothing Then
                    mPipelineModel = pipeLineFactory.createModel(Me)
                End If
            End If

            '-- Importing the pipeline model's pipe properties into flow model
            mPipelineModel.IsVisible = False
            '-- A case saved before its flow type was chosen has no flow model
            If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).importParamGroups(mPipelineModel, "Pipe Properties")

                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParamGroup("Pipe Properties").DisplayOrder = 1

                getModel(NameList.MODEL_TYPE_FLOW_MODEL).readInputValue(inputDoc)

                '-- Register the flow model as listener
                getParameter(NameList.TEMPERATURE).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getParameter(NameList.TOTAL_PRESSURE).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))


                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_WATER_VELOCITY).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(NameList.SHOW_LESS).registerListener(getModel(NameList.MODEL_TYPE_FLOW_MODEL))
            End If

            '-- Create Condensation model
            Dim corrTypeOpt As Integer = getParameter(NameList.CORROSION_TYPE).getIntegerValue
            If (corrTypeOpt = 2) Or (corrTypeOpt = 3) Then
                Dim condensationFactory As CondensationFactory
                condensationFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CONDENSATION)
                mCondensationModel = condensationFactory.createModel(Me, corrTypeOpt)

                '-- The CondensationModel requires a PipeLineModel in its 
                '-- setupParamsDependency.  It will be listening to those parameters.
                If mPipelineModel Is Nothing Then
                    Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                    If mPipelineModel Is Nothing Then
                        mPipelineModel = pipeLineFactory.createModel(Me)
                    End If

                End If

                '-- Importing the pipeline model's pipe properties into condensation model
                mPipelineModel.IsVisible = False
                mCondensationModel.importParamGroups(mPipelineModel, "Pipe Properties")

                If Not mCondensationModel Is Nothing Then
                    mCondensationModel.readInputValue(inputDoc)
                End If

            End If

            '-- Create corrosion type
            Dim corrosionFactory As CorrosionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.CORROSION)
            corrosionFactory.createModel(Me, getParameter(NameList.SIMU_TYPE).getStringValue, _
                                              getParameter(NameList.CORROSION_TYPE).getIntegerValue)

            If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_CORROSION_MODEL).readInputValue(inputDoc)

                '-- Remove Insulation Thickness parameter while it will be created again
                If TypeOf getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is MultiPlexModel Then
                    Dim para As AbstractParameter
                    para = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.INSULATION_THICKNESS & "(V)")
                    para.User.removeParameter(para)
                    Dim mpModel As MultiPlexModel
                    mpModel = getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
                    mpModel.collectDoubleParameters()
                End If

                '-- Create pipe line model
                If (getParameter(NameList.SIMU_TYPE).getIntegerValue = 3) Then
                    If mPipelineModel Is Nothing Then
                        Dim pipeLineFactory As PipeLineFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.PIPELINE)
                        mPipelineModel = pipeLineFactory.createModel(Me)
                    Else
                        mPipelineModel.IsVisible = True
                    End If

                    '-- Just read  the pipeline model's input as needed
                    mPipelineModel.readInputValue(inputDoc)


                End If

            End If

            '-- When opening a case, no need to rerun simulation;
            '-- all parameter info are now contained in corrosionResult
            mCorrosionResult = genCorrosionResultByType()

            If Not mCorrosionResult Is Nothing Then

                '-- read Corrosion Result input and create header(parameter group) information based on input
                mCorrosionResult.readInputValue(inputDoc)
                CorrosionResultManager.setCorrosionResult(mCorrosionResult)

                mCorrosionResult.listenToPrerequisiteModels()

                '-- Register the current simulation result with the Corrosion result.
                mCorrosionResult.loadCurrentData()

            End If

        Catch ex As Exception

            Trace.WriteLine("Details: " + ex.Message + vbCrLf + "StackTrace: " + ex.StackTrace)
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' This is where the chemistry model is created. Later code that uses it without a null check
    ''' depends on this having run.
    ''' </summary>
    Public Overrides Sub readDefaultValue()
        MyBase.readDefaultValue()

        '-- Create chemistry system model
        Dim compositionFactory As CompositionFactory = AbstractModelFactory.getFactory(AbstractModelFactory.AbstractModels.COMPOSITION)
        compositionFactory.createModel(Me)

        '-- Display detail parameters in chemistry system model
        getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.SHOW_LESS).registerListener(getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))

        If Not mCorrosionResult Is Nothing Then
            mCorrosionResult.readDefaultValue()
            mCorrosionResult.listenToPrerequisiteModels()
        End If

    End Sub


    Private Function genFlowModelByType() As Object

        If mIsEmptyFlowModel Then
            Return genEmptyFlowModelByType()
        Else
            Return genRealFlowModelByType()
        End If

    End Function

    ''' <summary>
    ''' Maps each FLOW_TYPE option to a flow prototype; option 0 and unknown options give Nothing.
    ''' </summary>
    Private Function genRealFlowModelByType() As FlowModel

        Select Case getParameter(NameList.FLOW_TYPE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Return ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_SINGLE_PHASE_FLOW)
            Case 3
                Return ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_GAS_LIQUID_MODEL)
            Case 2
                Return ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_LIQUID_LIQUID_MODEL)
            Case 4
                Return ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_THREE_PHASE_FLOW)
            Case Else
                Return Nothing
        End Select

    End Function


    ''' <summary>
    ''' Only option 3 has an empty variant. Every other option gives Nothing.
    ''' </summary>
    Private Function genEmptyFlowModelByType() As FlowModel

        Select Case getParameter(NameList.FLOW_TYPE).getIntegerValue

            Case 0
                Return Nothing
            Case 5
                Return Nothing
            Case 3
                Return New EmptyGasLiquidFlow(Me)

            Case 2
                Return Nothing
            Case 4
                Return Nothing
            Case Else
                Return Nothing

        End Select
    End Function

    Public Overrides Function makeNewPointModel() As PointModel
        Return ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_MULTICORP)
    End Function

    ''' <summary>
    ''' Maps the simulation engine and simulation type to a result class. Engine 2 (FREECORP, another
    ''' version whose FreePostProcessingResult is not here) gives no result. Unknown engines or options
    ''' give Nothing, and readSubModels then skips the result.
    ''' </summary>
    Private Function genCorrosionResultByType() As CorrosionResult
        '-- Create result according to case type and simulation engine type

        Select Case getParameter(NameList.SIMULATION_ENGINE).getIntegerValue
            Case 0
                Return Nothing
            Case 1
                Select Case getParameter(NameList.SIMU_TYPE).getIntegerValue
                    Case 0
                        Return Nothing
                    Case 1
                        Return New SinglePointModelResult(Me)
                    Case 2
                        Return New MultiplexModelResult(Me)
                    Case 3
                        Return New LineModelResult(Me)
                    Case Else
                        Return Nothing
                End Select

            Case 2
                Select Case getParameter(NameList.SIMU_TYPE).getIntegerValue
                    Case 2
                        Return Nothing
                    Case 1
                        Return Nothing
                    Case 0
                        Return Nothing
                    Case Else
                        Return Nothing
                End Select

            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' The case's parameter setup must come first, because the sub-models listen to the case. The
    ''' chemistry model is used without a null check: readDefaultValue creates it, and if it is
    ''' missing the exception is only traced and the flow model is skipped.
    ''' </summary>
    Public Overrides Sub setupParamsDependency()
        Try
            '-- Setup buiness dependency on paramters for each sub model
            '-- Sub model themselves listen to the CaseModel for parameter dependency
            '-- So case model's parameter info need to set up first 
            getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).setupParamsDependency()

            If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
                getModel(NameList.MODEL_TYPE_FLOW_MODEL).setupParamsDependency()
            End If

        Catch ex As Exception

            Trace.WriteLine("Failed to set up parameters' dependency.", TraceEventType.Error.ToString)

        End Try

    End Sub

    Public Overrides Sub setCurrentSection(ByRef section As ParamRow)
        mCurrentSection = section
    End Sub
    Public Overrides Function getCurrentSection() As ParamRow
        Return mCurrentSection
    End Function


    ''' <summary>
    ''' Writes the base section, then two comment lines, the type and condition values, and the
    ''' composition, flow, condensation and corrosion sections. Each section is written only when
    ''' its option is selected.
    ''' </summary>
    Public Overrides Sub writeCaseFile(ByRef fStream As System.IO.StreamWriter)

        MyBase.writeCaseFile(fStream)

        Dim text As String = ""

        fStream.Write("#Corrosion Type : 1->BLC, 2->TLC" & vbCrLf)
        fStream.Write("#Flow Type : 1->Water Flow, 2->Oil-Water Flow, 3-> Gas-Water Flow, 4->Gas-Oil-Water-Flow" & vbCrLf)


        Dim corrTypeOpt As Integer
        corrTypeOpt = DataController.getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getIntegerValue
        ' For corrosion options 2 and 3 the temperature written is the mean of the condensation
        ' interface temperature and the case temperature. For example, 40 and 60 give 50. This
        ' needs mCondensationModel to exist. The option is read from the case held by
        ' DataController, not from Me.
        If (corrTypeOpt = 2) Or (corrTypeOpt = 3) Then
            'average wall and core temperature from condensation 
            Dim tAve As Double = mCondensationModel.getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue + getParameter(NameList.TEMPERATURE).getDoubleValue
            tAve = tAve / 2

            writeParamsToCaseFile(fStream, _
                                  {NameList.CORROSION_TYPE, NameList.FLOW_TYPE, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE}, _
                                  {getParameter(NameList.CORROSION_TYPE).getIntegerValue, getParameter(NameList.FLOW_TYPE).getIntegerValue, tAve, CDbl(getParameter(NameList.TOTAL_PRESSURE).getValue)})

        Else
            writeParamsToCaseFile(fStream, _
                                  {NameList.CORROSION_TYPE, NameList.FLOW_TYPE, NameList.TEMPERATURE, NameList.TOTAL_PRESSURE})
        End If


        fStream.Write(vbCrLf)

        ' Option 2 writes the composition held by the condensation model; every other option
        ' writes the chemistry model's. The order of the blocks below is the section order in the
        ' case file.
        If (getParameter(NameList.CORROSION_TYPE).getIntegerValue = 2) Then 'TLC
            DirectCast(mCondensationModel, AbstractCondensationModel).getComposition.writeCaseFile(fStream)
        Else 'BLC

            If Not getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing Then

                getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).writeCaseFile(fStream)
            End If

        End If

        If (getParameter(NameList.FLOW_TYPE).getIntegerValue > 0) Then
            getModel(NameList.MODEL_TYPE_FLOW_MODEL).writeCaseFile(fStream)
        End If

        If (corrTypeOpt = 2) Or (corrTypeOpt = 3) Then
            mCondensationModel.writeCaseFile(fStream)
        End If

        If getParameter(NameList.SIMU_TYPE).getIntegerValue > 0 Then
            getModel(NameList.MODEL_TYPE_CORROSION_MODEL).writeCaseFile(fStream)
        End If

    End Sub

    ''' <summary>
    ''' Sub-models are searched in a fixed order: the case's own parameters, then chemistry, flow,
    ''' condensation, pipeline, current section, corrosion model and finally the result. The first
    ''' match wins, so when two models hold a parameter with the same name, the earlier one is
    ''' returned. Reordering these blocks changes which object callers read and write. Returns
    ''' Nothing when no model has the name.
    ''' </summary>
    Public Overrides Function getParameter(ByVal paraName As String) As AbstractParameter

        Dim para As AbstractParameter = MyBase.getParameter(paraName)
        If Not para Is Nothing Then
            Return para
        End If

        If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
            para = getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If getModel(NameList.MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
            para = getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        '-- Condensation Model and Pipe line Model are both optionals
        If (Not mCondensationModel Is Nothing) Then

            para = mCondensationModel.getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        '-- Condensation Model and Pipe line Model are  optionals
        If Not mPipelineModel Is Nothing Then
            para = mPipelineModel.getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not mCurrentSection Is Nothing Then
            para = mCurrentSection.getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If getModel(NameList.MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
            para = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not mCorrosionResult Is Nothing Then
            para = mCorrosionResult.getParameter(paraName)
        End If

        Return para
    End Function

    ''' <summary>
    ''' The search order differs from getParameter: the pipeline model is searched before chemistry
    ''' and flow. A display name shared by the pipeline and another sub-model therefore resolves to
    ''' the pipeline's parameter here.
    ''' </summary>
    Public Overrides Function getParameterByDisplayName(ByVal paraName As String) As AbstractParameter

        Dim para As AbstractParameter
        para = MyBase.getParameterByDisplayName(paraName)

        If Not para Is Nothing Then
            Return para
        End If

        '-- Condensation Model and Pipe line Model are optionals
        If Not mPipelineModel Is Nothing Then
            para = mPipelineModel.getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
            para = getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
            para = getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        '-- Condensation Model and Pipe line Model are optionals
        If Not mCondensationModel Is Nothing Then
            para = mCondensationModel.getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not mCurrentSection Is Nothing Then
            para = mCurrentSection.getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
            para = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameterByDisplayName(paraName)
        End If

        If Not para Is Nothing Then
            Return para
        End If

        If Not mCorrosionResult Is Nothing Then
            para = mCorrosionResult.getParameterByDisplayName(paraName)
        End If

        Return para
    End Function

    ''' <summary>
    ''' The case's own groups are matched by ModelName with a case-sensitive String.Compare, and
    ''' their nested groups are searched too. Only then are the chemistry, flow, pipeline, current
    ''' section, corrosion and result models searched, in that order. Returns Nothing when nothing
    ''' matches.
    ''' </summary>
    Public Overrides Function getParamGroup(ByVal groupName As String) As ParamGroup

        For Each group As ParamGroup In mParamGroupsHashTable.Values
            If String.Compare(group.ModelName, groupName) = 0 Then
                Return group
            End If
            group = group.getParamGroup(groupName)
            If Not group Is Nothing Then
                Return group
            End If
        Next

        Dim pGroup As ParamGroup = Nothing

        If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
            pGroup = getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If getModel(NameList.MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then
            pGroup = getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing Then
            pGroup = getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If Not mPipelineModel Is Nothing Then
            pGroup = mPipelineModel.getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If Not mCurrentSection Is Nothing Then
            pGroup = mCurrentSection.getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If getModel(NameList.MODEL_TYPE_CORROSION_MODEL) IsNot Nothing Then
            pGroup = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParamGroup(groupName)
        End If

        If Not pGroup Is Nothing Then
            Return pGroup
        End If

        If Not mCorrosionResult Is Nothing Then
            pGroup = mCorrosionResult.getParamGroup(groupName)
        End If

        Return pGroup
    End Function


    Public Function isFlowTypeSelected() As Boolean
        With getParameter(NameList.FLOW_TYPE)
            ' Counts as selected only past option 0, the "Please Select" entry.
            If DirectCast(getParameter(NameList.FLOW_TYPE), OptionParameter).CurrentOption > 0 Then
                Return True
            End If
        End With

        Return False
    End Function


    Public Function isCorrosionSelected() As Boolean

        With getParameter(NameList.CORROSION_TYPE)
            If DirectCast(getParameter(NameList.CORROSION_TYPE), OptionParameter).CurrentOption > 0 Then
                Return True
            End If
        End With

        Return False

    End Function

    ''' <summary>
    ''' Always True, so areSubProcsDone depends only on the corrosion and flow selections, and
    ''' resetModel depends only on a corrosion model existing.
    ''' </summary>
    Public Function isSimulationSelected() As Boolean
        '-- See if simulation is selected
        Return True
    End Function

    '-- Listen and set params for option parameters - flow type, corrosion type, base system, simulation type 
    '-- The simulation type option parameter has been listened to in SimulationEngine parameter
    Private Sub listenToOptionParamters()

        ' AddHandler adds to the existing handlers and never replaces them. Each call of this
        ' method adds one more handler per option, so a second call on the same instance makes
        ' every option change run its handler twice.
        AddHandler DirectCast(getParameterByName(NameList.FLOW_TYPE), OptionParameter).optionChanged, _
          Sub(ByVal optionIndex As Integer, ByVal optionName As String)
              onFlowTypeChanged()
          End Sub

        AddHandler DirectCast(getParameterByName(NameList.CORROSION_TYPE), OptionParameter).optionChanged, _
         Sub(ByVal optionIndex As Integer, ByVal optionName As String)
             onCorrosionTypeChanged()
         End Sub

        AddHandler DirectCast(getParameterByName(NameList.SIMULATION_ENGINE), OptionParameter).optionChanged, _
        Sub(ByVal optionIndex As Integer, ByVal optionName As String)
            onSimulationEngineChanged()
        End Sub


        AddHandler DirectCast(getParameterByName(NameList.SIMU_TYPE), OptionParameter).optionChanged, _
         Sub(ByVal optionIndex As Integer, ByVal optionName As String)
             onSimulationTypeChanged()
         End Sub

        ' The simulation type parameter listens to the simulation engine parameter, so an engine
        ' change reaches it through the parameter listener as well as through
        ' onSimulationEngineChanged.
        getParameter(NameList.SIMULATION_ENGINE).registerListener(getParameter(NameList.SIMU_TYPE))

    End Sub


    '-- Notification
    Private Sub notifyFlowTypeListeners()

        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each listener As IListener In Me.mModelListener

            If TypeOf (listener) Is FlowTypeChangeListener Then
                CType(listener, FlowTypeChangeListener).onFlowTypeChanged()
            End If

        Next
    End Sub

    Private Sub notifyCorrosionTypeListeners()

        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each listener As IListener In Me.mModelListener

            If TypeOf (listener) Is CorrosionTypeListener Then
                CType(listener, CorrosionTypeListener).onCorrosionTypeChanged()
            End If

        Next
    End Sub

    Private Sub notifySimulationEngineListeners()

        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each listener As IListener In Me.mModelListener

            If TypeOf (listener) Is SimulationEngineListener Then
                CType(listener, SimulationEngineListener).onSimulationEngineChanged()
            End If

        Next
    End Sub

    Private Sub notifySimulationTypeListeners()

        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each listener As IListener In Me.mModelListener

            If TypeOf (listener) Is SimulationTypeListener Then
                CType(listener, SimulationTypeListener).onSimulationTypeChanged()
            End If

        Next
    End Sub


    Public Overrides Sub resetModel()

        getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).resetModel()

        If (Me.isFlowTypeSelected) Then
            getModel(NameList.MODEL_TYPE_FLOW_MODEL).resetModel()
        End If

        If (Me.isTLCSelected) Then
            getModel(NameList.MODEL_TYPE_CONDENSATION).resetModel()
        End If

        '-- If simulation is selected, corrosion model can not be not selected
        If (Me.isSimulationSelected And Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing) Then
            getModel(NameList.MODEL_TYPE_CORROSION_MODEL).resetModel()
        End If

    End Sub

    Public Overrides Function areSubProcsDone() As Boolean
        '-- Chemistry system is not selected, so no check here
        Return Me.isCorrosionSelected And Me.isFlowTypeSelected And Me.isSimulationSelected
    End Function


    ''' <summary>
    ''' Resets DataController, installs a new case and selects corrosion option 2, which builds the
    ''' condensation and pipeline models.
    ''' </summary>
    Public Shared Sub createCaseForCondensation()

        '-- This will be created differentlly when design mode kicks in

        '-- Need to create corrosion case and linked with flow model
        '-- Initialize parameter manager and client to initial state
        DataController.initialize()

        '-- Create corrosion case model
        DataController.setCorrosionCase(CorrosionCase.createInstance())


        DataController.getCorrosionCase.selectCorrosionType(2)


    End Sub


    ''' <summary>
    ''' Any sub-model state change rewrites the language attribute.
    ''' </summary>
    Public Overrides Sub onModelStateChanged(ByVal sender As AbstractModel)

        makeLanguageXMLAttribute()

    End Sub

    ''' <summary>
    ''' Base state detection runs before the state listeners are told.
    ''' </summary>
    Public Overrides Sub identifyState()

        MyBase.identifyState()
        notifyStateListeners()
    End Sub

    ''' <summary>
    ''' Deep clone all params and submodels.  This will be used by Wizard to 
    ''' simulate "Save As" functionality in the Data Explorer.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Clone() As Object
        Return MyBase.Clone()
    End Function

    ''' <summary>
    ''' Create a new clone of corrosion case
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel

        '-- Create a new instance
        Dim instance As New CorrosionCase()

        '-- Deep copy parameters
        For Each param As AbstractParameter In Me.getAllParameters()
            instance.addParameter(param.Clone(instance))
        Next

        '-- Deep copy the submodels
        instance.mCurrentSection = Me.mCurrentSection
        instance.language = New String(CType(Me.language, Char()))
        If (Not Me.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing) Then
            Dim model As AbstractModel
            model = Me.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
            model.Clone(instance, True)
        End If
        If (Not Me.getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing) Then
            Dim model As AbstractModel
            model = Me.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
            model.Clone(instance, True)
        End If
        If (Not Me.getModel(NameList.MODEL_TYPE_PIPELINE) Is Nothing) Then
            Dim model As AbstractModel
            model = Me.getModel(NameList.MODEL_TYPE_PIPELINE)
            model.Clone(instance, True)
        End If

        '-- Make a copy of fileManager
        If (Not Me.fileManager Is Nothing) Then
            instance.fileManager = Me.fileManager.clone()
        End If
        Return instance

    End Function

    Public Overrides Function generateInputXMLDoc() As Xml.Linq.XDocument

        Dim xdoc As Xml.Linq.XDocument = Me.fileManager.generateInputFile()
        Return xdoc
    End Function

    ''' <summary>
    ''' Return a required ID for searching the desc
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getDescId() As String
        Dim descId As String = ""

        descId = NameList.GENERAL_DESC

        Return descId
    End Function

    ''' <summary>
    ''' Return the physical path for storing the temporary xml file 
    ''' and the final xml file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getOutputXMLPath() As String

        Return fileManager.getInputFilePath()

    End Function

    ''' <summary>
    ''' A modified case is written to the temp location, marked unmodified, and recorded in the
    ''' configuration before any permanent save. With inTemp set, it stops after the temp save.
    ''' Otherwise it moves the case into the project when saveAs is set or the case has never been
    ''' saved. An unmodified case skips regeneration, and only a non-temp save writes the file.
    ''' </summary>
    Public Overrides Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, Optional ByVal newfileName As String = "")

        If (isModified()) Then

            Dim caseDoc As Xml.Linq.XDocument = createContentForXMLFile(generateInputXMLDoc())

            'Save the file to temp position
            fileManager.saveXMLTemp(caseDoc, newfileName)

            '-- Set flag to unmodified state
            setModified(False)

            Dim configDoc As Xml.Linq.XDocument = generateInputXMLDoc()

            '--update configuration for this corrosion case with date saved (or last modified) and user note for this case from gui
            Dim cCase As Xml.Linq.XElement = configDoc.Element(NameList.TAG_NAME_MULTICORP_INPUT)
            If Not (cCase Is Nothing) Then
                DataController.createConfiguration(cCase)
            End If

            DataController.saveConfiguration(configDoc)


            If (inTemp) Then
                Exit Sub
            End If

            If (saveAs) Then

                '-- Move the file from TEMP direcotry to the case project 
                savePermanenetly()

            End If

            If Not isSaved Then

                '-- Move the file from TEMP direcotry to the case project 
                savePermanenetly()

            Else
                '-- If a project is saved, then no need to save it again.
                '-- Only need to update the temp storage
                Trace.WriteLine("The model " & ModelName & _
                                " has already been saved to file " & _
                                Me.fileManager.CaseName, TraceEventType.Information.ToString)
            End If

        Else

            '-- No need to save if the xml content does not change at all.
            If Not inTemp Then

                '-- If not modified, just save the file no matter what inTemp flag is.
                If (fileManager.saveMCORP()) Then
                    Trace.WriteLine("Saved " & ModelName & _
                                        " successfully to file " & _
                                        Me.fileManager.CaseName, TraceEventType.Information.ToString)
                End If

            Else

                '-- Just save the temp file 
                Trace.WriteLine("The model " & ModelName & _
                                " has already been saved to file " & _
                                Me.fileManager.CaseName, TraceEventType.Information.ToString)
            End If

        End If
    End Sub

    ''' <summary>
    ''' isSaved is set only when saveMCORP reports success, so a failed move is attempted again on
    ''' the next save.
    ''' </summary>
    Private Sub savePermanenetly()

        '-- Move the file from TEMP direcotry to the case project 
        If Me.fileManager.saveMCORP() Then
            isSaved = True

            '-- If a project is saved, then no need to save it again.
            '-- Only need to update the temp storage
            Trace.WriteLine("Saved " & ModelName & _
                            " successfully to file " & Me.fileManager.CaseName, _
                            TraceEventType.Information.ToString)

        End If

    End Sub

    ''' <summary>
    ''' Layout: the title is on the start row, the date and case ID on the next two rows, then one
    ''' blank row before the base parameters. Starting at row 1 puts the base block at row 5. Each
    ''' visible sub-model then starts one row below the previous block, back at the start column.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, _
                                           ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim location() As Integer = {row, column}
        sheet.Cells(location(0), location(1)).value = "Multicorp Report"
        sheet.Cells(location(0), location(1)).Style = "Heading 2"

        location(0) += 1
        sheet.Cells(location(0), location(1)).value = "Date"
        sheet.Cells(location(0), location(1)).Style = "Heading 3"
        sheet.Cells(location(0), location(1) + 1).value = Date.Now.ToString

        location(0) += 1
        sheet.Cells(location(0), location(1)).value = "Case ID"
        sheet.Cells(location(0), location(1)).Style = "Heading 3"
        sheet.Cells(location(0), location(1) + 1).value = Me.fileManager.CaseName

        location(0) += 2
        Dim col As Short = location(1)
        location = MyBase.writeInExcel(sheet, location(0), location(1))

        '-- Sub models
        If Not getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) Is Nothing Then
            If getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).IsVisible Then
                location(1) = col
                location(0) += 1
                location = getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).writeInExcel(sheet, location(0), location(1))
            End If
        End If


        If Not mCondensationModel Is Nothing Then
            If mCondensationModel.IsVisible Then
                location(1) = col
                location(0) += 1
                location = mCondensationModel.writeInExcel(sheet, location(0), location(1))
            End If
        End If

        If Not getModel(NameList.MODEL_TYPE_FLOW_MODEL) Is Nothing Then
            If getModel(NameList.MODEL_TYPE_FLOW_MODEL).IsVisible Then
                location(1) = col
                location(0) += 1
                location = getModel(NameList.MODEL_TYPE_FLOW_MODEL).writeInExcel(sheet, location(0), location(1))
            End If
        End If

        If Not mPipelineModel Is Nothing Then
            If mPipelineModel.IsVisible Then
                location(1) = col
                location(0) += 1
                location = mPipelineModel.writeInExcel(sheet, location(0), location(1))
            End If
        End If

        If Not getModel(NameList.MODEL_TYPE_CORROSION_MODEL) Is Nothing Then
            If getModel(NameList.MODEL_TYPE_CORROSION_MODEL).IsVisible Then
                location(1) = col
                location(0) += 1
                location = getModel(NameList.MODEL_TYPE_CORROSION_MODEL).writeInExcel(sheet, location(0), location(1))
            End If
        End If

        ' The field is refreshed from CorrosionResultManager before writing. Result data goes to a
        ' new sheet added after the given one and starts at cell 1,1. When that happens, the
        ' returned location refers to the new sheet.
        If Not mCorrosionResult Is Nothing Then
            mCorrosionResult = CorrosionResultManager.getInstance

            If mCorrosionResult.IsVisible And mCorrosionResult.hasData Then
                location = {1, 1}
                Dim newWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = DataController.getCorrosionCase.fileManager.ExcelBook.Worksheets.Add(System.Reflection.Missing.Value, _
                  sheet, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                newWorkSheet.Name = NameList.SIM_DATA_PREFIX
                location = mCorrosionResult.writeInExcel(newWorkSheet, location(0), location(1))
            End If
        End If

        Return location
    End Function


End Class
End Namespace
