' Hold the licensing state kept between validations: registration, last success, failed-validation
' count, user contact details, license and machine identity, server token, expiry and grace
' period.
Namespace licensing
Public Class HomeGrownValidationState
    Public Property Registered As Boolean = False
    Public Property RegisteredAt As DateTime?
    Public Property LastSuccessfulValidation As DateTime?
    Public Property FailedValidationCount As Integer = 0

    Public Property Name As String
    Public Property Email As String
    Public Property Organization As String
    Public Property Phone As String

    Public Property LicenseKey As String
    Public Property ProductName As String
    Public Property MachineId As String
    Public Property ServerToken As String

    Public Property LicenseExpiry As DateTime?
    ''' <summary>
    ''' Starts at 14 days unless assigned.
    ''' </summary>
    Public Property GracePeriodDays As Integer = 14
End Class
End Namespace
