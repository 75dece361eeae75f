' Base class for model parameters. It holds display and state flags, loads them from a default XML
' document, a DataRow or an input XML document, writes itself back as an XElement, and sends
' changes to registered listeners. readDefaultValue finds the Parameter element whose parent's
' name matches the owning model's ModelName, stores it in mXMLNode and then calls
' readParamAttributes. readInputValue does the same for the input document, caching the element in
' mParamInputNode before calling readParamInputAttributes. Subclasses extend these readers by
' overriding them and calling the base method first, and they supply value handling through
' setValue, getValue and the value accessors, which return neutral defaults here. mUser must be
' set before any XML lookup, because every query and XPath is scoped by the model.
Imports System.Xml.Linq
Imports System.Xml
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.globalization
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.Office.Interop.Excel

Namespace param
<Serializable()> _
Public MustInherit Class AbstractParameter
    Implements IInputFileWritable, IInputFileReadable, INotifier, IComparable

#Region "Fields"
    ''' <summary>
    ''' Default used when no displayOrder is read from XML or from a DataRow.
    ''' </summary>
    Protected mDisplayOrder As Integer = 1000
    Protected mUser As AbstractModel
    Protected mParamName As String
    Protected mDisplayName As String
    Protected mVisible As Boolean = True
    Protected mFlotoolsReport As Boolean = False
    Protected mIsOutput As Boolean = False
    Protected mHasResult As Boolean = False
    Protected mEnabled As Boolean = True
    Protected mNotInInputFile As Boolean = False
    Protected mIsParametric As Boolean = False

    'Sync flag is a lastmodified time stamp
    'of a paramter
    Protected sFlag As Integer = 0
    ''' <summary>
    ''' Named values that SyncFlag can hold.
    ''' </summary>
    Enum DefaultInputSyncFlag As Integer
        NOT_IN_INPUT = 0
        NOT_IN_DEFAULT = 1
    End Enum

    Protected mHasUseInput As Boolean = False
    Protected mSaveResult As Boolean = False
    Protected checkLimit As Boolean = True

    ''' <summary>
    ''' One list holds every listener kind, including value-change, type-change and input-state
    ''' listeners; it stays Nothing until the first registerListener call.
    ''' </summary>
    Protected mValueChangeListeners As List(Of IListener)
    ''' <summary>
    ''' CheckBoxParameter.Clone sets this on the copy to point back at the parameter it was copied
    ''' from.
    ''' </summary>
    Protected mCloneSample As AbstractParameter
    ''' <summary>
    ''' NOT_GIVEN remains until XML, a DataRow or populateAttributeManual sets a value.
    ''' </summary>
    Protected mShowInTable As AbstractModel.ShowInTableOptions = AbstractModel.ShowInTableOptions.NOT_GIVEN

    ''' <summary>
    ''' Element from the default document; readDefaultValue fills it, and readParamAttributes and
    ''' subclass overrides read it.
    ''' </summary>
    Protected mXMLNode As XElement
    ''' <summary>
    ''' Scratch list that createParameterAttributes builds and createXElement empties after each
    ''' use.
    ''' </summary>
    Protected paramAttributes As List(Of XAttribute)

    ''' <summary>
    ''' Element from the input document, cached by readInputValue; readParamInputAttributes needs it
    ''' to be non-null.
    ''' </summary>
    Protected mParamInputNode As XElement
    Public Enum TextLocation
        Prefix
        Infix
        Suffix
        ''' <summary>
        ''' LeadOnly is an alias of Infix, so the two values compare equal.
        ''' </summary>
        LeadOnly = Infix
    End Enum
    'choosing between the default setting and 
    'what the user has specive on input for each
    'parameter


    Private mShowinReport As Boolean = True
    Public Property ShowInReport As Boolean
        Get
            Return mShowinReport
        End Get
        Set(ByVal value As Boolean)
            mShowinReport = value
        End Set
    End Property

    Private isImported As Boolean = False

#End Region
    Public MustOverride Sub writeInExcel(sheet As Worksheet, row As Integer, column As Integer)

    ''' <summary>
    ''' ByRef only lets the caller's variable be reassigned; the constructor just stores the
    ''' reference. The name goes through the overridable ParamName property, so a subclass override
    ''' of its setter runs during construction.
    ''' </summary>
    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        mUser = user
        ParamName = name
    End Sub

    Public MustOverride Function Clone(ByVal user As AbstractModel) As AbstractParameter

    Public Property User As AbstractModel
        Get
            Return mUser
        End Get
        Set(ByVal value As AbstractModel)
            mUser = value
        End Set
    End Property

    Public Overridable Property ParamName As String
        Get
            Return mParamName
        End Get
        Set
            mParamName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter always translates, using the explicit display name if one is set and ParamName
    ''' otherwise, both through Translator.lookupDict; the setter stores the raw, untranslated key.
    ''' </summary>
    Public Property DisplayName As String
        Get
            If mDisplayName Is Nothing Then
                Return Translator.lookupDict(ParamName)
            Else
                Return Translator.lookupDict(mDisplayName)
            End If
        End Get
        Set(value As String)
            mDisplayName = value
        End Set
    End Property

    Public Property IsOutput As Boolean
        Get
            Return mIsOutput
        End Get
        Set(ByVal value As Boolean)
            mIsOutput = value
        End Set
    End Property

    Public Property IsParametric As Boolean
        Get
            Return mIsParametric
        End Get
        Set(ByVal value As Boolean)
            mIsParametric = value
        End Set
    End Property

    Public Property HasResult As Boolean
        Get
            Return mHasResult
        End Get
        Set(ByVal value As Boolean)
            mHasResult = value
        End Set
    End Property

    Public Property DisplayOrder As Integer
        Get
            Return mDisplayOrder
        End Get
        Set(value As Integer)
            mDisplayOrder = value
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Return mVisible
        End Get
        Set(value As Boolean)
            mVisible = value
        End Set
    End Property

    Public Property FlotoolsReport As Boolean
        Get
            Return mFlotoolsReport
        End Get
        Set(value As Boolean)
            mFlotoolsReport = value
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return mEnabled
        End Get
        Set(value As Boolean)
            mEnabled = value
        End Set
    End Property

    Public Property SyncFlag As Integer
        Get
            Return sFlag
        End Get
        Set(value As Integer)
            sFlag = value
        End Set
    End Property

    ''' <summary>
    ''' The setter acts only on a real change and then copies the new value into the owning model's
    ''' IsImputComplete, so setting the same value twice leaves the model untouched.
    ''' </summary>
    Public Property HasUseInput As Boolean
        Get
            Return mHasUseInput
        End Get
        Set(value As Boolean)
            If Not mHasUseInput = value Then
                mHasUseInput = value
                If mUser IsNot Nothing Then mUser.IsImputComplete = value
            End If
        End Set
    End Property

    Public Property SaveResult As Boolean
        Get
            Return mSaveResult
        End Get
        Set(value As Boolean)
            mSaveResult = value
        End Set
    End Property

    Public Property CloneSample As AbstractParameter
        Get
            Return mCloneSample
        End Get
        Set(value As AbstractParameter)
            mCloneSample = value
        End Set
    End Property

    ''' <summary>
    ''' Presetting this node makes readInputValue skip its own document lookup.
    ''' </summary>
    Public Property XMLInputNode As XElement
        Get
            Return mParamInputNode
        End Get
        Set(value As XElement)
            mParamInputNode = value
        End Set
    End Property

    Public Property XMLNode As XElement
        Get
            Return mXMLNode
        End Get
        Set(value As XElement)
            mXMLNode = value
        End Set
    End Property

    Public Property ShowInTable As AbstractModel.ShowInTableOptions
        Get
            Return mShowInTable
        End Get
        Set(value As AbstractModel.ShowInTableOptions)
            mShowInTable = value
        End Set
    End Property

    Public Property Imported As Boolean
        Get
            Return isImported
        End Get
        Set(value As Boolean)
            isImported = value
        End Set
    End Property


    ''' <summary>
    ''' Element name that getXPathForNode searches for; subclasses override it to match their own
    ''' tag.
    ''' </summary>
    Public Overridable Function getTagName() As String
        Return "Parameter"
    End Function

    ''' <summary>
    ''' to be overrided if the parameter needs to set values
    ''' </summary>
    ''' <param name="defaultDoc"></param>
    ''' <remarks></remarks>
    Public Sub readDefaultValue(ByVal defaultDoc As XContainer, ByVal isOverwriting As Boolean)
        ' The first Parameter element whose name equals mParamName and whose parent's name equals
        ' the model's ModelName becomes mXMLNode. With no match, an earlier mXMLNode is kept; if
        ' there is none, a warning is traced and no attributes are read. Any exception, including
        ' a parse error inside readParamAttributes, is only traced, so attributes applied before
        ' the failure stay applied.
        Try
            Dim defaultQuery As IEnumerable(Of XElement) = Nothing
            If mParamName <> "" And Not mUser Is Nothing Then defaultQuery = From nd In defaultDoc.Descendants(XName.Get("Parameter", "")) _
                                                             Where nd.@name = mParamName And nd.Parent.@name = Me.User.ModelName
            If defaultQuery.Count > 0 Then Me.mXMLNode = defaultQuery.FirstOrDefault
            If mXMLNode Is Nothing Then
                Trace.WriteLine("Warning: Xml Node was nothing, exiting." & Environment.NewLine & _
                            "ParamName: '" & mParamName & "'" & Environment.NewLine & _
                            "Class.Method() Name: '" & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "()", TraceEventType.Warning.ToString)
                Exit Sub
            End If
            readParamAttributes(isOverwriting)
        Catch ex As Exception
            Trace.WriteLine("Error when reading default attributes of '" & ParamName & "'" & Environment.NewLine & "Details: " & ex.Message & Environment.NewLine & "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each setting is applied only when its column exists and the cell is not DBNull, so absent
    ''' settings keep their current values. Parse errors reach the caller here, unlike in
    ''' readDefaultValue, and no flotoolsReport column is read.
    ''' </summary>
    Public Overridable Sub readDefaultValue_Settings(ByVal row As DataRow)
        If row.Table.Columns.Contains("displayOrder") Then
            If row.Item("displayOrder") IsNot System.DBNull.Value Then
                Me.DisplayOrder = Integer.Parse(row.Item("displayOrder"))
            End If
        End If
        If row.Table.Columns.Contains("displayName") Then
            If row.Item("displayName") IsNot System.DBNull.Value Then
                Me.DisplayName = row.Item("displayName")
            End If
        End If

        If row.Table.Columns.Contains("isVisible") Then
            If row.Item("isVisible") IsNot System.DBNull.Value Then
                Me.IsVisible = Boolean.Parse(row.Item("isVisible"))
            End If
        End If

        If row.Table.Columns.Contains("isOutput") Then
            If row.Item("isOutput") IsNot System.DBNull.Value Then
                Me.IsOutput = Boolean.Parse(row.Item("isOutput"))
            End If
        End If

        If row.Table.Columns.Contains("enabled") Then
            If row.Item("enabled") IsNot System.DBNull.Value Then
                Me.IsEnabled = Boolean.Parse(row.Item("enabled"))
            End If
        End If

        If row.Table.Columns.Contains("isParametric") Then
            If row.Item("isParametric") IsNot System.DBNull.Value Then
                Me.IsParametric = Boolean.Parse(row.Item("isParametric"))
            End If
        End If

        If row.Table.Columns.Contains("showInTable") Then
            If row.Item("showInTable") IsNot System.DBNull.Value Then
                ' The cell text is lowercased before Enum.Parse, which is case-sensitive by
                ' default, so it must match lowercase member names such as [true].
                Me.ShowInTable = [Enum].Parse(GetType(AbstractModel.ShowInTableOptions), row.Item("showInTable").ToLower())
            End If
        End If

        If row.Table.Columns.Contains("saveResult") Then
            If row.Item("saveResult") IsNot System.DBNull.Value Then
                Me.SaveResult = Boolean.Parse(row.Item("saveResult"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each attribute overrides its property only when present; missing attributes leave the
    ''' current values. Boolean.Parse accepts "true" or "false" in any case and throws on anything
    ''' else. isOverwriting is not read in the base; subclasses use it to decide whether to replace
    ''' their values.
    ''' </summary>
    Public Overridable Sub readParamAttributes(ByVal isOverwriting As Boolean)
        If mXMLNode Is Nothing Then
            ' Throwing here means callers must set mXMLNode first, as readDefaultValue does.
            Throw New Exception("Parameter object for '" & Me.ParamName & "' does not exist! Cannot load attributes.")
        Else
            If Not mXMLNode.Attribute("displayOrder") Is Nothing Then _
                DisplayOrder = Integer.Parse(mXMLNode.Attribute("displayOrder").Value)

            If Not mXMLNode.Attribute("displayName") Is Nothing Then _
                DisplayName = mXMLNode.Attribute("displayName").Value

            If Not mXMLNode.Attribute("isVisible") Is Nothing Then _
                IsVisible = Boolean.Parse(mXMLNode.Attribute("isVisible").Value)

            If Not mXMLNode.Attribute("flotoolsReport") Is Nothing Then _
                FlotoolsReport = Boolean.Parse(mXMLNode.Attribute("flotoolsReport").Value)

            If Not mXMLNode.Attribute("isOutput") Is Nothing Then _
                IsOutput = Boolean.Parse(mXMLNode.Attribute("isOutput").Value)

            If Not mXMLNode.Attribute("enabled") Is Nothing Then _
                IsEnabled = Boolean.Parse(mXMLNode.Attribute("enabled").Value)

            If Not mXMLNode.Attribute("isParametric") Is Nothing Then
                IsParametric = Boolean.Parse(mXMLNode.Attribute("isParametric").Value)
            End If
            If Not mXMLNode.Attribute("showInTable") Is Nothing Then
                ShowInTable = [Enum].Parse(GetType(AbstractModel.ShowInTableOptions), mXMLNode.Attribute("showInTable").Value.ToLower())
            End If

            If Not mXMLNode.Attribute("saveResult") Is Nothing Then
                SaveResult = Boolean.Parse(mXMLNode.Attribute("saveResult").Value)
            End If

        End If
    End Sub

    Private iRecursionDepth As Integer = 0
    Public Overridable Function getXPathForNode(ByVal docType As Integer) As String
        iRecursionDepth += 1
        Dim xPathToXmlElement As String = Nothing
        xPathToXmlElement = mUser.getXPathForNode(docType, mUser.getXMLId(docType)) & "//" & getTagName() & _
                  "[@name=" & "'" & Me.ParamName & "']"
        iRecursionDepth -= 1
        Return xPathToXmlElement
    End Function

    ''' <summary>
    ''' Looks the node up by the XPath from getXPathForNode and falls back to GetElementById with
    ''' the digit-stripped id from getXMLId. It logs whether the fallback found the node or both
    ''' routes failed. Returns Nothing when nothing is found or an exception is thrown, since
    ''' exceptions are traced and not rethrown.
    ''' </summary>
    Public Overridable Function getNode(ByVal doc As XmlDocument, ByVal docType As Integer) As Object
        Dim paramNode As XmlNode = Nothing
        Dim xPathToXmlElement As String = Nothing
        xPathToXmlElement = Me.getXPathForNode(docType)
        Try
            ' Before the lookup, a copy of doc is saved under the user's Documents folder in a
            ' file named by the current tick count, so each call adds a new file.
            Dim userFolder As String = Environment.GetEnvironmentVariable("USERPROFILE") & "\Documents\Multicorp-saves\"
            Dim curTime As String = Now.Ticks.ToString & "-debug-param.xml"
            If doc IsNot Nothing Then
                System.IO.Directory.CreateDirectory(userFolder)
                If System.IO.Directory.Exists(userFolder) Then
                    doc.Save(userFolder & curTime)
                End If
            End If
            ' When doc is Nothing this call throws, which lands in the Catch and leaves the result
            ' Nothing.
            paramNode = doc.SelectSingleNode(xPathToXmlElement)
            If paramNode Is Nothing Then
                paramNode = doc.GetElementById(Me.getXMLId(docType))
                If Not paramNode Is Nothing Then
                    Trace.WriteLine("Warning: Xml Node could not be retrieved from " & doc.BaseURI & Environment.NewLine & _
                                "using XPath query, used GetElementById() instead." & Environment.NewLine & _
                                "Please submit the logs to the development tean for review. Thank you!" & Environment.NewLine & _
                                "xPathToXmlElement: '" & xPathToXmlElement & "'" & " | docType: '" & docType.ToString & "'" & " | ModelName: '" & Me.mUser.ModelName & "'" & " | NodeId: '" & mParamName & "'" & Environment.NewLine & _
                                "Class.Method() Name: '" & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "()")
                Else
                    Trace.WriteLine("Warning: Xml Node could not be retrieved from " & doc.BaseURI & Environment.NewLine & _
                               "using XPath query and GetElementById(); parameter not retrieved" & Environment.NewLine & _
                               "Please submit the logs to the development tean for review. Thank you!" & Environment.NewLine & _
                               "xPathToXmlElement: '" & xPathToXmlElement & "'" & " | docType: '" & docType.ToString & "'" & " | ModelName: '" & Me.mUser.ModelName & "'" & " | NodeId: '" & mParamName & "'" & Environment.NewLine & _
                               "Class.Method() Name: '" & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & "()")
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("ERROR: Could not retrieve node!" + Environment.NewLine + _
                            "mUser.getModelType: '" & mUser.getModelType & "'" + Environment.NewLine + _
                            "mUser.ModelName: '" & mUser.ModelName & "'" + Environment.NewLine + _
                            "Me.ParamName: '" & Me.ParamName & "'" + Environment.NewLine + _
                            "Me.GetType.Name: '" & Me.GetType.Name & "'" + Environment.NewLine + _
                            "docType: '" & docType.ToString + Environment.NewLine + _
                            "xPathToXmlElement: '" & xPathToXmlElement + "'" + Environment.NewLine + _
                            "Details: " & ex.Message & Environment.NewLine & "StackTrace: " & ex.StackTrace, _
                            TraceEventType.Error.ToString)
        End Try
        Return paramNode
    End Function


    ''' <summary>
    ''' Narrows getNode's Object result to XmlElement; a Nothing result passes through unchanged.
    ''' </summary>
    Public Overridable Function getParamNode(ByVal xDoc As XmlDocument, ByVal xDocType As Integer) As XmlElement
        Dim paramNode As XmlElement = Nothing
        paramNode = getNode(xDoc, xDocType)
        Return paramNode
    End Function

    ''' <summary>
    ''' this method should populate the attributes of the parameter by 
    ''' reading the inputdoc
    ''' </summary>
    ''' <param name="inputDoc"></param>
    ''' <remarks>
    ''' Subclass particular parameters should implement this to set 
    ''' properties of particular parameter
    ''' </remarks>
    Public Sub readInputValue(ByVal inputDoc As XDocument)
        ' The input node is searched for only when none is cached, so later calls reuse
        ' mParamInputNode even if a different document is passed. When no Parameter element
        ' matches, the method returns before any attribute is read. Exceptions are traced and
        ' swallowed.
        Try
            If mParamInputNode Is Nothing Then
                Dim paramNodes = From node In inputDoc.Descendants(XName.Get("Parameter", "")) _
                           Where node.@name = mParamName And node.Parent.@name = Me.User.ModelName
                If paramNodes.FirstOrDefault IsNot Nothing Then
                    Me.mParamInputNode = paramNodes.FirstOrDefault
                Else
                    Return
                End If
            End If
            readParamInputAttributes()
        Catch ex As Exception
            Trace.WriteLine("Error when reading input attributes of " & ParamName & Environment.NewLine & ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Note: this method should only be used for reading the parameter
    ''' not setting value of the parameter for model
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub readParamInputAttributes()
        ' The base input reader only takes isVisible; subclasses read their values after calling
        ' it.
        If Not mParamInputNode.Attribute("isVisible") Is Nothing Then _
            IsVisible = Boolean.Parse(mParamInputNode.Attribute("isVisible").Value)
    End Sub

    ''' <summary>
    ''' Resets the flags to those of an editable input that has no result, is not parametric and is
    ''' shown in tables; display order, display name and visibility are left as they are.
    ''' </summary>
    Public Overridable Sub populateAttributeManual()
        Me.HasResult = False
        Me.IsOutput = False
        IsEnabled = True
        IsParametric = False
        ShowInTable = AbstractModel.ShowInTableOptions.[true]
    End Sub

    ''' <summary>
    ''' this mehtod should create an xElement for the parameter
    ''' </summary>
    ''' <remarks>
    ''' The xElement will not be added to any document by this method
    ''' should not complete the xelement description for each parameter,
    '''Only the name should be complete; particular description of value
    '''will be done by children class
    ''' </remarks>
    Public Function createXElement() As XElement
        ' Attributes are collected in the shared list, copied into the new element and then
        ' cleared so the next call does not repeat them; the element is not attached to any
        ' document.
        createParameterAttributes()
        Dim paramNode As XElement = New XElement(XName.Get(getParameNodeName()), paramAttributes.ToArray())
        paramAttributes.Clear()
        Return paramNode
    End Function

    Public Overridable Function getParameNodeName() As String
        Return XmlAttrName.xml_tagName_parameter
    End Function

    ''' <summary>
    ''' The list is created here on first use, so overrides must call the base before adding to
    ''' paramAttributes. className holds ToString(), which by default is the full type name.
    ''' hasResult is written only when true, so a false value shows as the attribute's absence.
    ''' </summary>
    Public Overridable Sub createParameterAttributes()
        If paramAttributes Is Nothing Then
            paramAttributes = New List(Of XAttribute)
        End If

        paramAttributes.Add(New XAttribute("className", ToString()))
        paramAttributes.Add(New XAttribute("name", Me.ParamName))
        If HasResult Then
            paramAttributes.Add(New XAttribute("hasResult", HasResult.ToString()))
        End If
    End Sub

    ''' <summary>
    ''' No-op hook for subclasses.
    ''' </summary>
    Public Overridable Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
    End Sub

    ''' <summary>
    ''' No-op hook for subclasses.
    ''' </summary>
    Public Overridable Sub writeValue_Setting()
    End Sub

#Region "ValueList (listeners)"

    Public Overridable Sub clearListener()
        If mValueChangeListeners IsNot Nothing Then mValueChangeListeners.Clear()
    End Sub

    ''' <summary>
    ''' the intended notification is for this parameter to calculate
    ''' and broadcast the result from calculation to other associated parameters
    ''' </summary>
    Public Overridable Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        ' Only ParameterValueChangeListener entries are called, each with this parameter; msg is
        ' ignored and other listener kinds in the list are skipped.
        If mValueChangeListeners IsNot Nothing Then
            For Each vl As IListener In mValueChangeListeners
                If TypeOf (vl) Is ParameterValueChangeListener Then
                    Dim vcl As ParameterValueChangeListener = vl
                    vcl.onParamValueChanged(Me)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' the intended notification is to update the GUI object to 
    ''' show the right GUI widget if available; the default 
    ''' widget on GUI for each parameter is a One-Line TextBox
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub notifyParamTypeChangeListeners()
        ' Picks the type-change listeners from the shared list and calls setAsOutput or setAsInput
        ' on them, depending on IsOutput at the moment of the call.
        If mValueChangeListeners IsNot Nothing Then
            If Me.IsOutput Then
                For Each vl As IListener In mValueChangeListeners
                    If TypeOf (vl) Is ParameterTypeChangeListener Then
                        CType(vl, ParameterTypeChangeListener).setAsOutput()
                    End If
                Next
            Else
                For Each vl As IListener In mValueChangeListeners
                    If TypeOf (vl) Is ParameterTypeChangeListener Then CType(vl, ParameterTypeChangeListener).setAsInput()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes isUserInput to each ParamInputListener in the shared list.
    ''' </summary>
    Public Overridable Sub notifyParamInputStateListeners(ByVal isUserInput As Boolean)
        If mValueChangeListeners IsNot Nothing Then
            For Each vl As IListener In mValueChangeListeners
                If TypeOf (vl) Is ParamInputListener Then
                    CType(vl, ParamInputListener).onGetUserInput(isUserInput)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The list is created lazily and a listener already present is not added again, so each one
    ''' gets a single call per notification.
    ''' </summary>
    Public Overridable Sub registerListener(ByVal vl As IListener) Implements INotifier.registerListener
        If mValueChangeListeners Is Nothing Then
            mValueChangeListeners = New List(Of IListener)
        End If
        If Not mValueChangeListeners.Contains(vl) Then mValueChangeListeners.Add(vl)
    End Sub

    ''' <summary>
    ''' Removing a listener that was never registered, or removing before the list exists, does
    ''' nothing.
    ''' </summary>
    Public Overridable Sub removeListener(ByVal vl As IListener) Implements INotifier.removeListener
        If mValueChangeListeners IsNot Nothing Then
            mValueChangeListeners.Remove(vl)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Used for certain parameters that need to be displayed as formatted numbers
    ''' </summary>
    ''' <returns>
    ''' Returns the value of the parameter in double-precision float format
    ''' </returns>
    ''' <remarks>
    ''' Used for parameters which require formatting on output files
    ''' </remarks>
    Public Overridable Function getDoubleValue() As Double
        ' The base value accessors return 0 or Nothing; subclasses that hold a value override
        ' them.
        Return 0
    End Function

    Public Overridable Function getModelValue(ByRef un As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
        Return 0
    End Function

    ''' <summary>
    ''' Sets mHasResult directly from the argument and then informs type-change listeners;
    ''' setAsInput leaves mHasResult unchanged.
    ''' </summary>
    Public Overridable Sub setAsOutput(ByVal hasResult As Boolean)
        IsOutput = True
        mHasResult = hasResult
        Me.notifyParamTypeChangeListeners()
    End Sub

    Public Overridable Sub setAsInput()
        IsOutput = False
        Me.notifyParamTypeChangeListeners()
    End Sub

    ''' <summary>
    ''' Only a numeric Parameter follows another parameter; the base class keeps no link.
    ''' </summary>
    Public Overridable Sub setDependingParam(ByVal name As String)
    End Sub

    ''' <summary>
    ''' No-op in the base; calculate and checkLimit are there for overrides.
    ''' </summary>
    Public Overridable Sub setValue(ByVal v As Object, Optional ByVal calculate As Boolean = True, Optional ByVal checkLimit As Boolean = True)
    End Sub

    ''' <summary>
    ''' Same effect as the User setter.
    ''' </summary>
    Public Sub setModel(ByRef model As AbstractModel)
        Me.mUser = model
    End Sub

    ''' <summary>
    ''' Used for certain parameters that need to be displayed as an Integer
    ''' </summary>
    ''' <returns>
    ''' Return the value of the parameter in Integer format
    ''' </returns>
    ''' <remarks>
    ''' Used for parameters which require formatting on output files
    ''' </remarks>
    Public Overridable Function getIntegerValue() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Used for parameters that need to be displayed as-is.
    ''' </summary>
    ''' <returns>
    ''' Returns the value of the parameter in String format
    ''' </returns>
    ''' <remarks>
    ''' Should be used in output files where no formatting is needed
    ''' </remarks>
    Public Overridable Function getStringValue() As String
        Return Nothing
    End Function


    Public Overridable Function getValue() As Object
        Return Nothing
    End Function

    Public Overridable Function getXMLId(ByVal docType As Integer) As String
        ' Removes every decimal digit from ParamName, so "stage12Temp" becomes "stageTemp" and
        ' numbered instances share one id; getNode uses it for the GetElementById fallback.
        Dim s As String = ParamName.Replace("0", "").Replace("1", "").Replace("2", "").Replace("3", "").Replace("4", "").Replace("5", "").Replace("6", "").Replace("7", "").Replace("8", "").Replace("9", "")
        Return s
    End Function

    Public Sub removeContent(ByVal xDoc As XmlDocument, ByVal xDocPath As String, ByVal parent As XmlElement)
    End Sub

    Public Overridable Sub writeTxtCaseFile(ByVal fileWrite As StreamWriter)
        ' Writes the name as a "#" line; overrides can add value lines after it.
        fileWrite.WriteLine("#" & ParamName)
    End Sub

    Public Overridable Function toCaseFileString() As String
        ' Text used for parameters that carry no value.
        Return "no value given"
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Reports every pair of parameters as equal.
        Return 0
    End Function

    Public Overridable Function toCommentsString() As String
        Return ParamName
    End Function

    ''' <summary>
    ''' text and location are ignored in the base; only the name is returned.
    ''' </summary>
    Public Overridable Function toCommentsString(ByVal text As String, ByVal location As TextLocation) As String
        Return ParamName
    End Function

    ''' <summary>
    ''' With ParamName "flow" and a unit whose ToString gives "kg/s", the result is "flow / (kg/s)".
    ''' </summary>
    Public Overridable Function toCommentsString(ByRef u As Unit) As String
        Return ParamName & " / (" & u.ToString & ")"
    End Function

    ''' <summary>
    ''' prefix, infix and suffix are ignored in the base.
    ''' </summary>
    Public Overridable Function toCommentsString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
        Return ParamName
    End Function

    ''Created for the purposes of graph generation in SAVE.
    Public Overridable Function toGraphString() As String
        ' Graph labels delegate to the comment strings, so overriding toCommentsString also
        ' changes graph labels unless toGraphString is overridden too.
        Return toCommentsString()
    End Function

    Public Overridable Function toGraphString(ByVal text As String, ByVal location As TextLocation) As String
        Return toCommentsString(text, location)
    End Function

    Public Overridable Function toGraphString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
        Return toCommentsString(prefix, infix, suffix)
    End Function
End Class
End Namespace
