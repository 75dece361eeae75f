' Represents a named group of settings backed by the ParamGroup elements of the settings XML. A
' save takes three steps: the base model writes its values, the whole settings data is written to
' the user settings file through the provider's connection, and listeners are notified.
' Notification first refreshes the translator's culture, then calls onApplySettings on each
' listener that implements ISettingUpdatable.
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalization
Imports edu.obrelia.zalbemex.modeling.observer

Namespace globalresources.settings
<Serializable()>
Public Class AbstractSetting
    Inherits AbstractModel

    Public Sub New(name As String)
        mModelName = name
    End Sub

    Public Overrides Function getModelType() As String
        Return NameList.SETTINGS
    End Function

    Protected Overrides Function getTagName() As String
        Return "ParamGroup"
    End Function

    Public Sub saveSettings()
        writeValue_Setting()
    End Sub

    Public Overrides Sub writeValue_Setting()
        MyBase.writeValue_Setting()
        ' Needs DataController.loadSettings to have set settingsManager; the whole provider data
        ' is written here, not just this group.
        DataController.settingsManager.Connection.Write(DataController.settingsManager.Data, DataController.USER_SETTINGS_PATH)
        notifyListeners("")
    End Sub

    Public Overrides Sub notifyListeners(msg As String)
        Translator.onApplySettings()
        If mModelListener Is Nothing Then
            Return
        End If
        For Each listener As IListener In mModelListener
            If TypeOf listener Is ISettingUpdatable Then
                CType(listener, ISettingUpdatable).onApplySettings()
            End If
        Next
    End Sub

    Public Overrides Function getCurrentNode(xmlDoc As XContainer) As XElement
        ' Matches ParamGroup elements at any depth by their name attribute; the first match is
        ' returned, or Nothing when there is none.
        Dim nodes As IEnumerable(Of XElement) = From e In xmlDoc...<ParamGroup> Where e.@name = mModelName
        If Not nodes.Count > 0 Then
            Return Nothing
        Else
            Return nodes.FirstOrDefault
        End If
    End Function

    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New AbstractSetting(mModelName)
    End Function

    Public Overrides Sub addSection()
    End Sub

    Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
    End Sub
End Class
End Namespace
