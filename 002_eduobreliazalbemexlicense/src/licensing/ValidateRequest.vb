' Define the JSON body that checks a license by key, machine id, token and product, and the reply
' stating validity, expiry text and an optional grace period.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class ValidateRequest
    <JsonPropertyName("license_key")>
    Public Property LicenseKey As String

    <JsonPropertyName("machine_id")>
    Public Property MachineId As String

    <JsonPropertyName("token")>
    Public Property Token As String

    <JsonPropertyName("product_name")>
    Public Property ProductName As String
End Class

Public Class ValidateResponse
    <JsonPropertyName("valid")>
    Public Property Valid As Boolean

    <JsonPropertyName("license_expiry")>
    Public Property LicenseExpiry As String

    ''' <summary>
    ''' Nothing when the reply omits it.
    ''' </summary>
    <JsonPropertyName("grace_period_days")>
    Public Property GracePeriodDays As Integer?
End Class
End Namespace
