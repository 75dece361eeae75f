' Holds the running assembly's name and version and builds a shared title string. configureModes
' must run before Title is read. Until then both parts are Nothing, and Title concatenates to an
' empty string.
Imports System.Reflection
Imports System.runtime.Serialization
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
    <Serializable()> _
Public Class MulticorpVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion

#Region " Varibale Declaration "

    ''' <summary>
    ''' Evaluated once, when the type is first used, and holds the path of the running assembly.
    ''' </summary>
    Public Shared Property folder As String = " in " & System.Reflection.Assembly.GetExecutingAssembly().Location


    Private Shared mTitleName, mTitleSuffix As String
    ' Names of Application
    Private Shared flowOnly As String = NameList.Application.Modules.FlowOnly
    Private Shared wwjip As String = NameList.Application.Modules.WaterWetting
    Private Shared tlcjip As String = NameList.Application.Modules.Topcorp
    Private Shared tlcOnly As String = NameList.Application.Modules.TopcorpOnly
    Private Shared supercorp As Object = NameList.Application.Modules.Supercorp

#End Region


#Region " Methods "
    Public Sub New()
        MyBase.New()
        Me.Name = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Me.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
    End Sub

    ' Generate Title 
    Public Overloads Shared ReadOnly Property Title() As String
        Get
            Return mTitleName & mTitleSuffix
        End Get
    End Property

    ''' <summary>
    ''' Identify the type of product and mode in use.
    ''' </summary>
    Public Overloads Shared Sub configureModes()
        ' The name joins the application name and the module string held in tlcjip.
        mTitleName = NameList.Application.Name & "/" & tlcjip
        ' Version control
        If AbstractModel.isOUVersion = True Then
            ' The suffix is assigned only for the OU build. Otherwise the debug text is appended
            ' to whatever the suffix already held, so the OU marker, when present, comes first.
            mTitleSuffix = "-OU"
        End If
        ' Debug control

        mTitleSuffix &= "-debug" & folder
    End Sub

#End Region

End Class
End Namespace
