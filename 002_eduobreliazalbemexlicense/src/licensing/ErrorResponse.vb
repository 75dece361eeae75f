' Reads an error body's detail field as text through System.Text.Json.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class ErrorResponse
    <JsonPropertyName("detail")>
    Public Property Detail As String
End Class
End Namespace
