' Describes one activated machine as listed in an activations reply: machine id, name and user,
' the person's name, email and organization, and the activation time.
Imports System.Text.Json.Serialization

Namespace licensing
Public Class MachineInfo
    <JsonPropertyName("machine_id")>
    Public Property MachineId As String

    <JsonPropertyName("machine_name")>
    Public Property MachineName As String

    <JsonPropertyName("machine_user")>
    Public Property MachineUser As String

    ''' <summary>
    ''' Maps to user_name, not name as in ActivateRequest.
    ''' </summary>
    <JsonPropertyName("user_name")>
    Public Property Name As String

    <JsonPropertyName("user_email")>
    Public Property Email As String

    <JsonPropertyName("user_org")>
    Public Property Organization As String

    <JsonPropertyName("activated_at")>
    Public Property ActivatedAt As String

End Class
End Namespace
