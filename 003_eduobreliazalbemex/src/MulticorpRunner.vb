Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices
Imports edu.obrelia.zalbemex.modeling.tracer
Public Class MulticorpRunner

    ''' <summary>
    ''' Starts the program; a case file given as the first argument is opened once the licence
    ''' check has passed.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        initialize()
        If DataController.TraceManager Is Nothing Then DataController.TraceManager = New TraceManager()
        Application.Run(New multicorpWindowShell(If(args.Length > 0, args(0), Nothing)))
    End Sub

    ''' <summary>
    ''' CreateObject, and where there is no COM (Mono) the class of a loaded or referenced
    ''' assembly that carries the ProgId.
    ''' </summary>
    Public Shared Function createObject(ByVal progId As String) As Object
        Try
            Return Interaction.CreateObject(progId)
        Catch ex As Exception
            For Each an In GetType(MulticorpRunner).Assembly.GetReferencedAssemblies()
                For Each t In Assembly.Load(an).GetExportedTypes()
                    Dim pa = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
                    If pa IsNot Nothing AndAlso pa.Value = progId Then Return Activator.CreateInstance(t)
                Next
            Next
            Throw
        End Try
    End Function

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

End Class
