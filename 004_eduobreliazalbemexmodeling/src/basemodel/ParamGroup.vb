' Named group of parameters inside a parent model, and the base of ParamRow and ParamTable. It
' forwards recalculation to its parent and finds its own XML element by its name together with the
' parent's name.
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
<Serializable> _
Public Class ParamGroup
    Inherits AbstractModel

    Private isImported As Boolean = False

    Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
        MyBase.New(parent, name)
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Requires mParent to be set; the parameterless constructor passes no parent.
    ''' </summary>
    Public Overrides Sub autoCalculate()
        mParent.autoCalculate()
    End Sub

    Protected Overrides Function getTagName() As String
        Return NameList.PARAMETER_GROUP
    End Function

    Public Overrides Function getModelType() As String
        Return NameList.PARAMETER_GROUP
    End Function

    Public Property ShowInTable() As ShowInTableOptions
        Get
            Return mShowInTable
        End Get
        Set(ByVal value As ShowInTableOptions)
            mShowInTable = value
        End Set
    End Property

    Public Property DisplayOrder() As Integer
        Get
            Return mDisplayOrder
        End Get
        Set(ByVal value As Integer)
            mDisplayOrder = value
        End Set
    End Property


    ''' <summary>
    ''' Imported is a plain flag stored on the group; nothing in this class reads it.
    ''' </summary>
    Public Property Imported() As Boolean
        Get
            Return isImported
        End Get
        Set(ByVal value As Boolean)
            isImported = value
        End Set
    End Property


    ''' <summary>
    ''' Checking the parent element's name as well keeps same-named groups under different parents
    ''' apart. When nothing matches, the function ends without Return and so yields Nothing.
    ''' </summary>
    Public Overrides Function getCurrentNode(ByVal xmlDoc As System.Xml.Linq.XContainer) As System.Xml.Linq.XElement
        Dim elems = From e In xmlDoc...<ParamGroup> _
                       Where e.@name = mModelName _
                       And e.Parent.@name = mParent.ModelName

        If elems.Count > 0 Then
            Return elems.FirstOrDefault
        End If
    End Function

    Public Overrides Function getModelTag() As String
        Return XmlAttrName.xml_tagName_paramGroup
    End Function

    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New ParamGroup(parent, mModelName)
    End Function


    Public Overrides Sub addSection()
        ' nothing to be done here
    End Sub

    Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
        ' nothing to be done here
    End Sub

End Class
End Namespace
