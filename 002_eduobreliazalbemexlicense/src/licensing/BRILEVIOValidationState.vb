Imports brilevio.Licensing
Imports brilevio.Licensing.Desktop
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization

Namespace licensing
''' <summary>
''' Serializable is for binary formatters. XmlSerializer instead writes the public fields below and
''' needs the parameterless constructor.
''' </summary>
<Serializable()> Public Class BRILEVIOValidationState
    Implements IValidationState

    Public _HasUserID As Boolean
    Public _InstanceID As Guid
    Public _UserId As Guid

    Public _ComponentsLoaded As Boolean
    ''' <summary>
    ''' NonSerialized and private, so the component list is never written out. After a reload it is
    ''' Nothing even when _ComponentsLoaded was stored as True.
    ''' </summary>
    <NonSerialized()> Private _Components As ReadOnlyCollection(Of ComponentInfo)

    Public _SessionDuration As TimeSpan

    Public _Registered As Boolean
    Public _FailedRegistrationTimes As List(Of DateTime)
    Public _RegisteredAt As Nullable(Of DateTime)
    Public _FirstLaunchTime As DateTime
    Public _FailedValidationTimes As List(Of DateTime)
    Public _LastSuccessfulValidationTime As Nullable(Of DateTime)
    Public _LastValidationStatus As Integer
    Public _Features As List(Of String)
    Public _GracePeriodForValidationFailures As TimeSpan

    Public _Name As String
    Public _Email As String
    Public _Organization As String
    Public _PhoneNum As String

    ''' <summary>
    ''' The contact properties carry XmlIgnore so each value is written only once, through its
    ''' public field.
    ''' </summary>
    <XmlIgnore()> Public Property Organization As String
        Get
            Return _Organization
        End Get
        Set(value As String)
            _Organization = value
        End Set
    End Property

    <XmlIgnore()> Public Property PhoneNUm As String
        Get
            Return _PhoneNum
        End Get
        Set(value As String)
            _PhoneNum = value
        End Set
    End Property

    <XmlIgnore()> Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    <XmlIgnore()> Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Public ReadOnly Property InstanceId As Guid Implements IValidationState.InstanceId
        Get
            Return _InstanceID
        End Get
    End Property

    Public ReadOnly Property HasUserId As Boolean Implements IValidationState.HasUserId
        Get
            Return _HasUserID
        End Get
    End Property

    Public ReadOnly Property UserId As Guid Implements IValidationState.UserId
        Get
            Return _UserId
        End Get
    End Property

    Public ReadOnly Property ComponentsLoaded As Boolean Implements IValidationState.ComponentsLoaded
        Get
            Return _ComponentsLoaded
        End Get
    End Property

    Public ReadOnly Property Components As ReadOnlyCollection(Of ComponentInfo) Implements IValidationState.Components
        Get
            ' A reloaded copy has no component list, so return an empty one rather than Nothing.
            If _Components Is Nothing Then
                Return New ReadOnlyCollection(Of ComponentInfo)(New List(Of ComponentInfo))
            Else
                Return _Components
            End If
        End Get
    End Property

    Public ReadOnly Property SessionDuration As TimeSpan Implements IValidationState.SessionDuration
        Get
            Return _SessionDuration
        End Get
    End Property

    Public ReadOnly Property Registered As Boolean Implements IControlState.Registered
        Get
            Return _Registered
        End Get
    End Property

    Public ReadOnly Property FailedRegistrationTimes As ReadOnlyCollection(Of Date) Implements IControlState.FailedRegistrationTimes
        Get
            ' ReadOnlyCollection wraps the list without copying it. A Nothing list throws
            ' ArgumentNullException, so this fails until the constructor or deserialization has
            ' set the field.
            Return New ReadOnlyCollection(Of DateTime)(_FailedRegistrationTimes)
        End Get
    End Property

    Public ReadOnly Property RegisteredAt As Date? Implements IControlState.RegisteredAt
        Get
            Return _RegisteredAt
        End Get
    End Property

    Public ReadOnly Property FirstLaunchTime As Date Implements IControlState.FirstLaunchTime
        Get
            Return _FirstLaunchTime
        End Get
    End Property

    Public ReadOnly Property FailedValidationTimes As ReadOnlyCollection(Of Date) Implements IControlState.FailedValidationTimes
        Get
            Return New ReadOnlyCollection(Of DateTime)(_FailedValidationTimes)
        End Get
    End Property

    Public ReadOnly Property LastSuccessfulValidationTime As Date? Implements IControlState.LastSuccessfulValidationTime
        Get
            Return _LastSuccessfulValidationTime
        End Get
    End Property

    Public ReadOnly Property LastValidationStatus As Integer Implements IControlState.LastValidationStatus
        Get
            Return _LastValidationStatus
        End Get
    End Property

    Public ReadOnly Property Features As ReadOnlyCollection(Of String) Implements IControlState.Features
        Get
            Return New ReadOnlyCollection(Of String)(_Features)
        End Get
    End Property

    Public ReadOnly Property GracePeriodForValidationFailures As TimeSpan Implements IControlState.GracePeriodForValidationFailures
        Get
            Return _GracePeriodForValidationFailures
        End Get
    End Property

    ''' <summary>
    ''' Entitlements, offline checkouts, offline sessions and feature groups are not kept. Each read
    ''' returns a new empty collection.
    ''' </summary>
    Public ReadOnly Property ComponentEntitlementsLoaded As Boolean Implements IControlState.ComponentEntitlementsLoaded
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ComponentEntitlements As ReadOnlyCollection(Of ComponentEntitlementInfo) Implements IControlState.ComponentEntitlements
        Get
            Return New ReadOnlyCollection(Of ComponentEntitlementInfo)(New ComponentEntitlementInfo() {})
        End Get
    End Property

    Public ReadOnly Property OfflineCheckouts As ReadOnlyCollection(Of OfflineCheckoutInfo) Implements IValidationState.OfflineCheckouts
        Get
            Return New ReadOnlyCollection(Of OfflineCheckoutInfo)(New OfflineCheckoutInfo() {})
        End Get
    End Property

    Public ReadOnly Property OfflineTokenCheckouts As ReadOnlyCollection(Of OfflineTokenCheckoutInfo) Implements IValidationState.OfflineTokenCheckouts
        Get
            Return New ReadOnlyCollection(Of OfflineTokenCheckoutInfo)(New OfflineTokenCheckoutInfo() {})
        End Get
    End Property

    Public ReadOnly Property OfflineSessions As ReadOnlyCollection(Of OfflineSessionInfo) Implements IValidationState.OfflineSessions
        Get
            Return New ReadOnlyCollection(Of OfflineSessionInfo)(New OfflineSessionInfo() {})
        End Get
    End Property

    Public ReadOnly Property FeatureGroups As ReadOnlyCollection(Of String) Implements IControlState.FeatureGroups
        Get
            Return New ReadOnlyCollection(Of String)(New String() {})
        End Get
    End Property


    ''' <summary>
    ''' Snapshots a live state for storage. The time and feature lists are copied with ToList, so
    ''' later changes to the source do not reach this copy.
    ''' </summary>
    Public Sub New(ByVal state As IValidationState)
        Me._HasUserID = state.HasUserId
        Me._InstanceID = state.InstanceId
        Me._UserId = state.UserId
        Me._ComponentsLoaded = state.ComponentsLoaded
        ' Same collection object as the source, and it is lost when the copy is saved.
        Me._Components = state.Components
        Me._SessionDuration = state.SessionDuration
        Me._Registered = state.Registered
        Me._FailedRegistrationTimes = state.FailedRegistrationTimes.ToList
        Me._RegisteredAt = state.RegisteredAt
        Me._FirstLaunchTime = state.FirstLaunchTime
        Me._FailedValidationTimes = state.FailedValidationTimes.ToList
        Me._LastSuccessfulValidationTime = state.LastSuccessfulValidationTime
        Me._LastValidationStatus = state.LastValidationStatus
        Me._Features = state.Features.ToList
        Me._GracePeriodForValidationFailures = state.GracePeriodForValidationFailures

    End Sub

    ''' <summary>
    ''' XmlSerializer needs this. Every field keeps its default, including the Nothing lists, until
    ''' deserialization fills them.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
End Namespace
