' Define the payloads for releasing a seat, either by license key plus a machine id or by token
' alone, and the server's reply with remaining seats. DeactivateResult carries no JSON key names.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class DeactivateRequest
    <JsonPropertyName("license_key")>
    Public Property LicenseKey As String

    <JsonPropertyName("machine_id_to_deactivate")>
    Public Property MachineIdToDeactivate As String

End Class

Public Class DeactivateByTokenRequest
    <JsonPropertyName("token")>
    Public Property Token As String
End Class

Public Class DeactivateResponse
    <JsonPropertyName("success")>
    Public Property Success As Boolean

    <JsonPropertyName("remaining_seats")>
    Public Property RemainingSeats As Integer

    ''' <summary>
    ''' Nullable, so an absent seat_limit stays Nothing.
    ''' </summary>
    <JsonPropertyName("seat_limit")>
    Public Property SeatLimit As Integer?
End Class

Public Class DeactivateResult
    Public Property Success As Boolean
    Public Property DeactivatedSelf As Boolean
End Class
End Namespace
