' Define the JSON bodies for license activation: the request sends contact details, license key,
' product and machine identity, and the response returns a token, expiry and grace period.
' System.Text.Json maps each property to the key named in its attribute.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class ActivateRequest
    <JsonPropertyName("name")>
    Public Property Name As String

    <JsonPropertyName("email")>
    Public Property Email As String

    <JsonPropertyName("organization")>
    Public Property Organization As String

    <JsonPropertyName("phone")>
    Public Property Phone As String

    <JsonPropertyName("license_key")>
    Public Property LicenseKey As String

    <JsonPropertyName("product_name")>
    Public Property ProductName As String


    <JsonPropertyName("machine_id")>
    Public Property MachineId As String

    <JsonPropertyName("machine_name")>
    Public Property MachineName As String

    <JsonPropertyName("machine_user")>
    Public Property MachineUser As String

End Class

Public Class ActivateResponse
    <JsonPropertyName("token")>
    Public Property Token As String

    <JsonPropertyName("license_expiry")>
    Public Property LicenseExpiry As String

    ''' <summary>
    ''' Nullable, so a missing grace_period_days stays Nothing instead of 0.
    ''' </summary>
    <JsonPropertyName("grace_period_days")>
    Public Property GracePeriodDays As Integer?
End Class
End Namespace
