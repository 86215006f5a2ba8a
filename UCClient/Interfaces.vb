Imports System.Drawing

Namespace Interfaces

    ''' <summary>How a destination checks out; StyleCheck marks a check of the style alone.</summary>
    <Flags()>
    Public Enum ValidationResult
        vrInvalid = 0
        vrValid = 1
        vrExtension = 2
        vrTelephone = 4
        vrEntity = 8
        vrNonEntity = 16
        vrNoEntry = 32
        vrNoCapability = 64
        StyleCheck = 128
        Success = vrValid
        Ok = vrValid
    End Enum

    ''' <summary>A part whose properties can be set by name.</summary>
    Public Interface IComponent
        Sub SetProperty(ByVal sProperty As String, ByVal value As Object)
    End Interface

    ''' <summary>An account device that the program loads: a telephony, messaging or contacts source.</summary>
    Public Interface IDevice
        Inherits IComponent
        Event DeviceEvent(ByVal xPacket As dbPacket)
        Event PendingEvent(ByVal Result As dbResult)
        Property Id() As String
        Property Disabled() As Boolean
        Property State() As String
        Function Initialize(ByVal Config As dbPacket) As dbResult
        Function Load() As dbResult
        Function Unload() As dbResult
        Function Configure(ByVal Config As dbPacket) As dbResult
        Function GetProperty(ByVal sProperty As String) As Object
        Function GetPicture(ByVal sPicture As String, ByVal sState As String) As Image
        Function GetPicture(ByVal sPicture As String) As Image
        Function Search(ByVal sType As String, ByVal Filter As dbPacket) As dbResult
        Function Delete(ByVal sType As String, ByVal sEntityId As String) As dbResult
        Function CacheStart(ByVal sType As String) As dbResult
        Function CacheStop() As dbResult
        Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        Function DoAction(ByVal sAction As String, ByVal sContactId As String) As dbResult
        Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult
    End Interface

    Public Interface IDeviceContacts
        Inherits IDevice
        Function CacheRecord() As dbResult
        Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult
    End Interface

    Public Interface IDeviceTelephony
        Inherits IDevice
        ReadOnly Property ActiveConnectionId() As String
        ReadOnly Property RingingConnectionId() As String
        ReadOnly Property HeldConnectionId() As String
        ReadOnly Property ConnectedConnectionId() As String
        ReadOnly Property ConnectionsCount() As Integer
        Default ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer
        Function GetConnection(ByVal ConnectionId As String) As dbPacket
        Function GetConnection(ByRef iIndex As Integer) As dbPacket
        Function GetConnectionId(ByVal sState As String) As String
        Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult
        Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult
        Function Pickup(ByVal sNumber As String) As dbResult
        Function Answer(ByVal ConnectionId As String) As dbResult
        Function Hangup(ByVal ConnectionId As String) As dbResult
        Function Hold(ByVal ConnectionId As String) As dbResult
        Function Unhold(ByVal ConnectionId As String) As dbResult
        Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult
        Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult
        Function RecordStop(ByVal ConnectionId As String) As dbResult
        Function RecordSuspend(ByVal ConnectionId As String) As dbResult
        Function RecordResume(ByVal ConnectionId As String) As dbResult
        Function MonitorPeer(ByVal sId As String) As dbResult
        Function UnmonitorPeer(ByVal sId As String) As dbResult
        Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult
        Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult
    End Interface

    Public Interface IDeviceMessaging
        Inherits IDevice
        Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult
        Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
        Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
        Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult
        Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult
        Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult
    End Interface

    Public Interface IDevicePeers
        Inherits IDevice
        Event PeerEvent(ByVal Vars As dbPacket)
        Function GetPeer(ByVal sId As String) As dbPacket
        Function GetPeers(ByVal Filter As dbPacket) As dbPacket
        Function GetPeers() As dbPacket
        Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As dbResult
        Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As dbResult
    End Interface

    Public Interface IDeviceCalendar
        Inherits IDevice
        Function GetAppointments(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult
    End Interface

    Public Interface IDeviceTasks
        Inherits IDevice
        Function GetTasks(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult
    End Interface

    Public Interface IDeviceSocial
        Inherits IDevice
    End Interface

    ''' <summary>A branding library: images, numbers, colours and texts by name.</summary>
    Public Interface IBranding
        Function GetImage(ByVal sName As String, ByVal oDefault As Object) As Object
        Function GetInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer
        Function GetColor(ByVal sName As String, ByVal cDefault As Color) As Color
        Function GetText(ByVal sName As String, ByVal sDefault As String) As String
    End Interface

End Namespace
