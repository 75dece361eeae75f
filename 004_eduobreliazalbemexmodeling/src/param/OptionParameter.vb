Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Reflection
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports System.Windows.Forms
Imports System.IO
Imports System.Diagnostics

Namespace param
    ''' <summary> A specialized parameter that restrains the user's input to a set of options.
    ''' For example, instead of entering a text to Units Parameter, the user must choose
    ''' from a set of options (English, Chinese, Metric, or Random). </summary>
    <Serializable>
    Public Class OptionParameter
        Inherits AbstractParameter
        Implements OptionChangeListener
#Region "Members"
        ''' <summary>
        ''' These are the allowed choices. mCurrentIndex indexes into this array.
        ''' </summary>
        Private mOptions() As String
        Private mCurrentIndex As Integer

        Private mToolTips As String = ""

#End Region

#Region "Constructors"
#Region "Classical Constructors"

        ''' <summary> Use this constructor in Model implementation first, then after you 
        ''' have set the allowable options with .setOptions() and default option 
        ''' with .setOption(). </summary>
        Public Sub New(ByRef user As AbstractModel,
                       ByVal name As String)
            MyBase.New(user, name)
        End Sub

        ''' <summary> Use this constructor in Model implementation. If there is no 
        ''' default option, pass the first option as the default. </summary>
        Public Sub New(ByVal user As AbstractModel,
                       ByVal name As String,
                       ByVal options() As String)
            Me.New(user, name)
            setOptions(options)
        End Sub

        ''' <summary> Use this constructor in Model implementation. The name is 
        ''' same as the variable. For example, "Units = New OptionParameter(Me, {...})". 
        ''' </summary>
        Public Sub New(ByVal user As AbstractModel,
                       ByVal options() As String)
            ' The fixed name "Options" is used whenever no name is passed.
            Me.New(user, "Options", options)
        End Sub

#End Region
#End Region

#Region "Methods"

        ''' <summary> Return a selected option as String </summary>
        Public Function getOptionText() As String
            Return mOptions(mCurrentIndex)
        End Function

        ''' <summary> Return an integer index of the current selected option </summary>
        Public Function getOptionIndex() As Integer
            Return mCurrentIndex
        End Function

        ''' <summary> Return a list of options as an array of Strings </summary>
        Public Function getOptions() As String()
            Return mOptions
        End Function

        ''' <summary> Set an option using the integer index of the chosen option </summary>
        Public Sub setOption(ByVal opt As Integer)
            mCurrentIndex = opt
        End Sub

        ''' <summary> An option listening to another one goes back to its first option
        ''' ("[Select]") when that one changes, as the simulation type does for the engine. </summary>
        Public Sub onOptionChange(ByVal msgID As String, ByVal index As Integer) Implements OptionChangeListener.onOptionChange
            setOption(0)
        End Sub

        ''' <summary> Set up a list of options using an array of Strings </summary>
        Public Sub setOptions(ByVal opts() As String)
            mOptions = opts
        End Sub

        ''' <summary> The chosen option index.  Use CType() when using this 
        ''' function to cast to the proper type. </summary>
        Public Property CurrentOption As Integer
            Get
                Return mCurrentIndex
            End Get
            Set(ByVal value As Integer)
                mCurrentIndex = value
            End Set
        End Property

        ''' <summary> Force default tooltip reading to denote the options in the tooltips </summary>
        Public Property OptionParamToolTips As String
            Get
                Return mToolTips
            End Get
            Set(value As String)
                mToolTips = value
            End Set
        End Property

        Public Event optionChanged(ByVal optIndx As Integer, ByVal optTxt As String)

        ''' <summary> This event is meant to be attached to the .SelectedIndexChanged() event of
        ''' an editor combobox. The event reading is passed in as the 'sender'. Returns a boolean
        ''' for success or failure (if options were not consistent). </summary>
        Public Function onOptionChanged(ByVal sender As Object,
                                        ByVal e As EventArgs) As Boolean

            Dim tbb As ComboBox = TryCast(sender, ComboBox)

            ' The combo position is stored directly as the option index, so the combo's items must
            ' be listed in the same order as mOptions.
            Dim newindex As Integer = tbb.SelectedIndex
            If newindex < 0 Then Return False
            Dim oldindex As Integer = mCurrentIndex

            If mCurrentIndex <> newindex Then

                ' The consistency check takes no argument, so the candidate index is written
                ' first. It is restored to oldindex if the check or the recalculation fails.
                mCurrentIndex = newindex
                If Not mUser.areOptionsConsistent Then
                    Trace.WriteLine("WARNING: Chosen option " & mOptions(mCurrentIndex) &
                                    " is not compatible with other values in " &
                                    mUser.ModelName, TraceEventType.Warning.ToString)
                    mCurrentIndex = oldindex
                    Return False
                End If

                ' A failed recalculation reverts the index before the modified flag is set or any
                ' listener is told. On a False return nothing outside this parameter has changed.
                Try
                    mUser.autoCalculate()
                Catch ex As Exception
                    Trace.WriteLine("ERROR: Failed to change option to """ &
                                    mOptions(mCurrentIndex) & """ reverting back to """ &
                                    mOptions(oldindex) & """ because " & ex.Message,
                                    TraceEventType.Error.ToString)
                    mCurrentIndex = oldindex
                    Return False
                End Try

                mUser.setModified(True)
                ' The event carries the combo's own item text rather than mOptions text. The two
                ' only agree while the combo lists mOptions in order.
                RaiseEvent optionChanged(newindex, tbb.SelectedItem.ToString)
                notifyListeners("")
                Return True

            End If

            ' Picking the option that is already chosen also returns False, but it is not a
            ' failure and nothing is logged.
            Return False
        End Function

        Public Overrides Sub readParamInputAttributes()

            MyBase.readParamInputAttributes()

            Dim tempIndex As Integer = mCurrentIndex

            mCurrentIndex = Int32.Parse(mParamInputNode.Attribute("currentSelection").Value)

            ' A negative index or one at or past the end of the options is rejected. For example,
            ' with 3 options a stored value of 3 keeps the previous index.
            If mCurrentIndex < 0 OrElse mCurrentIndex >= getOptions.Length Then mCurrentIndex = tempIndex

        End Sub

        Public Overrides Sub readParamAttributes(ByVal isOverwriting As Boolean)

            MyBase.readParamAttributes(isOverwriting)

            ' Read out current option in inputs folder
            If isOverwriting And
               mXMLNode.Attribute("defaultSelection") IsNot Nothing Then
                mCurrentIndex = Int32.Parse(mXMLNode.Attribute("defaultSelection").Value)
            End If

            ' Read out all possible Options
            Dim optionsField As FieldInfo =
                System.Type.GetType(NameList.getAssemblyName).GetField(mXMLNode.Attribute("options").Value)
            mOptions = optionsField.GetValue(Nothing)

            If mXMLNode.Attribute("toolTips") IsNot Nothing Then
                ' Tooltips in XML store line breaks as NameList.XML_NEW_LINE_CHAR. They are turned
                ' back into real line breaks here.
                mToolTips = mXMLNode.Attribute(
                            "toolTips").Value.Replace(
                            NameList.XML_NEW_LINE_CHAR, vbNewLine)
            End If

        End Sub

        Public Overrides Sub readDefaultValue_Settings(ByVal row As DataRow)

            MyBase.readDefaultValue_Settings(row)

            ' Read out current option in settings folder
            If row.Table.Columns.Contains("currentSelection") Then
                If row.Item("currentSelection") IsNot DBNull.Value Then
                    mCurrentIndex = Int32.Parse(row.Item("currentSelection"))
                End If
            End If

            ' Read out all possible Options
            If row.Table.Columns.Contains("options") Then
                If row.Item("options") IsNot DBNull.Value Then
                    Dim optionsField As FieldInfo =
                        System.Type.GetType(NameList.getAssemblyName).GetField(row.Item("options"))
                    mOptions = optionsField.GetValue(Nothing)
                End If
            End If

            If row.Table.Columns.Contains("toolTips") Then
                If row.Item("toolTips") IsNot DBNull.Value Then
                    ' Settings tooltips are taken as stored, without the newline replacement done
                    ' for XML.
                    mToolTips = row.Item("toolTips")
                End If
            End If

        End Sub

        ''' <summary> Assuming SettingsManager has been initialized (SettingsManager.setup()),
        ''' this method writes the current option of this parameter into the settings
        ''' data. </summary>
        Public Overrides Sub writeValue_Setting()

            Dim r As EnumerableRowCollection(Of DataRow)

            r = From p In DataController.settingsManager.Data.Tables("Parameter") Where
                    p.Field(Of String)("name") = mParamName

            If r IsNot Nothing Then
                ' Only the first row whose name matches is written. If there is no such row or no
                ' currentSelection column, the settings are left as they are.
                Dim s As DataRow = r.FirstOrDefault
                If s IsNot Nothing Then

                    ' Write current option to settings folder
                    If s.Table.Columns.Contains("currentSelection") Then
                        s.Item("currentSelection") = mCurrentIndex
                    End If

                End If
            End If
        End Sub
        ''' <summary> Adds multiple XElements of currently chosen item (currentSelection), 
        ''' applying where child sample parameters will search for the corresponding parent. </summary>
        Public Overrides Sub createParameterAttributes()
            MyBase.createParameterAttributes()
            ' This is the attribute that readParamInputAttributes parses back, so it must stay a
            ' plain integer string.
            paramAttributes.Add(New XAttribute("currentSelection", mCurrentIndex.ToString))
        End Sub

        ''' <summary> Post XElement calling in XLinq interpreter base.model.readXmlInputToParam() 
        ''' (and settings method analog), additional data is read from the XML into the parameter. </summary>
        Public Overrides Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)

            If xDoc Is Nothing Then
                Trace.WriteLine("XML doc is empty! Exiting modifyContent() in " & Me.GetType.FullName)
                Exit Sub
            End If

            ' Locking on the document serializes edits from parameters that share the same
            ' XDocument.
            SyncLock xDoc

                Try
                    If mXMLNode Is Nothing Then
                        Trace.WriteLine("Warning: Xml Node was nothing, exiting." & vbCrLf &
                                        "ModelName: '" & mUser.ModelName & "' | NodeId: '" & Me.ParamName & "'" & vbCrLf &
                                        "Class.Method() Name: '" & MethodInfo.GetCurrentMethod().DeclaringType.Name & "." &
                                        MethodInfo.GetCurrentMethod().Name & "()")
                        Exit Sub
                    End If
                Catch ex As Exception
                    Trace.WriteLine("Error occurs when retrieving parameter '" & Me.ParamName & "'." & vbCrLf &
                                    "Details: " & ex.Message & vbCrLf &
                                    "StackTrace: " & ex.StackTrace)
                End Try

                ' If the node has no currentSelection attribute, the call throws. The exception is
                ' caught and traced, so the file keeps its old value.
                If mXMLNode IsNot Nothing Then
                    Try
                        mXMLNode.Attribute("currentSelection").SetValue(mCurrentIndex.ToString)
                    Catch ex As Exception
                        Trace.WriteLine("Error occurs when modifying parameter '" & Me.ParamName & "'." & vbCrLf &
                                        "Details: " & ex.Message & vbCrLf &
                                        "StackTrace: " & ex.StackTrace)
                    End Try
                End If

            End SyncLock

        End Sub

        ''' <summary> For options, the notification includes a call to update the frequently used 
        ''' boolean tests</summary>
        Public Overrides Sub notifyListeners(ByVal msg As String)
            ' The base is always called with an empty message, whatever msg was passed.
            MyBase.notifyListeners("")

            If mValueChangeListeners Is Nothing Then Exit Sub

            For Each listener As IListener In mValueChangeListeners
                ' Only OptionChangeListener instances get the parameter name and new index. Other
                ' listeners are handled by the base call alone.
                If TypeOf listener Is OptionChangeListener Then
                    CType(listener, OptionChangeListener).onOptionChange(ParamName, mCurrentIndex)
                End If
            Next

        End Sub

        Public Overrides Sub setValue(ByVal v As Object,
                                      Optional ByVal calculate As Boolean = True,
                                      Optional ByVal checkLimit As Boolean = True)

            ' The value is converted with CInt and acts only on a real change. With calculate
            ' False the recalculation is skipped, but the model is still marked modified and
            ' listeners are still told.
            If Not mCurrentIndex = CInt(v) Then
                mCurrentIndex = CInt(v)
                mUser.setModified(True)
                If calculate Then mUser.autoCalculate()
                notifyListeners("")
            End If

        End Sub

        ''' <summary> Returns the current option index as an Object that 
        ''' can typically be cast with CINT(). For options, try using .getOptionIndex 
        ''' and .getOptionText instead.</summary>
        Public Overrides Function getValue() As Object
            Return getIntegerValue()
        End Function

        ''' <summary> Returns the current option index as an Integer. 
        ''' Try using .getOptionIndex() instead.</summary>
        Public Overrides Function getIntegerValue() As Integer
            Return mCurrentIndex
        End Function

        ''' <summary> Returns the selected option as a string. For options, 
        ''' try using .getOptionindex() or .GetOptionText() instead.</summary>
        Public Overrides Function getStringValue() As String
            ' The current index must lie within mOptions, or the array access throws.
            Return mOptions(mCurrentIndex)
        End Function

        Public Overrides Sub writeTxtCaseFile(ByVal fileWrite As StreamWriter)

            MyBase.writeTxtCaseFile(fileWrite)
            ' The index, not the option text, goes into the case file, so reading it back depends
            ' on the option order.
            fileWrite.WriteLine(mCurrentIndex.ToString)

        End Sub

        Public Overrides Function toCaseFileString() As String
            Return mCurrentIndex.ToString
        End Function

        Public Overrides Sub writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet,
                                          ByVal row As Integer,
                                          ByVal column As Integer)
            ' The parameter name goes in the given column and the chosen option text in the next
            ' one.
            sheet.Cells(row, column).value = mParamName
            sheet.Cells(row, column + 1).value = getOptionText()
        End Sub

        Public Sub cloneProperties(ByVal p As OptionParameter)
            p.mCurrentIndex = getOptionIndex()
            ' The array reference is assigned, so clone and source share one options array.
            p.mOptions = mOptions
            p.DisplayOrder = DisplayOrder
            ' The input node is shared as well. Both objects then read from the same XML element.
            p.mParamInputNode = Me.mParamInputNode
            p.mToolTips = mToolTips
        End Sub

        Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
            Dim p As OptionParameter = New OptionParameter(user, mParamName, mOptions)
            p.mDisplayName = mDisplayName
            p.mVisible = mVisible
            p.mIsOutput = mIsOutput
            p.mHasResult = mHasResult
            p.mEnabled = mEnabled
            p.mIsParametric = mIsParametric
            p.sFlag = sFlag
            p.mHasUseInput = mHasUseInput
            ' The clone keeps a reference back to the parameter it was made from.
            p.mCloneSample = Me
            p.mShowInTable = mShowInTable
            cloneProperties(p)
            Return p
        End Function
#End Region

    End Class
End Namespace
