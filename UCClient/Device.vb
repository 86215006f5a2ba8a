Imports System.Drawing
Imports System.Threading
Imports UCClient.Interfaces

''' <summary>All the loaded accounts as one device. Telephony goes to the account that holds the
''' connection ("*" is the active one) or to the dial device; the threads of every messaging account
''' are listed, and a thread's messages, a send in it and a read mark go to the account it came from
''' (else the main one); peers go to the first account that has them; a contact id "deviceId:contactId"
''' to that device. The accounts' events come out as its own. A new call's number is looked up in the
''' contact accounts: a contact found is kept under Call\CallerContact\Data\Device&lt;id&gt; (or
''' CalledContact) and the call is raised again with UpdatedDeviceId and the EventAction flags set on it
''' so far. Events are raised one at a time.</summary>
Public Class Device
    Implements IDevice, IDeviceTelephony, IDeviceMessaging, IDevicePeers

    Public Event DeviceEvent(ByVal xPacket As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(ByVal Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(ByVal Vars As dbPacket) Implements IDevicePeers.PeerEvent

    Private ReadOnly m_Accounts As New List(Of IDevice)
    Private ReadOnly m_Owner As New Dictionary(Of String, IDeviceTelephony)
    Private ReadOnly m_Extra As New Dictionary(Of String, dbPacket)
    Private ReadOnly m_MessageOwner As New Dictionary(Of String, IDeviceMessaging)
    Private m_DialDeviceId As String = ""
    Private ReadOnly m_RaiseLock As New Object
    Private m_Id As String = "Device"
    Private m_Disabled As Boolean

#Region " Accounts "
    Public Sub AddAccount(ByVal oDevice As IDevice)
        SyncLock m_Accounts
            If m_Accounts.Contains(oDevice) Then Return
            m_Accounts.Add(oDevice)
        End SyncLock
        AddHandler oDevice.DeviceEvent, Sub(xPacket) Account_DeviceEvent(oDevice, xPacket)
        AddHandler oDevice.PendingEvent, Sub(Result) RaiseEvent PendingEvent(Result)
        If TypeOf oDevice Is IDevicePeers Then AddHandler CType(oDevice, IDevicePeers).PeerEvent, Sub(Vars) RaiseEvent PeerEvent(Vars)
    End Sub

    Public Sub RemoveAccount(ByVal oDevice As IDevice)
        SyncLock m_Accounts
            m_Accounts.Remove(oDevice)
        End SyncLock
    End Sub

    Private Function Accounts(Of T)() As List(Of T)
        SyncLock m_Accounts
            Return m_Accounts.OfType(Of T)().ToList()
        End SyncLock
    End Function

    ''' <summary>The dial device: the one chosen with DialDeviceId, else the first telephony account.</summary>
    Private ReadOnly Property Phone() As IDeviceTelephony
        Get
            Dim oPhones As List(Of IDeviceTelephony) = Accounts(Of IDeviceTelephony)()
            Return If(oPhones.FirstOrDefault(Function(d) d.Id = m_DialDeviceId), oPhones.FirstOrDefault())
        End Get
    End Property

    Private ReadOnly Property Main() As IDevice
        Get
            Return If(CType(Phone, IDevice), Accounts(Of IDevice)().FirstOrDefault())
        End Get
    End Property

    ''' <summary>The account that holds the connection; "*" becomes the active connection's id.</summary>
    Private Function PhoneOf(ByRef sConnectionId As String) As IDeviceTelephony
        If sConnectionId = "*" OrElse sConnectionId = "" Then
            For Each oPhone As IDeviceTelephony In Accounts(Of IDeviceTelephony)()
                If oPhone.ActiveConnectionId <> "" Then
                    sConnectionId = oPhone.ActiveConnectionId
                    Return oPhone
                End If
            Next
            Return Phone
        End If
        SyncLock m_Owner
            If m_Owner.ContainsKey(sConnectionId) Then Return m_Owner(sConnectionId)
        End SyncLock
        Return Phone
    End Function

    Private Function NoDevice() As dbResult
        Return New dbResult("FAILURE", "NOENTITY", "No device")
    End Function

    ''' <summary>The account of a composite id "deviceId:contactId", the id cut to the contact's part.</summary>
    Private Function AccountOf(ByRef sId As String) As IDevice
        Dim i As Integer = InStr(sId, ":")
        If i > 0 Then
            Dim sDeviceId As String = Left(sId, i - 1)
            Dim oDevice As IDevice = Accounts(Of IDevice)().FirstOrDefault(Function(d) d.Id = sDeviceId)
            If oDevice IsNot Nothing Then
                sId = Mid(sId, i + 1)
                Return oDevice
            End If
        End If
        Return If(Accounts(Of IDeviceContacts)().FirstOrDefault(Function(d) d Is Main), Main)
    End Function
#End Region

#Region " Events and the contact lookup "
    Private Sub Account_DeviceEvent(ByVal oDevice As IDevice, ByVal xPacket As dbPacket)
        Dim sEvent As String = UCase(CStr(xPacket.Value("Event")))
        Dim sId As String = xPacket.Id
        If sEvent = "CONNECTIONUPDATE" AndAlso TypeOf oDevice Is IDeviceTelephony Then
            Dim bNew As Boolean
            SyncLock m_Owner
                bNew = Not m_Owner.ContainsKey(sId)
                m_Owner(sId) = CType(oDevice, IDeviceTelephony)
                If bNew Then m_Extra(sId) = New dbPacket("Extra")
                xPacket.Merge(m_Extra(sId))
            End SyncLock
            If bNew Then ThreadPool.QueueUserWorkItem(Sub() LookUpContact(sId, xPacket.Clone()))
        ElseIf sEvent = "CONNECTIONREMOVE" Then
            SyncLock m_Owner
                If m_Extra.ContainsKey(sId) Then xPacket.Merge(m_Extra(sId))
                m_Owner.Remove(sId)
                m_Extra.Remove(sId)
            End SyncLock
        End If
        SyncLock m_RaiseLock
            RaiseEvent DeviceEvent(xPacket)
        End SyncLock
    End Sub

    ''' <summary>Searches the contact accounts for the other party's number; the first contact each
    ''' finds is kept on the call, which is raised again with UpdatedDeviceId.</summary>
    Private Sub LookUpContact(ByVal sConnectionId As String, ByVal xConnection As dbPacket)
        Dim sParty As String = If(Left(CStr(xConnection.Value("Direction")) & "x", 1) = "O", "CalledContact", "CallerContact")
        Dim sTel As String = CStr(xConnection.Value("Call\" & sParty & "\Tel"))
        If DigitsOnly(sTel) = "" Then Return
        For Each oContacts As IDeviceContacts In Accounts(Of IDeviceContacts)()
            Dim Result As dbResult = oContacts.Search("CONTACT", New dbPacket("Filter", "Telephone=" & sTel & ",MaxRows=1"))
            If Result Is Nothing OrElse Not Result.Success OrElse Not Result.FirstEntity.Valid() Then Continue For
            SyncLock m_Owner
                If Not m_Extra.ContainsKey(sConnectionId) Then Return
                m_Extra(sConnectionId).SubPacket("Call\" & sParty & "\Data\Device" & oContacts.Id, True) = Result.FirstEntity
            End SyncLock
            Dim xUpdate As dbPacket = GetConnection(sConnectionId)
            If xUpdate Is Nothing OrElse Not xUpdate.Valid() Then Return
            xUpdate.Value("Event") = "CONNECTIONUPDATE"
            xUpdate.Value("UpdatedDeviceId") = oContacts.Id
            SyncLock m_RaiseLock
                RaiseEvent DeviceEvent(xUpdate)
            End SyncLock
        Next
    End Sub

    Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String
        SyncLock m_Owner
            If m_Extra.ContainsKey(ConnId) AndAlso m_Extra(ConnId).HasValue(sValueName) Then Return CStr(m_Extra(ConnId).Value(sValueName))
        End SyncLock
        Dim xConnection As dbPacket = GetConnection(ConnId)
        Return If(xConnection Is Nothing, "", CStr(xConnection.Value(sValueName)))
    End Function

    Public Sub SetConnectionValue(ByVal ConnId As String, ByVal sValueName As String, ByVal sValue As String)
        SyncLock m_Owner
            If m_Extra.ContainsKey(ConnId) Then m_Extra(ConnId).Value(sValueName) = sValue
        End SyncLock
    End Sub
#End Region

#Region " IDevice "
    Public Property Id() As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(ByVal value As String)
            m_Id = value
        End Set
    End Property

    Public Property Disabled() As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(ByVal value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public Property State() As String Implements IDevice.State
        Get
            Return If(Main Is Nothing, "", Main.State)
        End Get
        Set(ByVal value As String)
            If Main IsNot Nothing Then Main.State = value
        End Set
    End Property

    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements IDevice.Initialize
        Return New dbResult("SUCCESS")
    End Function

    Public Function Load() As dbResult Implements IDevice.Load
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>Unloads every account.</summary>
    Public Function Unload() As dbResult Implements IDevice.Unload
        For Each oDevice As IDevice In Accounts(Of IDevice)()
            oDevice.Unload()
        Next
        Return New dbResult("SUCCESS")
    End Function

    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements IDevice.Configure
        Return If(Main Is Nothing, NoDevice(), Main.Configure(Config))
    End Function

    Public Function GetProperty(ByVal sProperty As String) As Object Implements IDevice.GetProperty
        If UCase(sProperty) = "DIALDEVICEID" Then Return If(Phone Is Nothing, "", Phone.Id)
        Return If(Main Is Nothing, Nothing, Main.GetProperty(sProperty))
    End Function

    ''' <summary>DialDeviceId chooses the dial device; anything else goes to every account.</summary>
    Public Sub SetProperty(ByVal sProperty As String, ByVal value As Object) Implements IDevice.SetProperty
        If UCase(sProperty) = "DIALDEVICEID" Then
            m_DialDeviceId = CStr(value)
            Return
        End If
        For Each oDevice As IDevice In Accounts(Of IDevice)()
            oDevice.SetProperty(sProperty, value)
        Next
    End Sub

    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As Image Implements IDevice.GetPicture
        Return If(Main Is Nothing, Nothing, Main.GetPicture(sPicture, sState))
    End Function

    Public Function GetPicture(ByVal sPicture As String) As Image Implements IDevice.GetPicture
        Return If(Main Is Nothing, Nothing, Main.GetPicture(sPicture))
    End Function

    Public Function Search(ByVal sType As String, ByVal Filter As dbPacket) As dbResult Implements IDevice.Search
        Return If(Main Is Nothing, NoDevice(), Main.Search(sType, Filter))
    End Function

    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As dbResult Implements IDevice.Delete
        Dim oDevice As IDevice = AccountOf(sEntityId)
        Return If(oDevice Is Nothing, NoDevice(), oDevice.Delete(sType, sEntityId))
    End Function

    Public Function CacheStart(ByVal sType As String) As dbResult Implements IDevice.CacheStart
        Return If(Main Is Nothing, NoDevice(), Main.CacheStart(sType))
    End Function

    Public Function CacheStop() As dbResult Implements IDevice.CacheStop
        Return If(Main Is Nothing, NoDevice(), Main.CacheStop())
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult Implements IDevice.DoAction
        Dim oDevice As IDevice = AccountOf(sContactId)
        Return If(oDevice Is Nothing, NoDevice(), oDevice.DoAction(sAction, sContactId, xValues))
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As dbResult Implements IDevice.DoAction
        Return DoAction(sAction, sContactId, Nothing)
    End Function

    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult Implements IDevice.GetContactData
        Dim oDevice As IDevice = AccountOf(sContactId)
        Return If(oDevice Is Nothing, NoDevice(), oDevice.GetContactData(sType, sContactId))
    End Function
#End Region

#Region " IDeviceTelephony "
    Public ReadOnly Property ActiveConnectionId() As String Implements IDeviceTelephony.ActiveConnectionId
        Get
            Return FirstId(Function(d) d.ActiveConnectionId)
        End Get
    End Property

    Public ReadOnly Property RingingConnectionId() As String Implements IDeviceTelephony.RingingConnectionId
        Get
            Return FirstId(Function(d) d.RingingConnectionId)
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId() As String Implements IDeviceTelephony.HeldConnectionId
        Get
            Return FirstId(Function(d) d.HeldConnectionId)
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId() As String Implements IDeviceTelephony.ConnectedConnectionId
        Get
            Return FirstId(Function(d) d.ConnectedConnectionId)
        End Get
    End Property

    Private Function FirstId(ByVal oGet As Func(Of IDeviceTelephony, String)) As String
        Return If(Accounts(Of IDeviceTelephony)().Select(oGet).FirstOrDefault(Function(s) s <> ""), "")
    End Function

    Public ReadOnly Property ConnectionsCount() As Integer Implements IDeviceTelephony.ConnectionsCount
        Get
            Return Accounts(Of IDeviceTelephony)().Sum(Function(d) d.ConnectionsCount)
        End Get
    End Property

    Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer Implements IDeviceTelephony.ConnectionIndex
        Get
            Return If(PhoneOf(sId) Is Nothing, -1, PhoneOf(sId).ConnectionIndex(sId))
        End Get
    End Property

    ''' <summary>The connection as its account has it, with the values kept here (contacts found,
    ''' EventAction and AppAction flags); Nothing when no account holds it.</summary>
    Public Function GetConnection(ByVal ConnectionId As String) As dbPacket Implements IDeviceTelephony.GetConnection
        Dim oPhone As IDeviceTelephony = PhoneOf(ConnectionId)
        If oPhone Is Nothing Then Return Nothing
        Dim xConnection As dbPacket = oPhone.GetConnection(ConnectionId)
        If xConnection Is Nothing OrElse Not xConnection.Valid() Then Return xConnection
        xConnection = xConnection.Clone()
        SyncLock m_Owner
            If m_Extra.ContainsKey(ConnectionId) Then xConnection.Merge(m_Extra(ConnectionId))
        End SyncLock
        Return xConnection
    End Function

    Public Function GetConnection(ByRef iIndex As Integer) As dbPacket Implements IDeviceTelephony.GetConnection
        Return If(Phone Is Nothing, Nothing, Phone.GetConnection(iIndex))
    End Function

    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Return FirstId(Function(d) d.GetConnectionId(sState))
    End Function

    Public Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult Implements IDeviceTelephony.MakeCall
        Return If(Phone Is Nothing, NoDevice(), Phone.MakeCall(sNumber, sCustom))
    End Function

    Public Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.Feature
        Return If(Phone Is Nothing, NoDevice(), Phone.Feature(sCode, sState))
    End Function

    Public Function Pickup(ByVal sNumber As String) As dbResult Implements IDeviceTelephony.Pickup
        Return If(Phone Is Nothing, NoDevice(), Phone.Pickup(sNumber))
    End Function

    ''' <summary>Runs a call command on the account that holds the connection.</summary>
    Private Function OnCall(ByVal ConnectionId As String, ByVal oCommand As Func(Of IDeviceTelephony, String, dbResult)) As dbResult
        Dim oPhone As IDeviceTelephony = PhoneOf(ConnectionId)
        Return If(oPhone Is Nothing, NoDevice(), oCommand(oPhone, ConnectionId))
    End Function

    Public Function Answer(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Answer
        Return OnCall(ConnectionId, Function(d, s) d.Answer(s))
    End Function

    Public Function Hangup(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hangup
        Return OnCall(ConnectionId, Function(d, s) d.Hangup(s))
    End Function

    Public Function Hold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hold
        Return OnCall(ConnectionId, Function(d, s) d.Hold(s))
    End Function

    Public Function Unhold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Unhold
        Return OnCall(ConnectionId, Function(d, s) d.Unhold(s))
    End Function

    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferBlind
        Return OnCall(ConnectionId, Function(d, s) d.TransferBlind(s, Number))
    End Function

    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.TransferVM
        Return OnCall(ConnectionId, Function(d, s) d.TransferVM(s, Number))
    End Function

    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.Deflect
        Return OnCall(ConnectionId, Function(d, s) d.Deflect(s, Number))
    End Function

    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.SetupTransfer
        Return OnCall(ConnectionId, Function(d, s) d.SetupTransfer(s, Number))
    End Function

    Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.SetupConference
        Return OnCall(ConnectionId, Function(d, s) d.SetupConference(s, Number))
    End Function

    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferCancel
        Return OnCall(ConnectionId, Function(d, s) d.TransferCancel(s, ConsultId))
    End Function

    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferComplete
        Return OnCall(ConnectionId, Function(d, s) d.TransferComplete(s, ConsultId))
    End Function

    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
        Return OnCall(ConnectionId, Function(d, s) d.ConferenceComplete(s, ConsultId))
    End Function

    Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
        Return OnCall(ConnectionId, Function(d, s) d.SendDTMF(s, DTMF))
    End Function

    Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
        Return OnCall(ConnectionId, Function(d, s) d.RecordStart(s, Filename))
    End Function

    Public Function RecordStop(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
        Return OnCall(ConnectionId, Function(d, s) d.RecordStop(s))
    End Function

    Public Function RecordSuspend(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
        Return OnCall(ConnectionId, Function(d, s) d.RecordSuspend(s))
    End Function

    Public Function RecordResume(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
        Return OnCall(ConnectionId, Function(d, s) d.RecordResume(s))
    End Function

    Public Function MonitorPeer(ByVal sId As String) As dbResult Implements IDeviceTelephony.MonitorPeer
        Return If(Phone Is Nothing, NoDevice(), Phone.MonitorPeer(sId))
    End Function

    Public Function UnmonitorPeer(ByVal sId As String) As dbResult Implements IDeviceTelephony.UnmonitorPeer
        Return If(Phone Is Nothing, NoDevice(), Phone.UnmonitorPeer(sId))
    End Function

    Public Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Return If(Phone Is Nothing, NoDevice(), Phone.GetCalls(Filter, iMaxRows, iPageNo))
    End Function

    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult Implements IDeviceTelephony.Save, IDeviceMessaging.Save
        Return If(Phone Is Nothing, NoDevice(), Phone.Save(sType, sEntityId, xValues))
    End Function

    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult Implements IDeviceTelephony.ValidateDestination, IDeviceMessaging.ValidateDestination
        Return If(Phone Is Nothing, ValidationResult.vrNoCapability, Phone.ValidateDestination(sDestination, bStyleOnly))
    End Function
#End Region

#Region " IDeviceMessaging and IDevicePeers "
    Private ReadOnly Property Messenger() As IDeviceMessaging
        Get
            Dim oAll As List(Of IDeviceMessaging) = Accounts(Of IDeviceMessaging)()
            Return If(oAll.FirstOrDefault(Function(d) d Is Main), oAll.FirstOrDefault())
        End Get
    End Property

    ''' <summary>The account that a thread or message came from, else the main messaging account.</summary>
    Private Function MessengerOf(ByVal sId As String) As IDeviceMessaging
        SyncLock m_MessageOwner
            If sId <> "" AndAlso m_MessageOwner.ContainsKey(sId) Then Return m_MessageOwner(sId)
        End SyncLock
        Return Messenger
    End Function

    ''' <summary>Notes the account as the owner of the threads and messages of its result.</summary>
    Private Function Owned(ByVal oAccount As IDeviceMessaging, ByVal Result As dbResult) As dbResult
        If Result Is Nothing OrElse Not Result.Success Then Return Result
        SyncLock m_MessageOwner
            For Each xMessage As dbPacket In Result.Entities
                m_MessageOwner(xMessage.Id) = oAccount
                m_MessageOwner(CStr(xMessage.Value("ThreadMessageId"))) = oAccount
            Next
        End SyncLock
        Return Result
    End Function

    Private ReadOnly Property Peers() As IDevicePeers
        Get
            Dim oAll As List(Of IDevicePeers) = Accounts(Of IDevicePeers)()
            Return If(oAll.FirstOrDefault(Function(d) d Is Main), oAll.FirstOrDefault())
        End Get
    End Property

    Public Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Dim oAccount As IDeviceMessaging = MessengerOf(CStr(Packet.Value("ThreadMessageId")))
        Return If(oAccount Is Nothing, NoDevice(), oAccount.SendMessage(Destination, Packet))
    End Function

    ''' <summary>The threads of every messaging account, one after another; a failure only when none has any.</summary>
    Public Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Dim Result As dbResult = NoDevice()
        Dim xAll As New dbPacket("Packet")
        Dim xEntities As dbPacket = xAll.SubPacket("Entities", True)
        Dim bAny As Boolean
        For Each oAccount As IDeviceMessaging In Accounts(Of IDeviceMessaging)()
            Dim oThreads As dbResult = Owned(oAccount, oAccount.GetThreads(If(Filter Is Nothing, Nothing, Filter.Clone()), iMaxRows, iPageNo))
            If oThreads Is Nothing Then Continue For
            If Not oThreads.Success Then
                If Not bAny Then Result = oThreads
                Continue For
            End If
            bAny = True
            For Each xThread As dbPacket In oThreads.Entities
                xEntities.Append(xThread)
            Next
        Next
        Return If(bAny, New dbResult("SUCCESS", xAll), Result)
    End Function

    Public Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Return GetThreads(Filter, iMaxRows, 1)
    End Function

    Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        Dim oAccount As IDeviceMessaging = MessengerOf(If(Filter Is Nothing, "", CStr(Filter.Value("ThreadMessageId"))))
        Return If(oAccount Is Nothing, NoDevice(), Owned(oAccount, oAccount.GetMessages(Filter, iMaxRows, iPageNo)))
    End Function

    Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        Return GetMessages(Filter, iMaxRows, 1)
    End Function

    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult Implements IDeviceMessaging.SetRead
        Dim oAccount As IDeviceMessaging = MessengerOf(sMessageId)
        Return If(oAccount Is Nothing, NoDevice(), oAccount.SetRead(sEntityType, sMessageId, bRead))
    End Function

    Public Function GetPeer(ByVal sId As String) As dbPacket Implements IDevicePeers.GetPeer
        Return If(Peers Is Nothing, Nothing, Peers.GetPeer(sId))
    End Function

    Public Function GetPeers(ByVal Filter As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Return If(Peers Is Nothing, Nothing, Peers.GetPeers(Filter))
    End Function

    Public Function GetPeers() As dbPacket Implements IDevicePeers.GetPeers
        Return If(Peers Is Nothing, Nothing, Peers.GetPeers())
    End Function

    Public Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As dbResult Implements IDevicePeers.AcceptPeer
        Return If(Peers Is Nothing, NoDevice(), Peers.AcceptPeer(sShortName, bAccept))
    End Function

    Public Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As dbResult Implements IDevicePeers.RequestPeer
        Return If(Peers Is Nothing, NoDevice(), Peers.RequestPeer(sShortName, sMessage))
    End Function
#End Region

End Class
