' Holds the shared resource manager and the culture used for translation. The culture starts from
' the installed UI culture on first read. onApplySettings replaces it with the language stored in
' DataController's settings once those are loaded, and setCultureInfo falls back to en-US when
' that fails. lookupDict passes an ID through getTranslationFromLangResc, and when that gives
' Nothing it logs the miss and returns the ID.
Imports System.Globalization

Imports edu.obrelia.zalbemex.modeling.controller
Imports System.Resources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Diagnostics

Namespace globalization
<Serializable()>
Public Class Translator
    Private Shared mLangResourceManager As ResourceManager
    Public Shared Property TranslationResourceManager As ResourceManager
        Get
            Return mLangResourceManager
        End Get
        Set(value As ResourceManager)
            mLangResourceManager = value
        End Set
    End Property
    Public Shared Function isReady() As Boolean
        ' True once a resource manager has been set, as DataController.loadLanguageResources does.
        Return mLangResourceManager IsNot Nothing
    End Function

    Private Shared mCultureInfo As CultureInfo
    Public Shared ReadOnly Property CurrentCulture As CultureInfo
        Get
            ' Filled lazily from the installed UI culture, so reads made before any settings are
            ' applied still get a culture.
            If mCultureInfo Is Nothing Then
                mCultureInfo = SystemCulture
            End If
            Return mCultureInfo
        End Get
    End Property
    Public Shared ReadOnly Property DefaultCulture As CultureInfo
        Get
            ' A new en-US instance is built on every read.
            Return New CultureInfo(NameList.CULTURE_NAME_EN_US)
        End Get
    End Property

    Public Shared ReadOnly Property SystemCulture As CultureInfo
        Get
            Return System.Globalization.CultureInfo.InstalledUICulture
        End Get
    End Property
    Public Shared Sub setCultureInfo()
        Try
            ' If the settings name an unknown culture or the lookup fails, the culture falls back
            ' to en-US.
            onApplySettings()
        Catch ex As Exception
            'An exception will be thrown if language resources are not found
            mCultureInfo = DefaultCulture
        End Try
        Trace.WriteLine(String.Format(Messages.TRACE_CULTURE_INFO, mCultureInfo.Name), TraceEventType.Information.ToString)
    End Sub
    Public Shared Function lookupDict(ByVal Id As String) As String
        Dim translated As String = getTranslationFromLangResc(Id)
        ' The ID is returned untranslated, so a miss shows the raw key instead of failing.
        If translated Is Nothing Then
            Trace.WriteLine("Failed to find lookup translation for: " + Id, TraceEventType.Error.ToString)
            Return Id
        Else
            Return translated
        End If
    End Function

    Private Shared Function getTranslationFromLangResc(ByVal strRescName As String) As String
        Dim translationStr As String
        Try
            translationStr = strRescName
        Catch ex As Exception
            Try
                translationStr = strRescName
            Catch ex2 As Exception
                'Return the language resource string provided
                translationStr = strRescName
            End Try
        End Try
        Return translationStr
    End Function

    Public Shared Sub onApplySettings()
        If DataController.AllSettings IsNot Nothing Then
            ' The language parameter's string value is used as a culture name, so it must be one
            ' that CultureInfo accepts.
            mCultureInfo = New CultureInfo(DataController.AllSettings().getParameter(NameList.LANGUAGE).getStringValue)
        Else
            ' Reading CurrentCulture only fills mCultureInfo when it is still Nothing, so this
            ' branch keeps any culture already set.
            mCultureInfo = CurrentCulture
        End If
    End Sub
End Class
End Namespace
