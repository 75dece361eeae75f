Namespace multicorp.basemodel
    ''' <summary>
    ''' Name and version of the assembly that holds the corrosion case.
    ''' </summary>
    <Serializable()> Public Class CorrosionCaseVersion
        Inherits edu.obrelia.zalbemex.util.AbstractVersion

        Public Sub New()
            Name = GetType(CorrosionCaseVersion).Assembly.GetName().Name
            Version = GetType(CorrosionCaseVersion).Assembly.GetName().Version
        End Sub
    End Class
End Namespace
