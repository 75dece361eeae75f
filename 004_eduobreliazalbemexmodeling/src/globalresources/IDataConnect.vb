Namespace globalresources

''' <summary>
''' Reads and writes the settings store at a path.
''' </summary>
Public Interface IDataConnect
    Function Read(path As String) As Object
    Sub Write(data As Object, path As String)
End Interface

''' <summary>
''' Told after the settings are saved.
''' </summary>
Public Interface ISettingUpdatable
    Inherits observer.IListener
    Sub onApplySettings()
End Interface

' Markers of classes read from / written to input files.
Public Interface IInputFileReadable
End Interface

Public Interface IInputFileWritable
End Interface

''' <summary>
''' Tag names of written input XML elements; they equal the names used to look them up again.
''' </summary>
Public Class XmlAttrName
    Public Shared ReadOnly xml_tagName_parameter As String = "Parameter"
    Public Shared ReadOnly xml_tagName_paramGroup As String = NameList.PARAMETER_GROUP
    Public Shared ReadOnly xml_tagName_paramTable As String = NameList.PARAMETER_TABLE
    Public Shared ReadOnly xml_tagName_paramRow As String = NameList.PARAMETER_ROW
End Class

End Namespace
