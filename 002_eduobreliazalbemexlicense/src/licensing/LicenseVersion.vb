' Reports this assembly's name and version through the AbstractVersion base, read by reflection at
' construction.
Imports System.Reflection

Namespace licensing
<Serializable>
Public Class LicenseVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion

    Public Sub New()
        Me.Name = Assembly.GetExecutingAssembly().GetName().Name()
        Me.Version = Assembly.GetExecutingAssembly().GetName().Version()
    End Sub
End Class
End Namespace
