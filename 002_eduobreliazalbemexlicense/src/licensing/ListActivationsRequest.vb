' Define the JSON request for listing a license's activations by key, and the reply with the
' machine list, its count and an optional seat limit.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class ListActivationsRequest
    <JsonPropertyName("license_key")>
    Public Property LicenseKey As String
End Class

Public Class ListActivationsResponse
    <JsonPropertyName("activations")>
    Public Property Activations As List(Of MachineInfo)

    <JsonPropertyName("count")>
    Public Property Count As Integer

    <JsonPropertyName("seat_limit")>
    Public Property SeatLimit As Integer?
End Class
End Namespace
