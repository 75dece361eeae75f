' Declare the user-facing hooks licensing code calls: collecting registration info, checked
' through a callback that takes a User, prompting on an invalid session, and reporting
' connectivity, activations and offline grace state.
Namespace licensing
Public Enum MessageOptions
    YesNoCancel = 1
    YesNo = 2
    Ok = 3
    OkCancel = 4
End Enum
Public Interface ILicensingUI
    Function getRegistrationInfo(validationCallback As Func(Of User, Boolean)) As Boolean
    Function showMessageForInvalidSession(validityMsg As String, options As MessageOptions) As String
    Sub notifyNoInternetConnection()

    Sub showActivations(machines As List(Of MachineInfo), seatLimit As Integer?)

    Sub notifyOfflineGracePeriod(reason As String, daysUsed As Integer, graceDays As Integer)

    Sub clearOfflineGracePeriod()


End Interface
End Namespace
