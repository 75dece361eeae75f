Namespace Global.edu.obrelia.zalbemex.util
    ''' <summary>
    ''' Name and version of one assembly of the program; subclasses set both.
    ''' </summary>
    <Serializable()> Public Class AbstractVersion
        ''' <summary>
        ''' Both properties stay Nothing after the parameterless constructor until a subclass sets
        ''' them. MinorVersion, BuildVersion and getBasicInfo read Version directly.
        ''' </summary>
        Public Property Name As String
        Public Property Version As System.Version

        Public Sub New()
        End Sub

        Public ReadOnly Property MinorVersion As String
            Get
                Return Version.Major & "." & Version.Minor
            End Get
        End Property

        Public ReadOnly Property BuildVersion As String
            Get
                Return Version.ToString
            End Get
        End Property

        Public Function getBasicInfo() As String
            Return Name & " " & Version.ToString
        End Function
    End Class

    <Serializable()> Public Class UtilVersion
        Inherits AbstractVersion

        Public Sub New()
            ' Name and version both come from the assembly that contains UtilVersion.
            Name = GetType(UtilVersion).Assembly.GetName().Name
            Version = GetType(UtilVersion).Assembly.GetName().Version
        End Sub
    End Class
End Namespace
