Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Reflection
Imports System.Resources
Public Class MulticorpRunner

    ''' <summary>
    ''' Order matters: the unit system is set up first, then language resources from this
    ''' assembly's multicorpWindowShell set are loaded, then settings are loaded with Nothing.
    ''' </summary>
    Public Shared Sub initialize()
        DataController.setupUnitSystem()
        Dim resourceManager As New ResourceManager("edu.obrelia.zalbemex.multicorpWindowShell", System.Reflection.Assembly.GetExecutingAssembly())
        DataController.loadLanguageResources(resourceManager, True)

        DataController.loadSettings(Nothing)

    End Sub

    ''' <summary>
    ''' Program start: sets up units, language and settings.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        initialize()
    End Sub

End Class
