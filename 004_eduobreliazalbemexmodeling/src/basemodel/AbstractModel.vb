Imports System.IO
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
''' <summary>
''' Base of every model, group and table: owns parameters and parameter groups, reads them from the
''' default and input XML, clones itself, writes XML, case files and Excel, and tells listeners of
''' state changes.
''' </summary>
<Serializable()>
Public MustInherit Class AbstractModel
    Implements ICloneable, INotifier, ModelStateListener

    ''' <summary>
    ''' Values are node image indices (process.ProcessState: 0 locked, 1 in progress, 2 done); names
    ''' with one meaning share a value.
    ''' </summary>
    Public Enum ModelState
        NOT_EXIST = 0
        DEFAULT_STATE = 0
        EXIST = 1
        NEED_INPUT = 1
        NotStarted = 1
        INITIALIZED = 1
        READY = 1
        READY_TO_EXECUTE = 1
        ToBeConfirmed = 1
        OPTION_STATE = 1
        SIMULATION_RUNNING = 1
        SIMULATION_PAUSED = 1
        SIMULATION_STOPPED = 1
        COMPLETE = 2
        COMPLETED = 2
        FINISHED = 2
        Success = 2
        IntermediateOK = 2
        SIMULATION_STATE = 2
        DIALOG_STATE = 2
        SIMULATION_FINISHED = 2
    End Enum

    Public Enum STATE
        Reset = 0
        Ready = 1
        Evaluated = 2
        [Resume] = 3
        Pause = 4
    End Enum

    ''' <summary>
    ''' Data values are lower-cased before Enum.Parse, so only the lower-case members come from data.
    ''' </summary>
    Public Enum ShowInTableOptions
        NOT_GIVEN
        [true]
        [false]
        ALWAYS_SHOW
    End Enum

    ''' <summary>
    ''' The licence gate: False until the start's licence check (or a test) sets it.
    ''' </summary>
    Public Shared isLicenseValid As Boolean = False
    Public Shared isOUVersion As Boolean = False
    Public Shared caseFileNumberFormat As String = "0.000000E+00"
    Protected Shared mInstancesCurrentCount As Integer = 0
    Protected Shared mInstancesAbsoluteCount As Integer = 0

    Protected mModelName As String
    Protected mModelType As String
    Protected mDisplayName As String
    Protected mTemplateName As String
    Protected mParent As AbstractModel
    Protected mCorrosionCase As AggregateModel
    ''' <summary>Own parameters by ParamName.</summary>
    Protected mParamHashTable As New Hashtable
    ''' <summary>Groups, tables and rows by ModelName, imported ones included.</summary>
    Protected mParamGroupsHashTable As New Hashtable
    <NonSerialized()> Protected mInputParamGroupsHashTable As Hashtable
    <NonSerialized()> Protected mInputXmlNode As XElement
    <NonSerialized()> Protected mXMLNode As XElement
    <NonSerialized()> Protected mModelListener As New List(Of IListener)
    <NonSerialized()> Protected modelAttributes As New List(Of XAttribute)
    Protected mState As Integer = 0
    Protected mShowInTable As ShowInTableOptions = ShowInTableOptions.NOT_GIVEN
    Protected mDisplayOrder As Integer = 0
    Protected mIsCalculationDone As Boolean = False
    Protected mIsModified As Boolean = False
    Protected mIsInputCompleted As Boolean = False
    Protected mIsVisible As Boolean = True
    Protected mInstanceIndex As Integer = 0
    ''' <summary>Models this one listens to through listenToModel.</summary>
    Private mPrerequisites As New List(Of AbstractModel)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A case given as parent also becomes the model's case; registering with it is left to the
    ''' caller.
    ''' </summary>
    Public Sub New(ByVal parent As AbstractModel, ByVal name As String)
        mParent = parent
        mModelName = name
        mCorrosionCase = TryCast(parent, AggregateModel)
    End Sub

    ''' <summary>
    ''' Appends a start-up line to Multicorp.log in the temp folder. It runs inside DataController's
    ''' type initializer, so it reads nothing of DataController and never throws.
    ''' </summary>
    Public Shared Sub writeInFile(ByVal message As String)
        Try
            File.AppendAllText(Path.Combine(Path.GetTempPath(), "Multicorp.log"), Date.Now.ToString("s") & " " & message & Environment.NewLine)
        Catch ex As Exception
            Trace.WriteLine(message)
        End Try
    End Sub

#Region "Properties"
    Public Property ModelName() As String
        Get
            Return mModelName
        End Get
        Set(ByVal value As String)
            mModelName = value
        End Set
    End Property

    ''' <summary>The model name while no display name is set.</summary>
    Public Property DisplayName() As String
        Get
            Return If(mDisplayName, mModelName)
        End Get
        Set(ByVal value As String)
            mDisplayName = value
        End Set
    End Property

    ''' <summary>The field only; getModelType may read this, so it must not call it.</summary>
    Public ReadOnly Property ModelType() As String
        Get
            Return mModelType
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return mInstanceIndex
        End Get
    End Property

    Public Property CurrentState() As Integer
        Get
            Return mState
        End Get
        Set(ByVal value As Integer)
            mState = value
        End Set
    End Property

    Public ReadOnly Property IsCalculationDone() As Boolean
        Get
            Return mIsCalculationDone
        End Get
    End Property

    Public Property IsImputComplete() As Boolean
        Get
            Return mIsInputCompleted
        End Get
        Set(ByVal value As Boolean)
            mIsInputCompleted = value
        End Set
    End Property

    Public Property IsVisible() As Boolean
        Get
            Return mIsVisible
        End Get
        Set(ByVal value As Boolean)
            mIsVisible = value
        End Set
    End Property

    Public ReadOnly Property IsDone() As Boolean
        Get
            Return arePreprocsDone() AndAlso areSubProcsDone()
        End Get
    End Property

    Public ReadOnly Property hasParentModel() As Boolean
        Get
            Return mParent IsNot Nothing
        End Get
    End Property
#End Region

    Public MustOverride Function getModelType() As String
    Public MustOverride Sub addSection()
    Public MustOverride Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)

    Public Function getClassName() As String
        Return Me.GetType().Name
    End Function

    ''' <summary>A group has no case of its own and asks its parent.</summary>
    Public Overridable Function getCorrosionCase() As AggregateModel
        If mCorrosionCase Is Nothing AndAlso mParent IsNot Nothing Then Return mParent.getCorrosionCase()
        Return mCorrosionCase
    End Function

    ''' <summary>
    ''' Sets the case and registers the model with it under getModelType().
    ''' </summary>
    Public Sub setCorrosionCase(ByVal cc As AggregateModel)
        mCorrosionCase = cc
        If cc IsNot Nothing AndAlso cc IsNot Me Then cc.setModel(getModelType(), Me)
    End Sub

#Region "Parameters and groups"
    ''' <summary>
    ''' Own parameter first, then the groups' (imported ones included); Nothing when none matches.
    ''' </summary>
    Public Overridable Function getParameter(ByVal paraName As String) As AbstractParameter
        Dim p As AbstractParameter = mParamHashTable(paraName)
        If p Is Nothing Then
            For Each g As AbstractModel In mParamGroupsHashTable.Values
                p = g.getParameter(paraName)
                If p IsNot Nothing Then Exit For
            Next
        End If
        Return p
    End Function

    Public Function getParameter(ByVal groupName As String, ByVal paraName As String) As AbstractParameter
        Dim g As AbstractModel = getParamGroup(groupName)
        Return If(g Is Nothing, Nothing, g.getParameter(paraName))
    End Function

    ''' <summary>Own parameters only.</summary>
    Public Function getParameterByName(ByVal paraName As String) As AbstractParameter
        Return mParamHashTable(paraName)
    End Function

    Public Overridable Function getParameterByDisplayName(ByVal paraName As String) As AbstractParameter
        For Each p As AbstractParameter In mParamHashTable.Values
            If p.DisplayName = paraName Then Return p
        Next
        For Each g As AbstractModel In mParamGroupsHashTable.Values
            Dim p As AbstractParameter = g.getParameterByDisplayName(paraName)
            If p IsNot Nothing Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>A group of this model, or one nested in its groups; Nothing when absent.</summary>
    Public Overridable Function getParamGroup(ByVal groupName As String) As ParamGroup
        Dim g As ParamGroup = mParamGroupsHashTable(groupName)
        If g Is Nothing Then
            For Each sg As AbstractModel In mParamGroupsHashTable.Values
                g = sg.getParamGroup(groupName)
                If g IsNot Nothing Then Exit For
            Next
        End If
        Return g
    End Function

    ''' <summary>In display order, which is also the order of a table's rows (e.g. a pipeline's sections).</summary>
    Public Function getParamGroups() As ParamGroup()
        Dim groups(mParamGroupsHashTable.Count - 1) As ParamGroup
        mParamGroupsHashTable.Values.CopyTo(groups, 0)
        Array.Sort(groups, New ParameterGroupDisplayOrderComparer())
        Return groups
    End Function

    Public Function getParamGroupTable() As Hashtable
        Return mParamGroupsHashTable
    End Function

    Public Function getParameterTable() As Hashtable
        Return mParamHashTable
    End Function

    Public Overridable Function getParameterArray() As AbstractParameter()
        Dim params(mParamHashTable.Count - 1) As AbstractParameter
        mParamHashTable.Values.CopyTo(params, 0)
        Return params
    End Function

    ''' <summary>Own parameters, not those of the groups.</summary>
    Public Function getAllParameters() As ArrayList
        Return New ArrayList(mParamHashTable.Values)
    End Function

    ''' <summary>The parameters shown as table columns.</summary>
    Public Function getTableParameters() As ArrayList
        Dim cols As New ArrayList
        For Each p As AbstractParameter In mParamHashTable.Values
            If p.ShowInTable = ShowInTableOptions.[true] Or p.ShowInTable = ShowInTableOptions.ALWAYS_SHOW Then cols.Add(p)
        Next
        Return cols
    End Function

    ''' <summary>
    ''' A parameter of the same name replaces the earlier one, so adding one twice is harmless
    ''' (Parameter's constructor adds itself already).
    ''' </summary>
    Public Sub addParameter(ByVal param As AbstractParameter)
        mParamHashTable(param.ParamName) = param
    End Sub

    Public Sub removeParameter(ByVal param As AbstractParameter)
        mParamHashTable.Remove(param.ParamName)
    End Sub

    ''' <summary>
    ''' Shares the source's group: both models then hold the same parameters. It stays the source's
    ''' (its parent), so only the source writes it.
    ''' </summary>
    Public Sub importParamGroups(ByVal source As AbstractModel, ByVal groupName As String)
        Dim g As ParamGroup = source.getParamGroup(groupName)
        If g Is Nothing Then Return
        g.Imported = True
        mParamGroupsHashTable(groupName) = g
    End Sub

    Public Sub setVisibility(ByVal visible As Boolean)
        IsVisible = visible
    End Sub

    ''' <summary>
    ''' Builds a parameter of the class named by className, with owner as its model.
    ''' </summary>
    Private Shared Function createParameter(ByVal owner As AbstractModel, ByVal className As String, ByVal name As String) As AbstractParameter
        Dim t As Type = If(className Is Nothing, Nothing, Type.GetType(className))
        If t Is Nothing Then
            Trace.WriteLine("Parameter '" & name & "' of '" & owner.ModelName & "' has no known className '" & className & "'", TraceEventType.Warning.ToString)
            Return Nothing
        End If
        Dim p As AbstractParameter = Activator.CreateInstance(t, New Object() {owner, name})
        owner.addParameter(p)
        Return p
    End Function
#End Region

#Region "Reading default values"
    ''' <summary>Reads this model from the program's default input document.</summary>
    Public Overridable Sub readDefaultValue()
        readDefaultValue(DataController.getDefaultXDoc(), True)
    End Sub

    Public Overridable Sub readDefaultValue(ByVal defaultDoc As XContainer, ByVal isOverwriting As Boolean)
        mXMLNode = getCurrentNode(defaultDoc)
        If mXMLNode Is Nothing Then
            Trace.WriteLine("Warning: no default element for model '" & mModelName & "'", TraceEventType.Warning.ToString)
            Return
        End If
        generateParamsOfModel(mXMLNode, isOverwriting)
        readModelAttributes(isOverwriting)
    End Sub

    ''' <summary>
    ''' Creates what the element defines and is still missing, then reads the defaults of every
    ''' parameter and group; so a second call only restores default values.
    ''' </summary>
    Public Overridable Sub generateParamsOfModel(ByVal xNode As XElement, ByVal isOverwriting As Boolean)
        generateParamsOfNode(xNode)
        For Each p As AbstractParameter In getParameterArray()
            p.readDefaultValue(xNode, isOverwriting)
        Next
        For Each g As AbstractModel In getParamGroups()
            If g.mParent Is Me Then g.readDefaultValue(xNode, isOverwriting)
        Next
    End Sub

    ''' <summary>
    ''' Creates the parameters, groups and tables of the element's children that this model lacks.
    ''' </summary>
    Protected Overridable Sub generateParamsOfNode(ByVal xNode As XElement)
        For Each e As XElement In xNode.Elements()
            Dim name As String = e.@name
            Select Case e.Name.LocalName
                Case XmlAttrName.xml_tagName_parameter
                    If Not mParamHashTable.ContainsKey(name) Then createParameter(Me, e.@className, name)
                Case NameList.PARAMETER_GROUP
                    If Not mParamGroupsHashTable.ContainsKey(name) Then mParamGroupsHashTable.Add(name, New ParamGroup(Me, name))
                Case NameList.PARAMETER_TABLE
                    If Not mParamGroupsHashTable.ContainsKey(name) Then mParamGroupsHashTable.Add(name, New ParamTable(Me, name))
            End Select
        Next
    End Sub

    ''' <summary>Reads displayName, displayOrder, isVisible and showInTable of the default element.</summary>
    Public Overridable Sub readModelAttributes(ByVal isOverwriting As Boolean)
        If mXMLNode Is Nothing Then Return
        If mXMLNode.@displayName IsNot Nothing Then mDisplayName = mXMLNode.@displayName
        If mXMLNode.@displayOrder IsNot Nothing Then mDisplayOrder = Integer.Parse(mXMLNode.@displayOrder)
        If mXMLNode.@isVisible IsNot Nothing Then mIsVisible = Boolean.Parse(mXMLNode.@isVisible)
        If mXMLNode.@showInTable IsNot Nothing Then mShowInTable = [Enum].Parse(GetType(ShowInTableOptions), mXMLNode.@showInTable.ToLower())
    End Sub

    ''' <summary>
    ''' Builds the parameters from the settings rows (table "Parameter", one row per parameter with
    ''' className and name). Rows of another ParamGroup than this model's go into a group of that
    ''' name.
    ''' </summary>
    Public Overridable Sub readDefaultValue_Settings(ByVal data As DataSet)
        Dim rows As DataTable = data.Tables("Parameter")
        If rows Is Nothing Then Return
        For Each row As DataRow In rows.Rows
            Dim owner As AbstractModel = Me
            For Each rel As DataRelation In rows.ParentRelations
                Dim groupRow As DataRow = row.GetParentRow(rel)
                If groupRow IsNot Nothing AndAlso groupRow.Table.Columns.Contains("name") AndAlso CStr(groupRow("name")) <> mModelName Then
                    owner = getParamGroup(groupRow("name"))
                    If owner Is Nothing Then
                        owner = New ParamGroup(Me, groupRow("name"))
                        mParamGroupsHashTable.Add(owner.ModelName, owner)
                    End If
                End If
            Next
            Dim p As AbstractParameter = createParameter(owner, If(rows.Columns.Contains("className"), row("className").ToString(), Nothing), row("name"))
            If p IsNot Nothing Then p.readDefaultValue_Settings(row)
        Next
    End Sub

    Protected Overridable Function getTagName() As String
        Return "Model"
    End Function

    ''' <summary>The first element named getTagName() whose name is this model's; Nothing if absent.</summary>
    Public Overridable Function getCurrentNode(ByVal xmlDoc As XContainer) As XElement
        Return xmlDoc.Descendants(getTagName()).FirstOrDefault(Function(e) e.@name = mModelName)
    End Function

    ''' <summary>1 = input document, 2 = default document.</summary>
    Public Overridable Function getXMLId(ByVal docType As Integer) As String
        Return mModelName
    End Function

    Public Overridable Function getXPathForNode(ByVal docType As Integer, ByVal nodeId As String) As String
        Return "//" & getTagName() & "[@name='" & nodeId & "']"
    End Function

    Public Function getNode(ByVal doc As System.Xml.XmlDocument, ByVal docType As Integer, ByVal tagName As String) As System.Xml.XmlElement
        Return doc.SelectSingleNode("//" & tagName & "[@name='" & getXMLId(docType) & "']")
    End Function

    Public Overridable Sub performPreInitializationTasks()
    End Sub

    Public Overridable Sub performPostInitializationTasks()
    End Sub
#End Region

#Region "Reading an input document"
    ''' <summary>
    ''' Finds this model's element, reads its language and rows, then the values of the parameters
    ''' and groups, and last the sub-models (which may depend on those values).
    ''' </summary>
    Public Sub readInputValue(ByVal inputDoc As XDocument)
        mInputXmlNode = getCurrentNode(inputDoc)
        If mInputXmlNode IsNot Nothing Then
            readLanguage()
            readParamNode(inputDoc, getModelTag())
        End If
        For Each p As AbstractParameter In getParameterArray()
            p.readInputValue(inputDoc)
        Next
        For Each g As AbstractModel In getParamGroups()
            g.readInputValue(inputDoc)
        Next
        readSubModels(inputDoc)
    End Sub

    Protected Overridable Sub readLanguage()
    End Sub

    Public Overridable Sub readParamNode(ByVal xInputDoc As XDocument, ByVal nodeName As String)
    End Sub

    Public Overridable Sub readSubModels(ByVal inputDoc As XDocument)
    End Sub
#End Region

#Region "Cloning"
    ''' <summary>A deep copy attached to no parent.</summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return Clone(Nothing, False)
    End Function

    ''' <summary>A deep copy attached to parent: newClone makes the bare object, cloneProperties fills it.</summary>
    Public Function Clone(ByVal parent As AbstractModel, ByVal cloneForDisplay As Boolean) As AbstractModel
        Dim c As AbstractModel = newClone(parent)
        cloneProperties(c, cloneForDisplay)
        Return c
    End Function

    ''' <summary>A bare instance of the same class; subclasses pass their own constructor arguments.</summary>
    Public Overridable Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return Activator.CreateInstance(Me.GetType())
    End Function

    ''' <summary>
    ''' Copies state, clones of the parameters and of the own groups; imported groups stay shared.
    ''' </summary>
    Public Overridable Sub cloneProperties(ByVal cloneObject As AbstractModel, ByVal cloneForDisplay As Boolean)
        With cloneObject
            .mModelName = mModelName
            .mModelType = mModelType
            .mDisplayName = mDisplayName
            .mTemplateName = mTemplateName
            .mShowInTable = mShowInTable
            .mDisplayOrder = mDisplayOrder
            .mIsVisible = mIsVisible
            .mState = mState
            .mIsCalculationDone = mIsCalculationDone
            .mIsInputCompleted = mIsInputCompleted
            .mXMLNode = mXMLNode
            .mInputXmlNode = mInputXmlNode
        End With
        For Each p As AbstractParameter In getParameterArray()
            Dim pc As AbstractParameter = p.Clone(cloneObject)
            If pc IsNot Nothing Then cloneObject.addParameter(pc)
        Next
        For Each g As AbstractModel In getParamGroups()
            If g.mParent Is Me Then
                Dim gc As AbstractModel = g.Clone(cloneObject, cloneForDisplay)
                gc.mParent = cloneObject
                cloneObject.mParamGroupsHashTable(gc.ModelName) = gc
            Else
                cloneObject.mParamGroupsHashTable(g.ModelName) = g
            End If
        Next
    End Sub
#End Region

#Region "Listeners and state"
    Public Overridable Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        notifyStateListeners()
    End Sub

    ''' <summary>Created on first use; a listener is held once.</summary>
    Public Sub registerListener(ByVal listener As IListener) Implements INotifier.registerListener
        If mModelListener Is Nothing Then mModelListener = New List(Of IListener)
        If Not mModelListener.Contains(listener) Then mModelListener.Add(listener)
    End Sub

    Public Sub removeListener(ByVal listener As IListener) Implements INotifier.removeListener
        If mModelListener IsNot Nothing Then mModelListener.Remove(listener)
    End Sub

    ''' <summary>Tells every ModelStateListener that this model's state changed.</summary>
    Public Sub notifyStateListeners()
        If mModelListener Is Nothing Then Return
        For Each l As IListener In mModelListener.ToArray()
            If TypeOf l Is ModelStateListener Then CType(l, ModelStateListener).onModelStateChanged(Me)
        Next
    End Sub

    ''' <summary>
    ''' A model listened to has changed, so this model's results are stale: it is no longer done,
    ''' its state is re-identified, and its own listeners hear of it when the state changed.
    ''' </summary>
    Public Overridable Sub onModelStateChanged(ByVal sender As AbstractModel) Implements ModelStateListener.onModelStateChanged
        Dim oldState As Integer = mState
        mIsCalculationDone = False
        identifyState()
        If mState <> oldState Then notifyStateListeners()
    End Sub

    ''' <summary>Makes this model a state listener of model; Nothing and repeats are harmless.</summary>
    Public Sub listenToModel(ByVal model As AbstractModel)
        If model Is Nothing OrElse model Is Me Then Return
        model.registerListener(Me)
        If mPrerequisites Is Nothing Then mPrerequisites = New List(Of AbstractModel)
        If Not mPrerequisites.Contains(model) Then mPrerequisites.Add(model)
    End Sub

    Public Overridable Sub listenToPrerequisiteModels()
    End Sub

    Public Sub quitListeningToPrerequisiteModels()
        If mPrerequisites Is Nothing Then Return
        For Each m As AbstractModel In mPrerequisites
            m.removeListener(Me)
        Next
        mPrerequisites.Clear()
    End Sub

    Public Function isPrereqDone(ByVal model As AbstractModel) As Boolean
        Return model IsNot Nothing AndAlso model.IsDone
    End Function

    Public Overridable Function arePreprocsDone() As Boolean
        Return True
    End Function

    Public Overridable Function areSubProcsDone() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reset while prerequisites are missing, Evaluated when done, else Ready. Listeners are not told
    ''' here.
    ''' </summary>
    Public Overridable Sub identifyState()
        If Not arePreprocsDone() Then
            mState = STATE.Reset
        ElseIf mIsCalculationDone AndAlso areSubProcsDone() Then
            mState = STATE.Evaluated
        Else
            mState = STATE.Ready
        End If
    End Sub

    ''' <summary>Earlier results no longer hold.</summary>
    Public Overridable Sub resetModel()
        mIsCalculationDone = False
        identifyState()
    End Sub

    Protected Overridable Sub notifyDependent()
    End Sub

    Public Function isModified() As Boolean
        Return mIsModified
    End Function

    ''' <summary>A change also marks the owners up to the case, which is what gets saved.</summary>
    Public Sub setModified(ByVal modified As Boolean)
        mIsModified = modified
        Dim owner As AbstractModel = If(mParent, mCorrosionCase)
        If modified AndAlso owner IsNot Nothing AndAlso owner IsNot Me Then owner.setModified(True)
    End Sub
#End Region

#Region "Calculation"
    ''' <summary>A model without a calculation of its own has nothing to recalculate.</summary>
    Public Overridable Sub autoCalculate()
    End Sub

    Public Overridable Sub calculating()
    End Sub

    ''' <summary>Lets dependent models re-evaluate.</summary>
    Public Overridable Sub afterCalculation()
        notifyDependent()
    End Sub

    Public Sub doCalculation()
        calculating()
        afterCalculation()
    End Sub

    Public Overridable Sub setInputsAndOutputs()
    End Sub

    Public Overridable Sub setupParamsDependency()
    End Sub

    Public Overridable Function areOptionsConsistent() As Boolean
        Return True
    End Function

    Public Overridable Function isModelValid() As Boolean
        Return True
    End Function

    Protected Overridable Sub selectReportParameters()
    End Sub
#End Region

#Region "Writing"
    Public Overridable Function getModelTag() As String
        Return "Model"
    End Function

    ''' <summary>className, name and displayName, which the readers need.</summary>
    Public Overridable Sub createModelAttributes()
        If modelAttributes Is Nothing Then modelAttributes = New List(Of XAttribute)
        modelAttributes.Add(New XAttribute("className", Me.GetType().FullName))
        modelAttributes.Add(New XAttribute("name", mModelName))
        modelAttributes.Add(New XAttribute("displayName", DisplayName))
    End Sub

    ''' <summary>
    ''' The model's element: attributes, parameters, own groups, then getChildrenElement().
    ''' </summary>
    Public Function createXElement() As XElement
        createModelAttributes()
        Dim x As New XElement(getModelTag(), modelAttributes.ToArray())
        modelAttributes.Clear()
        For Each p As AbstractParameter In getParameterArray()
            x.Add(p.createXElement())
        Next
        For Each g As AbstractModel In getParamGroups()
            If g.mParent Is Me Then x.Add(g.createXElement())
        Next
        x.Add(getChildrenElement())
        Return x
    End Function

    Public Overridable Function getChildrenElement() As XElement()
        Return Nothing
    End Function

    ''' <summary>An input document holding this model.</summary>
    Public Overridable Function generateInputXMLDoc() As XDocument
        Return New XDocument(New XElement(NameList.TAG_NAME_MULTICORP_INPUT, createXElement()))
    End Function

    Public Overridable Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
        For Each p As AbstractParameter In getParameterArray()
            p.modifyContent(xDoc, xDocType, xDocPath)
        Next
        For Each g As AbstractModel In getParamGroups()
            g.modifyContent(xDoc, xDocType, xDocPath)
        Next
    End Sub

    ''' <summary>Puts the parameters' values into the settings data.</summary>
    Public Overridable Sub writeValue_Setting()
        For Each p As AbstractParameter In getParameterArray()
            p.writeValue_Setting()
        Next
        For Each g As AbstractModel In getParamGroups()
            g.writeValue_Setting()
        Next
    End Sub

    ''' <summary>Saves the owning case.</summary>
    Public Overridable Sub save(ByVal inTemp As Boolean, ByVal saveAs As Boolean, Optional ByVal newFileName As String = "")
        Dim cc As AggregateModel = getCorrosionCase()
        If cc IsNot Nothing AndAlso cc IsNot Me Then cc.save(inTemp, saveAs, newFileName)
    End Sub

    Public Overridable Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
    End Sub

    ''' <summary>
    ''' A comment line of the parameters' names, then a line of their values (or of values, matched
    ''' by position).
    ''' </summary>
    Public Sub writeParamsToCaseFile(ByVal caseFileStream As StreamWriter, ByVal paramNames As String(), Optional ByVal values As Double() = Nothing)
        Dim header As String = NameList.CASE_FILE_COMMENTS_STARTER
        Dim line As String = ""
        For i As Integer = 0 To paramNames.Length - 1
            Dim p As AbstractParameter = getParameter(paramNames(i))
            header &= p.toCommentsString() & ","
            line &= If(values Is Nothing, p.toCaseFileString(), values(i).ToString(System.Globalization.CultureInfo.InvariantCulture)) & ","
        Next
        caseFileStream.WriteLine(header)
        caseFileStream.WriteLine(line)
    End Sub

    ''' <summary>
    ''' The display name as heading, then one line per visible parameter and the own groups below;
    ''' returns the last {row, column} written.
    ''' </summary>
    Public Overridable Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        sheet.Cells(row, column).value = DisplayName
        sheet.Cells(row, column).style = "Heading 3"
        For Each p As AbstractParameter In getParameterArray()
            If p.IsVisible Then
                row += 1
                p.writeInExcel(sheet, row, column)
            End If
        Next
        For Each g As AbstractModel In getParamGroups()
            If g.mParent Is Me AndAlso g.IsVisible Then row = g.writeInExcel(sheet, row + 1, column)(0)
        Next
        Return New Integer() {row, column}
    End Function

    Public Overridable Function getDescId() As String
        Return ""
    End Function

    Public Overridable Function getOutputXMLPath() As String
        Return Nothing
    End Function
#End Region

End Class
End Namespace
