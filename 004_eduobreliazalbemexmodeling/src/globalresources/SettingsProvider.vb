Imports edu.obrelia.zalbemex.modeling.controller

Namespace globalresources

''' <summary>
''' Holds the user settings read through a connection from DataController.USER_SETTINGS_PATH as a
''' DataSet: one table per element name (e.g. "Parameter"), one column per attribute.
''' </summary>
Public Class SettingsProvider
    Public ReadOnly Connection As IDataConnect
    Public ReadOnly Data As New DataSet With {.Locale = DataController.DEFAULT_CULTURE}

    Public Sub New(ByVal connection As IDataConnect)
        Me.Connection = connection
        Dim xDoc As XDocument = connection.Read(DataController.USER_SETTINGS_PATH)
        Data.ReadXml(xDoc.CreateReader())
    End Sub
End Class

End Namespace
