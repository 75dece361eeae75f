' A parameter holding one string value in mParamValue, plus optional tooltip text. The value comes
' in from the parameter XML, the input node or a settings DataRow, and changes through setValue.
' It goes out through the currentValue XML attribute, the settings table, text case files, Excel
' cells and clones. Each change setValue accepts is sent to listeners, and for inputs it also
' marks the owning model as modified.
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.GUI.Stage

Namespace param

<Serializable()>
Public Class StringParameter
    Inherits AbstractParameter

    ''' <summary>
    ''' Starts empty, so getStringValue returns "" rather than Nothing until a value is read or set.
    ''' </summary>
    Protected mParamValue As String = ""
    Private mToolTips As String = ""
    Public Property StringParamToolTips As String
        Get
            Return mToolTips
        End Get
        Set(sToolTips As String)
            mToolTips = sToolTips
        End Set
    End Property

    Public Sub New(ByVal user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    Public Overrides Function getStringValue() As String
        Return mParamValue
    End Function

    ''' <summary>
    ''' Output parameters take every value, even an unchanged one, and are marked HasResult. Inputs
    ''' change only when the new text differs, and then the owner's modified flag is set when there
    ''' is an owner. calculate and checkLimit have no effect here.
    ''' </summary>
    Public Overrides Sub setValue(ByVal v As Object, Optional ByVal calculate As Boolean = True, Optional ByVal checkLimit As Boolean = True)
        If Me.IsOutput Then
            mParamValue = v
            Me.notifyListeners("")
            If Me.IsOutput Then
                Me.HasResult = True
            End If
        Else
            ' The comparison is on ToString, so passing the number 5 when "5" is stored counts as
            ' no change. A Nothing value raises NullReferenceException here.
            If Not v.ToString = mParamValue Then
                mParamValue = v
                If mUser IsNot Nothing Then
                    mUser.setModified(True)
                End If
                Me.notifyListeners("")
            End If
        End If
    End Sub

    Public Overrides Function getValue() As Object
        Return Me.getStringValue()
    End Function

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        ' A missing currentValue attribute makes .Value throw NullReferenceException.
        mParamValue = mParamInputNode.Attribute("currentValue").Value
    End Sub

    Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        ' Only an overwriting read resets the value to defaultValue; otherwise the current value
        ' survives. In the tooltip text, NameList.XML_NEW_LINE_CHAR markers become real line
        ' breaks.
        If isOverwriting Then
            mParamValue = mXMLNode.Attribute("defaultValue").Value
        End If
        If mXMLNode.Attribute("toolTips") IsNot Nothing Then
            mToolTips = mXMLNode.Attribute("toolTips").Value.Replace(NameList.XML_NEW_LINE_CHAR, vbCrLf)
        End If
    End Sub

    Public Overrides Sub readDefaultValue_Settings(row As DataRow)
        MyBase.readDefaultValue_Settings(row)
        If row.Table.Columns.Contains("defaultValue") Then
            If Not row("defaultValue") Is DBNull.Value Then mParamValue = CStr(row("defaultValue"))
        End If

        ' currentValue is read after defaultValue, so it wins: defaultValue "A" with currentValue
        ' "B" gives "B", and with currentValue DBNull gives "A". A missing column leaves the
        ' earlier value untouched.
        If row.Table.Columns.Contains("currentValue") Then
            If Not row("currentValue") Is DBNull.Value Then mParamValue = CStr(row("currentValue"))
        End If

        If row.Table.Columns.Contains("toolTips") Then
            If Not row("toolTips") Is DBNull.Value Then mToolTips = CStr(row("toolTips"))
        End If

    End Sub

    Public Overrides Sub writeValue_Setting()
        Dim EabsWeldingMetalGroup = From p In DataController.settingsManager.Data.Tables("Parameter") _
                                   Where p.Field(Of String)("name") = mParamName _
                                   Select p
        If EabsWeldingMetalGroup IsNot Nothing Then
            ' Rows are matched on the name column. With no match nothing is written, and with
            ' several matches only the first is updated.
            Dim tmpParamWeldingMetal As DataRow = EabsWeldingMetalGroup.FirstOrDefault()
            If tmpParamWeldingMetal IsNot Nothing Then
                If tmpParamWeldingMetal.Table.Columns.Contains("currentValue") Then tmpParamWeldingMetal.Item("currentValue") = mParamValue
            End If
        End If
    End Sub

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        Me.paramAttributes.Add(New XAttribute("currentValue", mParamValue))
    End Sub

    ''' <summary>
    ''' The document serves as the lock, so callers writing the same XDocument from several threads
    ''' run one at a time. The value itself goes into this parameter's own mXMLNode. A missing node
    ''' or currentValue attribute is logged, and the method returns without throwing.
    ''' </summary>
    Public Overrides Sub modifyContent(ByVal xDoc As System.Xml.Linq.XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
        If xDoc Is Nothing Then
            Trace.WriteLine("XML doc is empty! Exiting modifyContent() in " & Me.GetType.FullName)
            Exit Sub
        End If

        SyncLock xDoc
            Try
                If mXMLNode Is Nothing Then
                    System.Diagnostics.Trace.WriteLine("Warning: Xml Node was nothing, exiting." & vbCrLf & _
                                    "ModelName: '" & mUser.ModelName & "' | NodeId: '" & ParamName & "'" & vbCrLf & _
                                    "Class.Method() Name: '" & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & _
                                    System.Reflection.MethodBase.GetCurrentMethod.Name & "()")
                    ' Return inside SyncLock still releases the lock.
                    Return
                End If
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Error occurs when retrieving parameter '" & ParamName & "'." & vbCrLf & _
                                                   "Details: " & ex.Message & vbCrLf &
                                                   "StackTrace: " & ex.StackTrace)
            End Try


            If mXMLNode IsNot Nothing Then
                Try
                    mXMLNode.Attribute("currentValue").SetValue(mParamValue)
                Catch ex As Exception
                    System.Diagnostics.Trace.WriteLine("Error occurs when modifying parameter '" & ParamName & "'." & vbCrLf & _
                                                       "Details: " & ex.Message & vbCrLf &
                                                       "StackTrace: " & ex.StackTrace)
                End Try

            End If

        End SyncLock
    End Sub

    Public Overrides Sub writeTxtCaseFile(ByVal fileWrite As StreamWriter)
        ' The base part of the record is written first, and the value follows on its own line.
        MyBase.writeTxtCaseFile(fileWrite)
        fileWrite.WriteLine(mParamValue.ToString)
    End Sub

    Public Overrides Function toCaseFileString() As String
        Return mParamValue
    End Function

    ''' <summary>
    ''' The name goes in the given column and the value in the next column of the same row.
    ''' </summary>
    Public Overrides Sub writeInExcel(sheet As Excel.Worksheet, row As Integer, column As Integer)
        sheet.Cells(row, column).value = ParamName
        sheet.Cells(row, column + 1).value = getStringValue()
    End Sub

    ''' <summary>
    ''' The input node is shared by reference between source and copy, not duplicated.
    ''' </summary>
    Public Sub cloneProperties(ByVal p As StringParameter)
        p.mParamValue = mParamValue
        p.mDisplayOrder = mDisplayOrder
        p.mParamInputNode = Me.mParamInputNode
        p.mToolTips = mToolTips
    End Sub


    ''' <summary>
    ''' The copy belongs to the given user model and keeps a link to its source in mCloneSample. It
    ''' receives the value and tooltips last, through cloneProperties.
    ''' </summary>
    Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        Dim p As StringParameter = New StringParameter(user, mParamName)
        p.mDisplayName = Me.mDisplayName
        p.mVisible = Me.mVisible

        p.FlotoolsReport = Me.FlotoolsReport

        p.mIsOutput = Me.mIsOutput
        p.mHasResult = Me.mHasResult
        p.mEnabled = Me.mEnabled
        p.mIsParametric = Me.mIsParametric

        p.sFlag = Me.sFlag
        p.mHasUseInput = Me.mHasUseInput

        p.mCloneSample = Me
        p.mShowInTable = Me.mShowInTable

        cloneProperties(p)
        Return p
    End Function
End Class

End Namespace
