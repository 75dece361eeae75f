Imports edu.obrelia.zalbemex.license.licensing
Namespace licensing
Public Interface ILicenseManager

    ''' <summary>
    ''' May be Nothing, so callers must check HasValue before comparing dates.
    ''' </summary>
    ReadOnly Property LicenseExpiry As DateTime?
    Property IsSessionValid As Boolean


    Function checkAuthorization() As Boolean 'used just to see - don't do anything.
    Function validateSession() As Boolean


    ' for app updater
    Function updateAvailable() As Boolean

    ' seat management
    Function listActivations() As ListActivationsResponse
    ''' <summary>
    ''' Success and DeactivatedSelf are separate, so a call can succeed without freeing this
    ''' machine's own seat.
    ''' </summary>
    Function deactivateSelf() As DeactivateResult
    ' set timer param in app.config to turn this on
    ' it also requires a network connection and access to the MC server.
    Sub StartPeriodicRevalidation()

    Sub Shutdown()
    Sub endSession()


End Interface
End Namespace
