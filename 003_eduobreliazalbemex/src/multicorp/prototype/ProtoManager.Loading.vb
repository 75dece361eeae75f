Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace multicorp.prototype
    Partial Public NotInheritable Class ProtoManager
        ''' <summary>
        ''' Loads the prototype of every Model element of the default document once. The case is left
        ''' to getModel: its defaults build the composition through this manager, which is still being
        ''' constructed here.
        ''' </summary>
        Private Sub loadAllPrototypes()
            For Each node As Xml.Linq.XElement In DataController.getDefaultXDoc.Descendants("Model")
                If node.@name <> NameList.MODEL_NAME_CORROSION_CASE AndAlso Not prototypes.ContainsKey(node.@name) Then addPrototype(node.@name)
            Next
        End Sub
    End Class
End Namespace
