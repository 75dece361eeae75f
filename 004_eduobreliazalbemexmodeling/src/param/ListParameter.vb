Imports Microsoft.Office.Interop
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace param

''' <summary>
''' A list of named options, each selected and enabled on its own (e.g. the output options). Its
''' value is the options that are selected and enabled, in list order, joined by commas.
''' </summary>
<Serializable()>
Public Class ListParameter
    Inherits AbstractParameter

    Protected mItems As New List(Of String)
    Protected mSelected As New List(Of String)
    Protected mDisabled As New List(Of String)

    Public Sub New(ByVal user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    Public Sub LoadRange(ByVal items As String())
        mItems = New List(Of String)(items)
    End Sub

    Public Function getItems() As String()
        Return mItems.ToArray()
    End Function

    ''' <summary>
    ''' Throws for a name that is not in the list.
    ''' </summary>
    Public Sub Selected(ByVal name As String, ByVal isSelected As Boolean)
        If Not mItems.Contains(name) Then Throw New ArgumentException("'" & name & "' is not an option of " & ParamName)
        mSelected.Remove(name)
        If isSelected Then mSelected.Add(name)
        If mUser IsNot Nothing Then mUser.setModified(True)
        notifyListeners("")
    End Sub

    Public Sub Enabled(ByVal name As String, ByVal isEnabled As Boolean)
        mDisabled.Remove(name)
        If Not isEnabled Then mDisabled.Add(name)
    End Sub

    Private Function getSelection() As List(Of String)
        Return mItems.FindAll(Function(s) mSelected.Contains(s) AndAlso Not mDisabled.Contains(s))
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return getSelection().Count
        End Get
    End Property

    Public Overrides Function getStringValue() As String
        Return String.Join(",", getSelection())
    End Function

    Public Overrides Function getValue() As Object
        Return getStringValue()
    End Function

    ''' <summary>
    ''' The selection is saved as currentValue and read back from the input file.
    ''' </summary>
    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        paramAttributes.Add(New XAttribute("currentValue", String.Join(",", mSelected)))
    End Sub

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        If mParamInputNode.Attribute("currentValue") IsNot Nothing Then _
            mSelected = mParamInputNode.@currentValue.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Sub

    Public Overrides Sub writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer)
        sheet.Cells(row, column).value = ParamName
        sheet.Cells(row, column + 1).value = getStringValue()
    End Sub

    Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        Dim p As ListParameter = MemberwiseClone()
        p.mUser = user
        p.mCloneSample = Me
        p.mValueChangeListeners = Nothing
        p.mItems = New List(Of String)(mItems)
        p.mSelected = New List(Of String)(mSelected)
        p.mDisabled = New List(Of String)(mDisabled)
        Return p
    End Function
End Class

End Namespace
