' Parameter holding a Windows Forms CheckState, read from and written to XML through an isChecked
' attribute that is "true" when checked. Reading the default document replaces the state only when
' overwriting, while reading the input document always sets it. setValue changes the state, marks
' the model modified, optionally recalculates and notifies value listeners. Clone copies the base
' flags and, through cloneProperties, the display order and tool tips.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Xml.Linq
Imports System.Windows.Forms

Namespace param
<Serializable()> _
Public Class CheckBoxParameter
    Inherits AbstractParameter

    Private mCheckState As CheckState
    Public Property CheckStates As CheckState
        Get
            Return mCheckState
        End Get
        Set(value As CheckState)
            mCheckState = value
        End Set
    End Property

    Private mToolTips As String = [String].Empty
    Public Property CheckBoxToolTips As String
        Get
            Return mToolTips
        End Get
        Set(value As String)
            mToolTips = value
        End Set
    End Property

    Public Event optionChanged(ByVal optIndx As Integer, ByVal optTxt As String)

    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor and then sets the initial state.
    ''' </summary>
    Public Sub New(ByVal user As AbstractModel, ByVal name As String, ByVal check As CheckState)
        Me.New(user, name)
        CheckStates = check
    End Sub

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        ' The comparison is exact and case-sensitive: "true" checks the box and any other text,
        ' including "True", unchecks it. The input node is expected to carry isChecked.
        If mParamInputNode.Attribute("isChecked").Value = "true" Then
            Me.CheckStates = System.Windows.Forms.CheckState.Checked
        Else
            Me.CheckStates = System.Windows.Forms.CheckState.Unchecked
        End If
    End Sub

    Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        ' The check state is replaced only when overwriting and the attribute is present; tool
        ' tips are read in either case, with the XML newline marker turned into CRLF.
        If isOverwriting And Not Me.mXMLNode.Attribute("isChecked") Is Nothing Then
            If Me.mXMLNode.Attribute("isChecked").Value = "true" Then
                Me.CheckStates = System.Windows.Forms.CheckState.Checked
            Else
                Me.CheckStates = System.Windows.Forms.CheckState.Unchecked
            End If
        End If

        If Not Me.mXMLNode.Attribute("toolTips") Is Nothing Then
            Me.mToolTips = Me.mXMLNode.Attribute("toolTips").Value.Replace(NameList.XML_NEW_LINE_CHAR, vbCrLf)
        End If
    End Sub

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        ' Only Checked writes "true"; both Unchecked and Indeterminate write "false".
        paramAttributes.Add(New XAttribute("isChecked", If(CheckStates = CheckState.Checked, "true", "false")))
    End Sub

    Public Overrides Sub notifyListeners(ByVal msg As String)
        ' The base call sends the value-change notifications; the msg passed in is not used.
        MyBase.notifyListeners("")
        If mValueChangeListeners IsNot Nothing Then
            For Each vl As IListener In mValueChangeListeners
                If TypeOf (vl) Is OptionChangeListener Then

                End If
            Next
        End If
    End Sub

    Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkLimit As Boolean = True)
        ' v is converted with CInt and compared with the enum's integer value (0 Unchecked, 1
        ' Checked, 2 Indeterminate). Passing the current state returns without marking the model
        ' or notifying anyone, and mUser must be set.
        If CheckStates = CInt(v) Then
            Exit Sub
        Else
            CheckStates = CInt(v)
            mUser.setModified(True)
            If calculate Then mUser.autoCalculate()
            Me.notifyListeners("")
        End If
    End Sub

    Public Overrides Function getValue() As Object
        Return Me.CheckStates
    End Function

    Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)

        ' The name goes in the given cell and the state name, such as "Checked", in the next
        ' column.
        sheet.Cells(row, column).value = mParamName
        sheet.Cells(row, column + 1).value = Me.CheckStates.ToString

    End Sub


    Public Sub cloneProperties(ByVal p As CheckBoxParameter)
        p.DisplayOrder = Me.DisplayOrder
        p.mToolTips = Me.mToolTips
    End Sub

    ''' <summary>
    ''' Copies the base flags field by field and makes this object the clone's CloneSample. The
    ''' check state is not copied, so the clone starts from the enum default, Unchecked.
    ''' </summary>
    Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        Dim p As CheckBoxParameter = New CheckBoxParameter(user, Me.mParamName)
        p.mDisplayName = mDisplayName
        p.mVisible = mVisible
        p.mIsOutput = mIsOutput
        p.mHasResult = mHasResult
        p.mEnabled = mEnabled
        p.mIsParametric = mIsParametric
        p.sFlag = sFlag
        p.mHasUseInput = mHasUseInput
        p.mCloneSample = Me
        p.mShowInTable = mShowInTable
        cloneProperties(p)
        Return p
    End Function
End Class
End Namespace
