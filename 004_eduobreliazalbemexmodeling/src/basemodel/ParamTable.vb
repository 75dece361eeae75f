' Holds a table of ParamRow children, keyed by model name in the inherited group hashtable and
' listed in display order. generateParamsOfNode builds a prototype row by reflection and records
' its column names. readParamNode then adds one row per input ParamRow element, either through the
' pipeline model's addSection or as a prototype copy via addNewRow, which throws if no prototype
' exists yet. Column accessors read one named parameter across rows, and writeInExcel lays the
' rows out below a heading.
Imports System.Reflection
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports Ionic.Zip
Imports System.Xml.XPath


Namespace basemodel
<Serializable> _
Public Class ParamTable
    Inherits ParamGroup

    ''' <summary>
    ''' Column names in parameter display order, set by readParamNames from the prototype or from
    ''' the first row; Nothing until then.
    ''' </summary>
    Protected mColNames As String()
    ''' <summary>
    ''' Reads return mProtoRow.Clone() rather than the stored prototype, while the setter stores the
    ''' given row itself.
    ''' </summary>
    Public Property ProtoRow() As ParamRow
        Get
            If mProtoRow IsNot Nothing Then
                Return mProtoRow.Clone()
            Else
                Return Nothing
            End If
        End Get
        Set(value As ParamRow)
            mProtoRow = value
        End Set
    End Property
    Private mProtoRow As ParamRow


    Public Enum Placement
        Before
        After
        Last
        [Supplied]
        AT_END = Last
    End Enum

    Public Sub New(ByVal parent As AbstractModel, ByVal name As String)
        MyBase.New(parent, name)
    End Sub

    Protected Overrides Function getTagName() As String
        Return NameList.PARAMETER_TABLE
    End Function


    Public ReadOnly Property ColCount() As Integer
        Get
            Return mColNames.Count
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return mParamGroupsHashTable.Values.Count
        End Get
    End Property

    Public ReadOnly Property ColNames() As String()
        Get
            Return mColNames
        End Get
    End Property

    ''' <summary>
    ''' Builds a row from the prototype, names it after the display name and appends it.
    ''' </summary>
    Public Function addNewRow(ByVal rowDisplayName As String) As ParamRow
        Dim newLyr As ParamRow
        newLyr = ProtoRow
        If newLyr IsNot Nothing Then
            ' Display order continues from the current count: with three rows present, the new row
            ' gets DisplayOrder 4.
            Dim nextLayer As Integer = mParamGroupsHashTable.Count
            newLyr.DisplayOrder = nextLayer + 1
            newLyr.DisplayName = rowDisplayName
            ' Model name equals display name, so a repeated display name is skipped by appendRow,
            ' yet the unadded row is still returned.
            newLyr.ModelName = newLyr.DisplayName
            appendRow(newLyr)
        Else
            Throw New Exception("No prototype for the row is found")
        End If

        Return newLyr

    End Function

    Public Sub appendRow(ByVal newLyr As ParamRow)

        ' Keys are model names; for a duplicate the existing row stays and only a trace line is
        ' written.
        If (Not mParamGroupsHashTable.Contains(newLyr.ModelName)) Then
            mParamGroupsHashTable.Add(newLyr.ModelName, newLyr)
        Else
            Trace.WriteLine(String.Format("{0} already exists in {1} and is not added again", newLyr.ModelName, Me.ModelName), TraceEventType.Information.ToString)
        End If

    End Sub


    Public Function getRow(ByVal indx As Integer) As ParamRow

        ' The index is into getAllRows' sorted array: with three rows, indx 2 gives the last row
        ' by display order and indx 3 gives Nothing.
        If indx + 1 <= mParamGroupsHashTable.Values.Count Then
            Return getAllRows()(indx)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Indexes getParamGroups directly, not the display-ordered list that getRow uses.
    ''' </summary>
    Public Function getColumnAt(ByVal propName As String, ByVal index As Integer) As Double
        Return getParamGroups()(index).getParameter(propName).getDoubleValue()
    End Function

    ''' <summary>
    ''' Instantiates a row class by its full name through reflection, so a row can be a subclass
    ''' from another assembly. If no constructor accepts (parent, rowName), each failure is traced
    ''' and the result is Nothing.
    ''' </summary>
    Public Function createNewRow(ByVal parent As ParamTable, ByVal rowName As String, ByVal className As String) As ParamRow
        Dim ass As System.Reflection.Assembly

        ' In the case of Multiple inheritance each classes can reside in different assembly
        If className = "edu.obrelia.zalbemex.multicorp.linetopography.PipeSection" Then
            ass = System.Reflection.Assembly.Load("mc-base, Version=5.1.206.0, Culture=neutral, PublicKeyToken=null")
        ElseIf className = "edu.obrelia.zalbemex.modeling.basemodel.ParamRow" Then
            ass = System.Reflection.Assembly.GetExecutingAssembly()
        End If

        Dim ctrs() As System.Reflection.ConstructorInfo
        Dim ctr As System.Reflection.ConstructorInfo
        Dim prow As ParamRow


        ctrs = ass.GetType(className).GetConstructors()

        ' Each public constructor is tried in turn with (parent, rowName); the first one that
        ' succeeds wins, and other signatures throw into the Catch.
        For Idx As Integer = 0 To ctrs.Length - 1
            Try
                prow = ctrs(Idx).Invoke(BindingFlags.CreateInstance, Nothing, _
                    New Object() {parent, rowName}, Nothing)
                prow.ModelName = rowName
                prow.RowTemplateName = rowName

                Return prow
            Catch ex As Exception
                Trace.WriteLine("ERROR: Failed to build constructor '" & Idx.ToString & "' for paramrow '" & rowName & "'" & vbNewLine & "Details: " & ex.Message & vbNewLine & "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)
            End Try
        Next
        Trace.WriteLine("ERROR: Failed to create new row", TraceEventType.Error.ToString)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty table; otherwise it returns one value per row in getParamGroups
    ''' order.
    ''' </summary>
    Public Function getCol(ByVal propName As String) As Double()
        Dim col(), val As Double
        Dim groups As ParamGroup()
        If (RowCount = 0) Then
            Return Nothing
        End If
        ReDim col(RowCount - 1)

        groups = getParamGroups()
        For idx = 0 To col.Count - 1
            col(idx) = groups(idx).getParameter(propName).getDoubleValue()
        Next

        Return col
    End Function

    ''' <summary>
    ''' get a list of all the rows of the parametric table
    ''' </summary>
    ''' <returns>An array of Paramrows</returns>
    ''' <remarks></remarks>
    Public Function getAllRows() As ParamRow()
        ' Hashtable value order is unspecified, so the exact-size copy is sorted with
        ' ParameterGroupDisplayOrderComparer.
        Dim rows(mParamGroupsHashTable.Count - 1) As ParamRow
        mParamGroupsHashTable.Values.CopyTo(rows, 0)
        Array.Sort(rows, New ParameterGroupDisplayOrderComparer())
        Return rows
    End Function

    ''' <summary>
    ''' With no rows the index rows.Count - 1 is -1 and the access throws, and deleteLastRow shares
    ''' that failure.
    ''' </summary>
    Public Function getLastRow() As ParamRow
        Dim rows() As ParamRow
        rows = getAllRows()
        Return rows(rows.Count - 1)
    End Function

    Public Sub deleteRow(ByVal idx As Integer)

    End Sub

    Public Sub deleteLastRow()
        mParamGroupsHashTable.Remove(getLastRow.ModelName)
    End Sub


    Public Function getNumberOfRow() As Integer

        Return mParamGroupsHashTable.Values.Count
    End Function

    ''' <summary>
    ''' Second loading pass: each ParamRow child of the input element becomes a table row and is
    ''' recorded by name in mInputParamGroupsHashTable. Any exception is traced and rethrown.
    ''' </summary>
    Public Overrides Sub readParamNode(ByVal xInputDoc As System.Xml.Linq.XDocument, ByVal nodeName As String)
        Dim paramElement As param.AbstractParameter = Nothing
        Dim pGroupNode As XElement


        Try

            ' build up the parameterGroup hashtable
            If mInputXmlNode Is Nothing Then Return
            Dim pGroupNodes = mInputXmlNode.Elements("ParamRow")

            If pGroupNodes IsNot Nothing Then
                If mInputParamGroupsHashTable Is Nothing Then
                    mInputParamGroupsHashTable = New Hashtable
                End If

                For Each pGroupNode In pGroupNodes
                    ' Hashtable.Add throws on a repeated name, so duplicate input rows abort the
                    ' load; a missing name, displayName or className attribute also throws.
                    mInputParamGroupsHashTable.Add(pGroupNode.Attribute("name").Value, pGroupNode)

                    Dim rowName = pGroupNode.Attribute("name").Value
                    Dim rowDisplayName = pGroupNode.Attribute("displayName").Value


                    If mParamGroupsHashTable Is Nothing Then
                        mParamGroupsHashTable = New Hashtable
                    End If
                    Dim className = pGroupNode.Attribute("className").Value 'string

                    ' PipeSection rows go to the pipeline model's addSection with both names.
                    ' ParamRow rows use addNewRow, which uses rowName as both display and model
                    ' name. Other class names add nothing.
                    If className = "edu.obrelia.zalbemex.multicorp.linetopography.PipeSection" Then
                        DataController.getCorrosionCase.getModel(NameList.MODEL_NAME_PIPELINE).addSection(rowName, rowDisplayName)
                    ElseIf className = "edu.obrelia.zalbemex.modeling.basemodel.ParamRow" Then
                        Dim addedRow = addNewRow(rowName)
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message & " " & ex.StackTrace, TraceEventType.Error.ToString)
            Throw ex
        End Try


    End Sub

    Public Overrides Function getCurrentNode(ByVal xmlDoc As System.Xml.Linq.XContainer) As System.Xml.Linq.XElement
        Dim elems = From e In xmlDoc...<ParamTable> _
                       Where e.@name = mModelName

        If elems.Count > 0 Then
            Return elems.FirstOrDefault
        End If
    End Function

    ''' <summary>
    ''' First loading pass: each ParamRow element under mXMLNode is built by reflection, filled from
    ''' the default document and made the prototype and the source of column names. No rows are
    ''' added here, and when there are several elements the last one wins.
    ''' </summary>
    Protected Overrides Sub generateParamsOfNode(ByVal xNode As System.Xml.Linq.XElement)
        Dim paramElement As param.AbstractParameter = Nothing

        Try

            If mXMLNode IsNot Nothing Then
                Dim pGroupNodes = mXMLNode.Elements(XmlAttrName.xml_tagName_paramRow)
                For Each pGroupNode In pGroupNodes

                    Dim rowName = pGroupNode.Attribute("name").Value
                    Dim className = pGroupNode.Attribute("className").Value 'string
                    Dim rowModel As ParamRow

                    If mParamGroupsHashTable Is Nothing Then
                        mParamGroupsHashTable = New Hashtable
                    End If
                    rowModel = createNewRow(Me, rowName, className)
                    rowModel.readDefaultValue(DataController.getDefaultXDoc(), True)

                    ' save the description of the columns in the table

                    mColNames = readParamNames(rowModel)
                    mProtoRow = rowModel

                Next
            End If

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
            Trace.WriteLine(ex.StackTrace)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Fills the column names from an existing row only if the prototype path left them unset; the
    ''' first hashtable value can be any row.
    ''' </summary>
    Public Overrides Sub readModelAttributes(ByVal isOverwriting As Boolean)
        MyBase.readModelAttributes(isOverwriting)

        If mParamGroupsHashTable.Count > 0 And mColNames Is Nothing Then
            mColNames = readParamNames(DirectCast(mParamGroupsHashTable.Values(0), ParamRow))
        End If
    End Sub

    ''' <summary>
    ''' Returns one name per table parameter of the row, after sorting with
    ''' ParameterDisplayOrderComparer; a row without table parameters gives an empty array.
    ''' </summary>
    Public Function readParamNames(ByVal row As ParamRow) As String()

        Dim params() As param.AbstractParameter
        Dim paramNames As String()
        params = row.getTableParameters().ToArray(GetType(param.AbstractParameter))
        Array.Sort(params, New ParameterDisplayOrderComparer())

        ReDim paramNames(params.Count - 1)

        For i = 0 To paramNames.Count - 1
            paramNames(i) = params(i).ParamName()
        Next

        Return paramNames

    End Function

    ''' <summary>
    ''' Writes the table name as a Heading 4 cell, then each row in display order, starting one line
    ''' lower and one column right. For example, starting at (5, 1), the heading lands at (5, 1) and
    ''' the first row at (6, 2). An empty table writes nothing and returns the input position.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()

        Dim rowColind(1) As Integer

        rowColind(0) = row
        rowColind(1) = column

        If getAllRows.Count > 0 Then
            sheet.Cells(rowColind(0), rowColind(1)).value = ModelName
            sheet.Cells(rowColind(0), rowColind(1)).style = "Heading 4"

            ' currently the algorithm processes each separate line as if it is a new table.
            rowColind(1) += 1
            Dim strColumn As Short = CShort(rowColind(1))

            For Each currentRow As ParamRow In getAllRows()
                rowColind(0) += 1
                rowColind = currentRow.writeInExcel(sheet, rowColind(0), rowColind(1))
                ' The column is reset so every row starts at the same column, however far the
                ' previous row's write extended.
                rowColind(1) = strColumn
            Next

        End If

        Return rowColind

    End Function


    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New ParamTable(parent, mModelName)
    End Function

    Public Overrides Function getModelTag() As String
        Return XmlAttrName.xml_tagName_paramTable
    End Function

    Public Overrides Sub cloneProperties(ByVal cloneObject As AbstractModel, ByVal cloneForDisplay As Boolean)
        MyBase.cloneProperties(cloneObject, cloneForDisplay)
        ' Both assignments share references: the clone uses the same column-name array and the
        ' same prototype row object.
        DirectCast(cloneObject, ParamTable).mColNames = mColNames
        DirectCast(cloneObject, ParamTable).ProtoRow = mProtoRow
    End Sub


End Class

End Namespace
