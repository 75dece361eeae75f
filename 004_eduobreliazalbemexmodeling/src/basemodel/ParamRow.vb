' One row of a ParamTable: a ParamGroup whose parameters form the columns, shown in tables by
' default. Besides its model name it carries a row template name. getXMLId returns that name for
' document type 2, and cloneProperties copies it to clones.
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Namespace basemodel
<Serializable> _
Public Class ParamRow
    Inherits ParamGroup

    Private mRowTemplateName As String = ""

    Public Sub New(ByVal containingTable As AbstractModel, ByVal modelName As String)
        MyBase.New(containingTable, modelName)
        MyBase.ShowInTable = ShowInTableOptions.[true]
    End Sub

    Public Property RowTemplateName() As String
        Get
            Return mRowTemplateName
        End Get
        Set(ByVal value As String)
            mRowTemplateName = value
        End Set
    End Property


    ''' <summary>
    ''' Counts every parameter in this row's parameter hashtable, unlike ParamTable.ColCount, which
    ''' counts names read from table parameters.
    ''' </summary>
    Public ReadOnly Property ColCount() As Integer
        Get
            Return mParamHashTable.Values.Count
        End Get
    End Property

    ''' <summary>
    ''' Relies on the parent being a ParamTable, although setParent accepts any AbstractModel.
    ''' </summary>
    Private ReadOnly Property parentTable() As ParamTable
        Get
            Return mParent
        End Get
    End Property

    Protected Overrides Function getTagName() As String
        Return NameList.PARAMETER_ROW
    End Function

    ''' <summary>
    ''' A row copied from the prototype by addNewRow keeps the prototype's template name but takes
    ''' its display name as model name, so the two ids differ. createNewRow gives both the same
    ''' value.
    ''' </summary>
    Public Overrides Function getXMLId(ByVal docType As Integer) As String
        If docType = 2 Then
            Return mRowTemplateName
        Else
            Return mModelName
        End If
    End Function


    Public Overrides Function getXPathForNode(ByVal docType As Integer, ByVal nodeId As String) As String
        Return MyBase.getXPathForNode(docType, nodeId)
    End Function


    Public Overrides Sub readSubModels(ByVal inputDoc As System.Xml.Linq.XDocument)
        MyBase.readSubModels(inputDoc)
    End Sub


    Public Overrides Function getModelTag() As String
        Return XmlAttrName.xml_tagName_paramRow
    End Function

    Public Sub setParent(ByRef parent As AbstractModel)
        mParent = parent
    End Sub


    Public Overridable Function getDiameter() As Double

    End Function

    Public Overridable Function calculateArea() As Double

    End Function


    ''' <summary>
    ''' Unlike ParamGroup, this matches on name alone anywhere in the document and takes the first
    ''' match; it returns Nothing when none match.
    ''' </summary>
    Public Overrides Function getCurrentNode(ByVal xmlDoc As System.Xml.Linq.XContainer) As System.Xml.Linq.XElement
        Dim elems = From e In xmlDoc...<ParamRow> _
                       Where e.@name = mModelName

        If elems.Count > 0 Then
            Return elems.FirstOrDefault
        End If
    End Function
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New ParamRow(parent, mModelName)
    End Function
    Public Overrides Sub cloneProperties(ByVal cloneObject As AbstractModel, ByVal cloneForDisplay As Boolean)
        MyBase.cloneProperties(cloneObject, cloneForDisplay)
        CType(cloneObject, ParamRow).mRowTemplateName = mRowTemplateName
    End Sub

End Class
End Namespace
