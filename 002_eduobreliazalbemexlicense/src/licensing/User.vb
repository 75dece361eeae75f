' Holds registration details passed to the getRegistrationInfo validation callback, including a
' registration key.
Namespace licensing
Public Class User
    Public Property Name As String
    Public Property Email As String
    Public Property Organization As String
    Public Property Phone As String
    Public Property RegistrationKey As String
End Class
End Namespace
