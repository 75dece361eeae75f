' Creates parameter objects from an XML document by reflection. generateParam looks up the element
' for a node id and falls back to getNode when that lookup fails. When neither yields an element,
' it logs a warning and returns Nothing. Otherwise the element's className attribute picks the
' type and its name attribute becomes the parameter name.
Imports System.Reflection
Imports System.Xml
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller

Namespace param

Public Class MCFactory
    ''' <summary>
    ''' Retrieve parameter node from XDoc
    ''' </summary>
    ''' <returns>XmlNode</returns>
    Public Shared Function getNode(ByVal doc As XmlDocument) As Object
        Dim nd As XmlNode = Nothing
        Dim mn As String = Nothing, id As String = Nothing
        Try
        Catch ex As Exception
            Trace.WriteLine("Error retrieving node! Model Name: '" & mn & "' | Node Name: '" & id & "'" & vbCrLf & _
                            ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return nd
    End Function

    ''' <summary>
    ''' The class named in className must resolve through Type.GetType, and its first public
    ''' constructor must accept an owner model and a name. The owner is passed as Nothing.
    ''' </summary>
    Public Shared Function generateParam(ByVal xDoc As XmlDocument, ByVal modelName As String, ByVal nodeId As String) As AbstractParameter
        Dim nd As XmlNode = Nothing
        ' GetElementById matches only attributes declared as ID type in the document's DTD.
        ' Otherwise it returns Nothing and the getNode fallback runs.
        nd = xDoc.GetElementById(nodeId)
        If nd Is Nothing Then nd = getNode(xDoc)
        If nd Is Nothing Then
            Trace.WriteLine("Warning: Xml Node was nothing, exiting." & vbCrLf & _
                            "ModelName: '" & modelName & "' | NodeId: '" & nodeId & "'" & vbCrLf & _
                            "Class.Method() Name: '" & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & _
                            System.Reflection.MethodBase.GetCurrentMethod.Name & "()")
            Return (Nothing)
        End If
        Dim para As AbstractParameter
        Dim name As String
        Dim cts() As ConstructorInfo = Type.GetType(CType(nd, Xml.XmlElement).GetAttribute("className")).GetConstructors
        name = CType(nd, Xml.XmlElement).GetAttribute("name")
        para = cts(0).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Nothing, name}, Nothing)
        Trace.WriteLine(String.Format(Messages.getTranslatedMsgDesc(Messages.TRACE_PARAM_CREATED), name))
        Return (para)

    End Function

    Public Shared Function generateModel() As AbstractModel
        Return Nothing
    End Function

End Class
End Namespace
