Namespace Global.edu.obrelia.zalbemex.freecorp.flow
    ''' <summary>
    ''' Name and version of the assembly that holds the freecorp models.
    ''' </summary>
    <Serializable()> Public Class FreeFlowVersion
        Inherits edu.obrelia.zalbemex.util.AbstractVersion

        Public Sub New()
            ' Reads the assembly this type is compiled into, not the calling one, so the name
            ' follows wherever the class is built.
            Name = GetType(FreeFlowVersion).Assembly.GetName().Name
            Version = GetType(FreeFlowVersion).Assembly.GetName().Version
        End Sub
    End Class
End Namespace

Namespace Global.edu.obrelia.zalbemex.freecorp.corrosion
    ''' <summary>
    ''' Reports the name and version of its own assembly, the same one FreeFlowVersion reads, since
    ''' both are declared in this file.
    ''' </summary>
    <Serializable()> Public Class FreecorpVersion
        Inherits edu.obrelia.zalbemex.util.AbstractVersion

        Public Sub New()
            Name = GetType(FreecorpVersion).Assembly.GetName().Name
            Version = GetType(FreecorpVersion).Assembly.GetName().Version
        End Sub
    End Class
End Namespace
