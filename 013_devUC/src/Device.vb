Option Strict Off
Option Explicit On

Imports System.Collections
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.IO
Imports UCCLient

''' <summary>
''' One instance serves one configured device, or a comma list of short names, and implements all
''' five device interfaces itself. Telephony, messaging, peer and contact calls therefore share one
''' session, one entity and one connection table.
''' </summary>
Public Class Device : Implements UCClient.Interfaces.IDevice, UCClient.Interfaces.IDeviceTelephony, UCClient.Interfaces.IDeviceMessaging, UCClient.Interfaces.IDevicePeers, UCClient.Interfaces.IDeviceContacts

  ''' <summary>
  ''' Set by the error handlers in Load and Unload. Load treats any non-empty value at its end as a
  ''' failed load and then withholds READY. GetProperty("ERROR") returns it.
  ''' </summary>
  Protected m_Error As String                                          'Last Error
  Protected m_Id As String = ""                                        'object Id
  ''' <summary>
  ''' Holds MISSING until the first state update. PostStateEvent stores it upper-cased and compares
  ''' each new state against it to suppress repeats.
  ''' </summary>
  Protected m_State As String = "MISSING"                              'object state (available/ready etc)
  ''' <summary>
  ''' Overwritten by every PostStateEvent and by SetProperty("USERSTATE"). When it is empty,
  ''' GetProperty("USERSTATE") reports AVAILABLE.
  ''' </summary>
  Protected m_UserState As String = "UNKNOWN"
  Protected m_Config As New UCClient.dbPacket("Configuration")         'object config
  ''' <summary>
  ''' Load returns at once only when m_Ready is True and m_ConfigChanged is False. InitializeBase
  ''' raises m_ConfigChanged whenever a configuration different from the stored one arrives, which
  ''' forces a full reload.
  ''' </summary>
  Protected m_Ready As Boolean = False                                 'device is loaded and ready
  Protected m_ConfigChanged As Boolean = False                         'Configuration changed before load
  Protected m_Log As New UCClient.dbPacket("Log")                      'object Log


  ''' <summary>
  ''' Filled in Load from the equipment record. AddCallActions reads flags such as Answer, Deflect,
  ''' Conference and SendDTMF from it, each with its own default, so an empty packet leaves those
  ''' defaults in force.
  ''' </summary>
  Protected m_Capabilities As New UCClient.dbPacket("Capabilities")    'Device Capabilities @ the switch 
  Protected m_Location As New UCClient.dbPacket("Location")            'Geographical location
  ''' <summary>
  ''' One sequence number is shared by every outgoing event. Each Post routine increments it and
  ''' wraps from 100000 back to 1, so the numbers run 1 to 100000 and the order at the wrap is
  ''' 99999, 100000, 1.
  ''' </summary>
  Private EventNo As Integer = 0
  Private m_Disabled As Boolean = False
  ''' <summary>
  ''' Set by Load when the Device setting holds a comma list. In that case PostStateEvent does not
  ''' wipe the connection table on ONHOOK, because the table then holds calls monitored for several
  ''' short names.
  ''' </summary>
  Private m_MultiDev As Boolean = False                                'Is multiple directory devices (including extensions)?
  ''' <summary>
  ''' These four ids are derived by SetActiveConnection after each connection event. AddCallActions
  ''' copies them into every Actions packet as the Hangup, Hold, Unhold and Answer targets.
  ''' </summary>
  Private m_ActiveConnectionId As String = ""
  Private m_RingingConnectionId As String = ""
  Private m_HeldConnectionId As String = ""
  Private m_ConnectedConnectionId As String = ""
  Private m_LastMeetingId As String = ""
  Private m_Meeting As New UCClient.dbPacket
  ''' <summary>
  ''' Connection table. Index 0 stays Nothing, and PostConnectionEvent searches only from 1, so real
  ''' slots start at 1. A cleared call leaves an empty Connection without an Id in its slot for
  ''' reuse, which is why every reader skips both Nothing and empty Ids.
  ''' </summary>
  Private Connections(0) As Connection
  Public Event DeviceEvent(ByVal xPacket As UCClient.dbPacket) Implements UCClient.Interfaces.IDevice.DeviceEvent
  Public Event PendingEvent(ByVal Result As UCClient.dbResult) Implements UCClient.Interfaces.IDevice.PendingEvent
  ''' <summary>
  ''' A single lock covers DeviceEvent, PeerEvent and PendingEvent, so subscribers never run two
  ''' events at once. .NET monitors are re-entrant, so a handler that posts another event on the
  ''' same thread does not block.
  ''' </summary>
  Private syncDeviceEvent As New Object

  Public Property Id As String Implements UCClient.Interfaces.IDevice.Id
    Get
      Id = m_Id
    End Get
    Set(ByVal value As String)
      m_Id = value
    End Set
  End Property

  Public Property Disabled As Boolean Implements UCClient.Interfaces.IDevice.Disabled
    Get
      Disabled = m_Disabled
    End Get
    Set(ByVal value As Boolean)
      m_Disabled = value
    End Set
  End Property

#Region " Synchronous " 'Synchronous behavior is typically diplayed on the client
#Region " Connection Handling "
  Public ReadOnly Property ActiveConnectionId As String Implements UCClient.Interfaces.IDeviceTelephony.ActiveConnectionId
    Get
      ActiveConnectionId = m_ActiveConnectionId
    End Get
  End Property

  Public ReadOnly Property RingingConnectionId As String Implements UCClient.Interfaces.IDeviceTelephony.RingingConnectionId
    Get
      RingingConnectionId = m_RingingConnectionId
    End Get
  End Property

  Public ReadOnly Property HeldConnectionId As String Implements UCClient.Interfaces.IDeviceTelephony.HeldConnectionId
    Get
      HeldConnectionId = m_HeldConnectionId
    End Get
  End Property

  Public ReadOnly Property ConnectedConnectionId As String Implements UCClient.Interfaces.IDeviceTelephony.ConnectedConnectionId
    Get
      ConnectedConnectionId = m_ConnectedConnectionId
    End Get
  End Property

  Public Function GetConnection(ByVal ConnectionId As String) As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceTelephony.GetConnection
    GetConnection = GetConnection(ConnectionId, "")
  End Function

  ''' <summary>
  ''' Finds a connection by Id or, when the Id is empty or "*", takes the first slot whose State is
  ''' in the comma list State. It returns a clone with an Actions sub-packet, so callers never touch
  ''' the stored record. Both arguments are ByRef and are overwritten with the matched Id and State.
  ''' When an Id is given, State is not used as a filter; it only receives the connection's state.
  ''' Returns Nothing when no slot matches.
  ''' </summary>
  Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
    On Error GoTo Error_Handler
    Dim oPacket As UCClient.dbPacket
    'Keep it short: Either ConnectionID is present or State is.
    If ConnectionId = "*" Then ConnectionId = ""
    SyncLock Connections.SyncRoot
      For Each oConnection As Connection In Connections
        If Not oConnection Is Nothing Then
          If Len(oConnection.Id) Then
            If oConnection.Id = ConnectionId Then
              ConnectionId = oConnection.Id
              State = oConnection.Value("State")
              oPacket = oConnection.Clone
              AddCallActions(oPacket)
              Return New Connection(oPacket)
            ElseIf Len(ConnectionId) = 0 Then 'And State 
              ' The test appends a comma to both the list and the stored state. So "Held,HeldXfer"
              ' matches a stored HELDXFER, ignoring case, while a request for "HeldXfer" alone
              ' does not match a stored HELD. An empty State matches the first non-empty slot.
              If InStr(State & ",", oConnection.Value("State") & ",", vbTextCompare) Or Len(State) = 0 Then
                ConnectionId = oConnection.Id
                State = oConnection.Value("State")
                oPacket = oConnection.Clone
                AddCallActions(oPacket)
                Return New Connection(oPacket)
              End If
            End If
          End If
        End If
      Next oConnection
    End SyncLock
    Return Nothing
Error_Handler:
    DealError(Err.Description & " @ GetConnection")
    Resume Next
  End Function

  Public Property State() As String Implements UCClient.Interfaces.IDevice.State
    Get
      State = m_State
    End Get
    Set(ByVal Value As String)
      m_State = Value
    End Set
  End Property

  ' MUST be called from inside device CONNECT if needed
  Friend Function InitializeBase(ByVal Config As UCClient.dbPacket) As UCClient.dbResult
    ' When the passed configuration equals the stored one, the method returns without flagging a
    ' reload, so repeated Initialize calls are cheap. Otherwise it stores the new packet and sets
    ' m_ConfigChanged, so the next Load unloads and reloads. It replaces Nothing or an invalid
    ' packet with an empty Configuration packet.
    On Error GoTo Error_Handler

    'First, check if new and different configuration has been passed, otherwise return
    If Not m_Config Is Nothing Then
      'make sure devices configuration is up to date for uc deviec management
      If m_Config.Equals(Config) Then Return New UCClient.dbResult("SUCCESS")
    End If
    m_Config = Config
    m_ConfigChanged = True
    If m_Config Is Nothing OrElse Not m_Config.Valid Then
      m_Config = New UCClient.dbPacket("Configuration")
    End If
    ' An Id in the configuration wins. Without one, a new GUID becomes the account id stamped on
    ' every event, so each configuration change without an Id produces a new account id.
    m_Id = m_Config.Value("Id", GetGuid)

    'A different configuration has been passed... and it is not empty
    AppendLog("Initializing")
    Return New UCClient.dbResult("SUCCESS")
Error_Handler:
    DealError(Err.Description & " @ InitializeBase")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns the iIndex-th non-empty connection, counting from 1. This is the numbering
  ''' ConnectionIndex uses, so GetConnection(ConnectionIndex(id)) gives that connection. Example:
  ''' slots Nothing, a, empty, b put b at index 2. An index of 0, or one past the count, returns
  ''' Nothing.
  ''' </summary>
  Public Function GetConnection(ByRef iIndex As Integer) As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceTelephony.GetConnection
    On Error GoTo Error_Handler
    Dim iSeq As Integer
    Dim oConnection As Connection
    Dim oConnectionPacket As UCClient.dbPacket

    iSeq = 0
    ' if no iIndex is passed, look for ringing & connected & held connections
    ' if Index Is Passed - then match on index... starting at 1
    For Each oConnection In Connections
      If Not oConnection Is Nothing AndAlso Len(oConnection.Id) > 0 Then
        iSeq = iSeq + 1
        If iSeq = iIndex Then
          oConnectionPacket = oConnection.Clone
          AddCallActions(oConnectionPacket)
          Return New Connection(oConnectionPacket)
        End If
      End If
    Next oConnection
    Return Nothing
Error_Handler:
    DealError(Err.Description & " @ GetConnection (Index)")
    Resume Next
  End Function

  ''' <summary>
  ''' Counts only slots that have an Id. Slots freed by cleared calls stay in the array but are not
  ''' counted.
  ''' </summary>
  Public ReadOnly Property ConnectionsCount() As Integer Implements UCClient.Interfaces.IDeviceTelephony.ConnectionsCount
    Get
      On Error GoTo Error_Handler
      Dim iCntr As Integer
      Dim oConnection As Connection
      iCntr = 0
      SyncLock Connections.SyncRoot
        For Each oConnection In Connections
          If Not oConnection Is Nothing AndAlso Len(oConnection.Id) > 0 Then
            iCntr = iCntr + 1
          End If
        Next oConnection
      End SyncLock

      Return iCntr
Error_Handler:
      DealError(Err.Description & " @ ConnectionsCount")
      Resume Next
    End Get
  End Property

  ''' <summary>
  ''' Default property, so device("c1") gives the 1-based position of connection c1 among the
  ''' non-empty slots, or 0 when the id is unknown.
  ''' </summary>
  Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer Implements UCClient.Interfaces.IDeviceTelephony.ConnectionIndex
    Get
      On Error GoTo Error_Handler
      Dim iCntr As Integer
      Dim oConnection As Connection
      iCntr = 0

      SyncLock Connections.SyncRoot
        For Each oConnection In Connections
          If oConnection Is Nothing Then Continue For
          If Len(oConnection.Id) > 0 Then
            iCntr = iCntr + 1
            If oConnection.Id = sId Then
              Return iCntr
            End If
          End If
        Next oConnection
      End SyncLock
      Return 0
Error_Handler:
      DealError(Err.Description & " @ ConnectionIndex")
      Resume Next
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Wraps a device-internal notification as Event="Private" and puts the real name under
  ''' Private\Event. It stamps EventNo, fills AccountId only when it is missing, and raises the
  ''' packet like any other event.
  ''' </summary>
  Private Sub PostPrivateEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
    ' Differentiates between event which are booth synchronous and asynchronous and should not be handled by client and events that should be passed to client logic
    On Error GoTo Error_Handler
    If Vars Is Nothing Then Vars = New UCClient.dbPacket("Packet")
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "Private"
    Vars.Value("Private\Event") = sEvent
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostPrivateEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Common path for named events. It creates an empty packet when Vars is Nothing, numbers it and
  ''' sets Event. It fills AccountId with m_Id only when the caller left it empty, so a packet that
  ''' already names an account keeps it.
  ''' </summary>
  Friend Sub PostEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
    On Error GoTo Error_Handler
    If Vars Is Nothing Then Vars = New UCClient.dbPacket
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = sEvent
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Translates the text through QT, adds it to the log and raises an ERROR event whose Text is the
  ''' translated message.
  ''' </summary>
  Friend Sub PostEventError(ByVal sError As String)
    On Error GoTo Error_Handler
    Dim oEvent As UCClient.dbPacket
    oEvent = New UCClient.dbPacket

    sError = QT(sError)
    AppendLog(QT("Error:") & " " & sError)
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    oEvent.Value("EventNo") = EventNo
    oEvent.Value("Event") = "ERROR"
    oEvent.Value("Text") = sError
    If Len(oEvent.Value("AccountId")) = 0 Then oEvent.Value("AccountId") = m_Id
    RaiseDeviceEvent(oEvent)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostEventError")
    Resume Next
  End Sub

  ''' <summary>
  ''' Raises STATEUPDATE only when the upper-cased device state differs from m_State. The user state
  ''' is replaced on every update, so a call without sUserState leaves m_UserState empty.
  ''' </summary>
  Private Sub PostStateEvent(ByVal sDeviceState As String, Optional sUserState As String = "")
    On Error GoTo Error_Handler
    'on the client level translate from Base system state to client specific state
    'i.e if the device state is busy and the AgentState is logged out. Specific system state might display busy on shared devices.

    'No need to report on change of state that doesn't change state
    If m_State = UCase(sDeviceState) Then Exit Sub

    Dim oEvent As New UCClient.dbPacket("Packet")
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    oEvent.Value("EventNo") = EventNo
    oEvent.Value("Event") = "STATEUPDATE"
    m_State = UCase(sDeviceState)
    oEvent.Value("State") = m_State
    m_UserState = UCase(sUserState)
    oEvent.Value("UserState") = m_UserState
    If Len(oEvent.Value("AccountId")) = 0 Then oEvent.Value("AccountId") = m_Id
    'If the new state is ONHOOK it is possible either
    '   1. the telephone system reset and lost all its calls
    '   2. there was an error, some events were lost and all calls were removed without being notified
    'Check to se if the connections collection has something in it, and remove them   
    If sDeviceState = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then
      ' The ONHOOK test compares sDeviceState exactly as passed, while the repeat check above
      ' upper-cases it. Calls are flushed only for a single-device setup whose array has a slot
      ' beyond index 0. Each valid connection is raised as CONNECTIONREMOVE, then the array is cut
      ' back to the lone Nothing slot, and only then is STATEUPDATE raised.
      SyncLock Connections.SyncRoot
        For Each oConnection As Connection In Connections
          If Not oConnection Is Nothing AndAlso oConnection.Valid Then
            Dim oEvt As UCClient.dbPacket = oConnection.Clone()
            oEvt.Value("AccountId") = m_Id
            oEvt.Value("Event") = "CONNECTIONREMOVE"
            Me.EventNo = IIf(Me.EventNo = 100000, 1, Me.EventNo + 1)
            oEvt.Value("EventNo") = EventNo
            RaiseDeviceEvent(oEvt)
          End If
        Next oConnection

        ReDim Preserve Connections(0)
      End SyncLock
    End If

    RaiseDeviceEvent(oEvent)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostStateEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Core of connection tracking. It maps the incoming state to an event name, then finds or
  ''' allocates the slot for ConnId. It detects changed caller or called contact data and merges the
  ''' update into the stored record. On CLEARED it frees the slot. Finally it recomputes the derived
  ''' ids and raises the merged record as one event. An empty ConnId is ignored.
  ''' </summary>
  Private Sub PostConnectionEvent(ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
    ' Invoked FROM the device object (INBOUND)
    ' This sub has been re-written to improve on multiple concurrent calls (Sept 2002)
    ' No need to make the difference between holds and held/unheld/connected etc.
    ' These updates are packaged in CONNECTIONxxxx events
    On Error GoTo Error_Handler
    Dim iConnCntr As Integer
    Dim bCallerChanged, bCalledChanged As Boolean
    Dim iFirstEmptyConn As Integer

    'Keep queued and ringing as caller tel
    If Len(ConnId) = 0 Then Exit Sub
    ' Next the state is turned into an event name. CLEARED becomes CONNECTIONREMOVE. A state
    ' starting with an underscore travels only as Private\State and sState is blanked, so the
    ' stored state is kept. Any other state is a CONNECTIONUPDATE carrying State.
    If Vars Is Nothing Then Vars = New UCClient.dbPacket

    '' Connections State change Event '' short the state change to the client list
    If UCase(sState) = "CLEARED" Then
      Vars.Value("Event") = "CONNECTIONREMOVE"
    ElseIf Left(sState, 1) = "_" Then ' Proprietary state convert to private state
      Vars.Value("Event") = "Private"
      Vars.Value("Private\State") = sState
      sState = ""
    Else
      Vars.Value("Event") = "CONNECTIONUPDATE"
      Vars.Value("State") = sState
    End If

    'PhoneTel part of the events - Add to caller if ringing or queued - widget one needs to redo these events anyways
    ' Set the number into the calling tel if ringing or queued...
    Dim sNumber As String = Vars.Value("Number")
    ' A bare Number is moved into the call: for Ringing or Queued it is the caller's number,
    ' otherwise the called number, and then Number is blanked. Example: Number 2001 with state
    ' Ringing sets Call\CallerTel to 2001. Wrapping both sides in commas prevents partial matches.
    If Len(sNumber) > 0 Then
      If InStr(",Ringing,Queued,", "," & sState & ",", vbTextCompare) > 0 Then
        Vars.Value("Call\CallerTel") = sNumber
      Else
        Vars.Value("Call\CalledTel") = sNumber
      End If
      Vars.Value("Number") = ""
    End If

    SyncLock Connections.SyncRoot

      If Len(ConnId) > 0 Then
        ' Loop thru the Connections and find either the existing or first free connection
        iFirstEmptyConn = 0
        ' The search starts at slot 1. An exact Id match exits the loop with iConnCntr on that
        ' slot. Otherwise the loop ends at UBound+1 and remembers the first empty slot. Example:
        ' UBound 2, slot 1 holds a, slot 2 is empty, ConnId is b; the loop ends at 3 with
        ' iFirstEmptyConn 2, so b reuses slot 2. With no empty slot the array grows to index 3.
        For iConnCntr = 1 To UBound(Connections)
          'Check for existing Connection
          If Connections(iConnCntr).id = ConnId Then Exit For
          'Keep track of first free connection
          If iFirstEmptyConn = 0 AndAlso Len(Connections(iConnCntr).id) = 0 Then iFirstEmptyConn = iConnCntr
        Next

        ' If no Connection record was found by ID
        If iConnCntr > UBound(Connections) Then
          ' A CLEARED for a connection that was never stored ends here without raising any event.
          If UCase(sState) = "CLEARED" Then Exit Sub

          ' If a free Connection has been located, use its position
          If iFirstEmptyConn > 0 Then
            iConnCntr = iFirstEmptyConn
          Else
            ReDim Preserve Connections(iConnCntr)
            Connections(iConnCntr) = New Connection
          End If
          Connections(iConnCntr).Value("Id") = ConnId
          ' Records the local time at which this client first stored the call.
          Connections(iConnCntr).Value("_LocalStart") = Now
          ' Direction is inferred only when the server did not send one. Dial tone, dialing or
          ' ringback mean outgoing O, and ringing means incoming I. Any other first state leaves
          ' Direction unset; AddCallActions applies the same rule to its clones later.
          If Not Connections(iConnCntr).HasValue("Direction") Then
            Select Case sState
              Case "DIALTONE", "DIALING", "RINGBACK"
                Connections(iConnCntr).Value("Direction") = "O"
              Case "RINGING"
                Connections(iConnCntr).Value("Direction") = "I"
            End Select
          End If
        End If
      End If

      ' Connection update events... All data are sent to the client anyways, so we do not need to handle these events differently - just
      'removed excess information
      If Vars.Value("Event") = "CONNECTIONUPDATE" Then

        'If the contact information has changed or a refresh is requested, remove the stored contact so it is replaced by the new information
        sNumber = Vars.Value("Call\CallerContact\Tel")
        ' AndAlso binds tighter than OrElse. So the caller contact is replaced when its Tel is
        ' present and differs, or when ForeignId or Name differ, or on Refresh. The # and @@@
        ' defaults make a value missing on both sides compare equal. Removing the stored
        ' CallerContact before the merge keeps fields of the old contact from mixing with the new
        ' one.
        If Len(sNumber) > 0 AndAlso Connections(iConnCntr).Value("Call\CallerContact\Tel", "#") <> sNumber _
          OrElse Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(iConnCntr).Value("Call\CallerContact\ForeignId", "@@@") _
          OrElse Vars.Value("Call\CallerContact\Name", "@@@") <> Connections(iConnCntr).Value("Call\CallerContact\Name", "@@@") _
          OrElse IsTrue(Vars.Value("Refresh")) Then
          Connections(iConnCntr).SubPacket("Call").Remove("CallerContact")
          'Ignore the caller (main contact) paramet if caller and called are both internal
          Select Case Vars.Value("Call\CallerContact\ClassType").ToString
            Case "CI", "CU" 'organization is used when both caller is internal (not related to phonetel)
            Case Else
              bCallerChanged = True
          End Select
        End If

        sNumber = Vars.Value("Call\CalledContact\Tel")
        ' On the called side, the presence of Tel gates all the other comparisons, unlike the
        ' caller test above. An update without a called Tel never replaces the stored
        ' CalledContact.
        If Len(sNumber) > 0 Then
          If Connections(iConnCntr).Value("Call\CalledContact\Tel", "#") <> sNumber _
            OrElse Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(iConnCntr).Value("Call\CalledContact\ForeignId", "@@@") _
            OrElse Vars.Value("Call\CalledContact\Name", "@@@") <> Connections(iConnCntr).Value("Call\CalledContact\Name", "@@@") _
            OrElse IsTrue(Vars.Value("Refresh")) Then
            Connections(iConnCntr).SubPacket("Call").Remove("CalledContact")
            Select Case Vars.Value("Call\CalledContact\ClassType").ToString
              'Ignore the caller (main contact) paramet if caller and called are both internal
              Case "CI", "CU" 'organization is used when both caller is internal (not related to phonetel)
              Case Else
                bCalledChanged = True
            End Select
          End If
        End If
      End If

      'HANDLE ICON correctly, Display Name has been disabled
      If Connections(iConnCntr).HasValue("Call\CallerContact\Icon") Then Vars.Value("Call\CallerContact\DisplayName") = ""
      ' When the stored record already has an icon for a contact, the incoming DisplayName for
      ' that contact is sent as empty.
      If Connections(iConnCntr).HasValue("Call\CalledContact\Icon") Then Vars.Value("Call\CalledContact\DisplayName") = ""

      ' DisplayTel falls back to the plain Tel when the update carries none, for both caller and
      ' called.
      If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
      If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")

      ' Merge in the New data into the existing record
      Connections(iConnCntr).Merge(Vars, False)
      ' After the merge, Vars becomes a clone of the whole stored record. The raised event
      ' therefore holds every known field, not only those in this update, and later changes to the
      ' event packet do not reach the table.
      Vars = Connections(iConnCntr).Clone

      ' Make sure that the latest state is stored into the Connections record and event
      If Len(sState) Then
        ' A private state arrives with sState blanked, so the stored state is kept and copied into
        ' the event. Otherwise the new state is written to the record.
        Connections(iConnCntr).Value("State") = sState
      Else
        Vars.Value("State") = Connections(iConnCntr).Value("State")
      End If
      ' The id is written as ConnectionId, so listeners get it under that name whatever the merged
      ' packet carried.
      Vars.Value("ConnectionId") = ConnId

      ' free the connection slot if the call got cleared
      If UCase(sState) = "CLEARED" Then
        ' The slot is replaced by an empty Connection rather than removed from the array, so array
        ' positions of the other calls stay fixed and the next new call can reuse the slot.
        Connections(iConnCntr) = New Connection
      End If
    End SyncLock

    ' Runs after the lock is released. SetActiveConnection takes the same lock to scan the table,
    ' then AddCallActions builds the buttons from the refreshed ids.
    SetActiveConnection()
    AddCallActions(Vars)

    ' Reset=1 marks the clear of the last call: it is set when a clear leaves no active
    ' connection, held calls included.
    If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
      Vars.Value("Reset") = "1"
    End If

    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostConnectionEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Every DeviceEvent goes through here, so one event's handlers finish before another thread can
  ''' raise the next.
  ''' </summary>
  Private Sub RaiseDeviceEvent(ByVal Vars As UCClient.dbPacket)
    On Error GoTo Error_Handler
    ' Lock the device deviceevent so all events are fired sychronously
    ' no two events should be fired simultanously
    SyncLock syncDeviceEvent
      RaiseEvent DeviceEvent(Vars)
    End SyncLock
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ RaiseDeviceEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Builds the Actions sub-packet the client shows for a connection. It picks a semicolon list of
  ''' actions from the call state, adjusts it when another call is on hold, and strips entries the
  ''' equipment capabilities turn off. Each remaining entry becomes Text, Picture and an Action
  ''' command string that ConnectionCommand can parse. Direction is also filled on the packet when
  ''' missing.
  ''' </summary>
  Private Sub AddCallActions(ByRef xPacket As UCClient.dbPacket)
    On Error GoTo Error_Handler
    Dim sAction, sConnId, sCode, sExtra, sCallState As String
    Dim sCallAction As String
    Dim xAction As UCClient.dbPacket
    Dim xActions As New UCClient.dbPacket("Actions")

    sConnId = xPacket.Id
    sCallState = UCase(xPacket.Value("State"))
    sExtra = ""
    If Not xPacket.HasValue("Direction") Then
      Select Case sCallState
        Case "DIALTONE", "DIALING", "RINGBACK"
          xPacket.Value("Direction") = "O"
        Case "RINGING"
          xPacket.Value("Direction") = "I"
      End Select
    End If

    ' An entry is either Text or Text,Code. Text alone produces its code from the text with spaces
    ' removed. States not listed get Hangup only.
    Select Case sCallState
      Case "DIALBACK"
        sAction = "Answer;Hangup"
      Case "COMPLETED"
        sAction = "Edit call"
      Case "CONFERENCED", "CONNECTED"
        sAction = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Feature,MakeCall(Feature);SendDigits"
      Case "DIALTONE"
        sAction = "Make call;Hangup"
      Case "DISCONNECTED"
        sAction = "Hangup"
      Case "HELD"
        sAction = "Unhold;Make call"
      Case "RINGING"
        sAction = "Answer;Deflect,MakeCall(Deflect);"
        ' The Answer capability defaults to 1. When it reads false, a ringing call offers only
        ' Deflect.
        If IsFalse(m_Capabilities.Value("Answer", "1")) Then sAction = "Deflect,MakeCall(Deflect);"
      Case "HELDXFER"
        sAction = "Cancel;Make call"
      Case Else
        sAction = "Hangup"
    End Select
    ' Check on state of trunk to allow extra transfer options...
    ' if one is held (no matter what state the other one is in, then allow complete and conference...

    If Len(m_HeldConnectionId) > 0 Then
      ' When another call is held, a connected call that is not incoming offers Cancel, Complete
      ' and Conference. A call still dialing or ringing back offers Cancel and Complete. Every
      ' command then also carries HeldConnectionId. Example: held h1 and outgoing connected c1
      ' give Complete(,ConnectionId=c1,HeldConnectionId=h1).
      Select Case sCallState
        Case "CONNECTED"
          If xPacket.Value("Direction") <> "I" Then 'Added to avoid the option consult on incoming call - maybe it can be relaxed when consult to outgoing extension is allowed
            sAction = "Cancel;Complete;Conference;"
          End If
        Case "DIALING", "RINGBACK"
          sAction = "Cancel;Complete;"
      End Select

      sExtra = ",HeldConnectionId=" & m_HeldConnectionId
    End If

    ' Each capability is read with a default: CallFeature defaults to No and the others to Yes.
    ' Removing SendDigits can leave an empty item after the split, which the loop below skips.
    If IsFalse(m_Capabilities.Value("CallFeature", "No")) Then sAction = Replace(sAction, "Feature,MakeCall(Feature);", "")
    If IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then sAction = Replace(sAction, "Transfer,MakeCall(Transfer);", "")
    If IsFalse(m_Capabilities.Value("Conference", "Yes")) Then sAction = Replace(sAction, "Conference;", "")
    If IsFalse(m_Capabilities.Value("SendDTMF", "Yes")) Then sAction = Replace(sAction, "SendDigits", "") 'As default SendDigits command should be unavailable
    If IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then sAction = Replace(sAction, "Deflect,MakeCall(Deflect);", "")

    ' Example for connection c1: Consult,MakeCall(Consult) yields Text Consult and Action
    ' MakeCall(Consult,ConnectionId=c1). Make call yields Text Make call and Action
    ' Makecall(,ConnectionId=c1).
    For Each sCallAction In sAction.Split(";")
      If Len(sCallAction) = 0 Then Continue For
      xAction = New UCClient.dbPacket("Action")
      If InStr(sCallAction, ",") > 0 Then
        sCode = Mid(sCallAction, InStr(sCallAction, ",") + 1)
        sCallAction = Left(sCallAction, InStr(sCallAction, ",") - 1)
        sCode = Replace(sCode, ")", ",ConnectionId=" & sConnId & sExtra & ")")
      Else
        sCode = Replace(sCallAction, " ", "") & "(" & ",ConnectionId=" & sConnId & sExtra & ")"
      End If
      xAction.Value("Text") = sCallAction
      ' The picture name is the Proper form of the text plus 16, for example a Hangup entry gives
      ' Proper("Hangup") followed by 16.
      xAction.Value("Picture") = Proper(sCallAction) & "16"
      xAction.Value("Action") = sCode
      xActions.Append(xAction)
    Next

    ' HangupConnectionId prefers the connected call; failing that, it takes the active call unless
    ' that is the ringing one. Example: a single ringing call r1 is also the active call, so the
    ' hangup target is empty.
    xActions.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
    xActions.Value("HoldConnectionId") = m_ConnectedConnectionId
    xActions.Value("UnholdConnectionId") = m_HeldConnectionId
    xActions.Value("AnswerConnectionId") = m_RingingConnectionId
    xPacket.SubPacket("Actions") = xActions
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ Device.AddCallActions")
    Resume Next
  End Sub

  ''' <summary>
  ''' Raises PEERUPDATE through PeerEvent rather than DeviceEvent, under the same lock. sId arrives
  ''' already prefixed with Device: or User: by the monitor handler, matching the Ids GetPeers hands
  ''' out.
  ''' </summary>
  Private Sub PostPeerEvent(ByVal sId As String, ByVal sShortName As String, ByVal sName As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
    On Error GoTo Error_Handler
    If Vars Is Nothing Then Vars = New UCClient.dbPacket("Packet")

    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "PEERUPDATE"
    Vars.Value("Id") = sId
    Vars.Value("ShortName") = sShortName
    Vars.Value("Name") = sName
    Vars.Value("State") = UCase(sState)
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    SyncLock syncDeviceEvent
      RaiseEvent PeerEvent(Vars)
    End SyncLock
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostPeerEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Closes the round trip started by SendCommand. The pending GUID is stored as PendingId and
  ''' RequestId is blanked, so the client matches the result against the PendingId it got back from
  ''' the command.
  ''' </summary>
  Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As UCClient.dbResult = Nothing)
    On Error GoTo Error_Handler
    If Result Is Nothing Then Result = New UCClient.dbResult
    Result.Packet.Value("PendingId") = sPendingId
    Result.Packet.Value("RequestId") = ""
    If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
    SyncLock syncDeviceEvent
      RaiseEvent PendingEvent(Result)
    End SyncLock
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ PostPendingEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Recomputes the four derived ids from the table. When several calls share a state, the last
  ''' CONNECTED and the last RINGING slot win, a HELDXFER beats any HELD, and the first other state
  ''' becomes the fallback active id. Ringing overrides connected, which overrides the fallback, and
  ''' with nothing else left the held id becomes active. Example: h1 HELD, c1 CONNECTED, r1 RINGING
  ''' give active r1, connected c1, held h1.
  ''' </summary>
  Private Sub SetActiveConnection()
    On Error GoTo Error_Handler
    'Precedence order list: Consult-, Held-, Connected-, Ringing-, Dialing-, Dialtone- 
    Dim sActiveId, sConnectedId As String
    Dim sHeldId As String = ""
    Dim sRingingId As String = ""
    sActiveId = ""
    sConnectedId = ""
    With Me
      SyncLock Connections.SyncRoot
        For Each oConnection As Connection In Connections
          If oConnection Is Nothing Then Continue For
          Select Case oConnection.State
            Case "CONNECTED"
              sConnectedId = oConnection.Id
            Case "RINGING"
              sRingingId = oConnection.Id
            Case "HELDXFER"
              sHeldId = oConnection.Id
            Case "HELD"
              If Len(sHeldId) = 0 Then sHeldId = oConnection.Id
            Case Else 'CONSULT OR 'DIALING, DIALTONE, QUEUED
              ' Empty slots have no Id, so even when they land here they leave sActiveId empty and
              ' do not block a later candidate.
              If Len(sActiveId) = 0 Then sActiveId = oConnection.Id
          End Select
        Next
      End SyncLock

      'Assign the stored values
      If Len(sConnectedId) > 0 Then sActiveId = sConnectedId
      If Len(sRingingId) > 0 Then sActiveId = sRingingId

      m_RingingConnectionId = sRingingId
      m_HeldConnectionId = sHeldId
      m_ConnectedConnectionId = sConnectedId
      m_ActiveConnectionId = sActiveId

      'If the active connection is not found the use what is left. Ringing or connected should already have been selected
      If Len(m_ActiveConnectionId) = 0 Then
        'ANC Activeid is needed when a connection is removed in device. We may not be invoking the event here. Instead we may force it by calling
        'existing sub/function. Agents should change from a selected state to ready when an acd connection is dropped
        m_ActiveConnectionId = m_HeldConnectionId  '(in case of multiple held calls on same device)
      End If
    End With
    Exit Sub
Error_Handler:
    DealError(Err.Description & "  @  Device.SetActiveConnection")
    Resume Next
  End Sub

  ''' <summary>
  ''' Adds a Row stamped with hours, minutes, seconds and tenths to m_Log and echoes it to
  ''' diagnostics. Load replaces m_Log with a fresh packet, so entries written by InitializeBase
  ''' before a Load are not kept.
  ''' </summary>
  Protected Sub AppendLog(ByVal sText As String)
    On Error GoTo Error_Handler
    Dim RowPacket As New UCClient.dbPacket("Row")
    RowPacket.Value("Time") = Format(Now, "HH:mm:ss.f")
    RowPacket.Value("Data") = sText
    DiagnosticsOutput("Log: " & sText)
    m_Log.Append(RowPacket)
    Exit Sub
Error_Handler:
    DealError(Err.Description & "  @  Device.AppendLog")
    Resume Next
  End Sub
#End Region

  'This doesn't really belong here, but who should do the global things then.
  Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
    ' Keeps digits, * and #. With AllowSpace it also keeps . ( ) + when the next non-blank
    ' character is a digit, and collapses runs of spaces into one without adding a leading space.
    ' Example: +45 12-34 gives 451234 without AllowSpace and +45 1234 with it.
    On Error GoTo Error_Handler
    DigitsOnly = ""
    While Len(Txt)
      If InStr("0123456789*#", Left(Txt, 1)) Then DigitsOnly &= Left(Txt, 1)
      If AllowSpace And InStr(".()+", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then DigitsOnly &= Left(Txt, 1)
      If AllowSpace And Left(Txt, 1) = " " And Not Right(" " & DigitsOnly, 1) = " " Then DigitsOnly &= " "
      Txt = Mid(Txt, 2)
    End While
    Exit Function
Error_Handler:
    DealError(Err.Description & "  @  Device.DigitsOnly")
    Resume Next
  End Function

  ''' <summary>
  ''' The name comes from ContactName, else Contact, else Name; the company comes from CompanyName,
  ''' else Company. With both present the result is "Name, Company". With one, that one is returned;
  ''' with neither, the result is the empty company value.
  ''' </summary>
  Private Function GetDisplayName(ByVal Contact As UCClient.dbPacket) As String
    On Error GoTo Error_Handler
    Dim sName, sCompany As String
    sName = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
    sCompany = Contact.Value("CompanyName", Contact.Value("Company"))
    If Len(sName) > 0 And Len(sCompany) > 0 Then Return sName & ", " & sCompany
    If Len(sName) > 0 Then Return sName
    Return sCompany
Error_Handler:
    DealError(Err.Description & "  @  Device.GetDisplayName")
    Resume Next
  End Function

#Region " Connection Handling "

  ''' <summary>
  ''' Reads one value directly from the stored record, not from a clone. An unknown ConnId leaves
  ''' the loop, and the function ends with its default value, Nothing.
  ''' </summary>
  Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String
    On Error GoTo Error_Handler
    SyncLock Connections.SyncRoot
      For Each oConnection As Connection In Connections
        If Not oConnection Is Nothing AndAlso oConnection.Id = ConnId Then
          Return oConnection.Value(sValueName)
        End If
      Next oConnection
    End SyncLock
    Exit Function
Error_Handler:
    DealError(Err.Description & " @ GetConnectionValue")
    Resume Next
  End Function

  ''' <summary>
  ''' Writes into the stored record itself, so the value is carried in the next event for that
  ''' connection once PostConnectionEvent merges and clones it. An unknown ConnId is ignored.
  ''' </summary>
  Public Sub SetConnectionValue(ByVal ConnId As String, ByVal sValueName As String, ByVal sValue As String)
    On Error GoTo Error_Handler
    SyncLock Connections.SyncRoot
      For Each oConnection As Connection In Connections
        If Not oConnection Is Nothing AndAlso oConnection.Id = ConnId Then
          oConnection.Value(sValueName) = sValue
          Exit Sub
        End If
      Next oConnection
    End SyncLock
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ SetConnectionValue")
    Resume Next
  End Sub
#End Region

#Region " Multi Threading "

#Region " Interface to Session "

  'Client Object
  Protected WithEvents m_Device As UCClient.Entity
  ''' <summary>
  ''' Session used for every query, monitor and command. Its AsyncMonitor, AsyncEvent and
  ''' AsyncResponse events drive the handlers below. m_Device is the DEVICE entity from Load; its Id
  ''' names every monitor, and its Updated event produces state and account events.
  ''' </summary>
  Protected Friend WithEvents m_Session As UCClient.Session
  ''' <summary>
  ''' Id of the last blind or consult transfer. While it is set, AsyncMonitor reports that
  ''' connection's HELD state as HELDXFER, until the connection reports any other state.
  ''' </summary>
  Private m_TempXfer As String = ""
  ''' <summary>
  ''' True when the session came through SetProperty("SESSION"). Unload then leaves the session open
  ''' instead of closing it.
  ''' </summary>
  Private m_ExternalSession As Boolean = False
  Friend m_Translate As UCClient.Translation = Nothing
  ''' <summary>
  ''' Compared with the RingingDevices setting on each Load to decide whether the ringing-device
  ''' lookup runs.
  ''' </summary>
  Private m_RingingExts As String = ""
  Public Event PeerEvent(ByVal Vars As UCClient.dbPacket) Implements UCClient.Interfaces.IDevicePeers.PeerEvent

  Public Function Initialize(ByVal Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Initialize
    On Error GoTo Error_Handler
    Return InitializeBase(Config)
Error_Handler:
    DealError(Err.Description & " @ Initialize")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns the last server result, or FAILURE/NOENTITY when the device is not found. m_Ready and
  ''' the READY event reflect whether every step succeeded.
  ''' </summary>
  Public Overridable Function Load() As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Load
    On Error GoTo Error_Handler
    Dim Result As New UCClient.dbResult("SUCCESS")
    Dim sServer As String
    Dim sDevice, sShortNames As String
    sServer = m_Config.Value("Server")

    'No need to load if we already are.
    '-Not really, configuration might have changed though.
    If Not m_ConfigChanged And m_Ready Then Return New UCClient.dbResult("SUCCESS")
    ' A repeated Load on an unchanged, ready device returns at once. A changed configuration
    ' forces Unload first, so the entity, monitors and device login are rebuilt.
    If m_Ready Then Unload()
    m_Error = ""
    m_ConfigChanged = False

    m_Log = New UCClient.dbPacket("Log")
    AppendLog("Loading: " & m_Config.Value("Device"))

    'Time to establish connection to the switch.
    'It may be handler in device, and may need some credential
    'Load the device given in the config. If entitylist we should try to refresh the list
    'Should try to reconnect to an external login server.

    sDevice = m_Config.Value("Device")
    sShortNames = ""
    ' Device may be a comma list. The first entry is the device to load, and the whole list is
    ' kept for the connection monitor. Example: "201, 202" loads 201 and monitors the calls of
    ' both.
    If InStr(sDevice, ",") > 0 Then
      sShortNames = sDevice
      sDevice = Trim(Left(sDevice, InStr(sDevice, ",") - 1))
    End If
    ' An empty Device setting becomes the fixed short name xxx before the lookup.
    If Len(sDevice) = 0 Then sDevice = "xxx"

    ' An existing session, left from an earlier Load or supplied through SetProperty("SESSION"),
    ' is reused. Only a new session is connected here, and on failure it is dropped so the next
    ' Load tries again. A true Qgate setting selects the Qgate client type for AutoConnect.
    If m_Session Is Nothing Then
      m_ExternalSession = False
      m_Session = New UCClient.Session
      Result = m_Session.AutoConnect(sServer, "UCDevice", "", "", IIf(IsTrue(m_Config.Value("Qgate")), "Qgate", "Client"))
      If Result.Success Then
        AppendLog("Connected to server: " & sServer)
      Else
        m_Session = Nothing
      End If
    End If

    If Result.Success Then
      'Load the extension only
      m_Device = m_Session.dbGetEntity("DEVICE", New UCClient.dbFilter("ShortName", sDevice), New UCClient.dbFields("All,State,UserState,ForwardState,DndState,AbsenceText"), True)

      ' Without the entity nothing else can be monitored, so Load returns FAILURE/NOENTITY and
      ' leaves m_Ready False.
      If m_Device Is Nothing Then
        m_Ready = False
        AppendLog("No valid device found")
        Return New UCClient.dbResult("FAILURE", "NOENTITY", "No valid device found")
      End If
      AppendLog("Valid device selected: " & sDevice)
      'pick up any translation that is in here for names/labels

      'Get device capabilities
      Result = m_Session.dbGet("Equipment", New UCClient.dbFilter("Id", m_Device.Value("EquipmentId")), New UCClient.dbFields("Capabilities,LocationArea\All"))
      ' Capabilities and location come from the first entity of the equipment query.
      ' AddCallActions and GetProperty read them later.
      m_Capabilities = Result.Packet.SubPacket("\Entities\#1\Capabilities")
      m_Location = Result.Packet.SubPacket("\Entities\#1\LocationArea")
      AppendLog("Capabilities: " & m_Capabilities.DebugOutput)

      ' Calling the Updated handler directly publishes the initial state and an ACCOUNTUPDATE
      ' before any server change arrives. The change list contains State, so PostStateEvent runs.
      m_Device_Updated(m_Device.Id, m_Device, "All,State,UserState,ForwardState,DndState,AbsenceText")
      ' Completed calls of this device arrive under UC-COMPLETE and are forwarded as
      ' CONNECTIONCOMPLETE events.
      Result = m_Session.dbMonitor("CONNECTIONHISTORY", "UC-COMPLETE:" & m_Device.Id, New UCClient.dbFilter("DeviceId", m_Device.Id), Nothing, New UCClient.dbFields("Start,Direction,DurationTotal,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CallerContact\ForeignId,CalledContact\Id,CalledContact\Name,CalledContact\ForeignId,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded,CallHistory\Trunk,CallHistory\DurationTotal"), Nothing)

      'Select the calls that is related to the device and its subordinates (the ShortName list, including Extensions)
      Dim Filter As UCClient.dbFilter
      Dim sShortName As String
      m_MultiDev = (Len(sShortNames) > 0)
      If m_MultiDev Then
        Filter = New UCClient.dbFilter
        For Each sShortName In sShortNames.ToString.Split(",")
          sShortName = Trim(sShortName)
          If Len(sShortName) = 0 Then Continue For
          Filter.Add("Device.ShortName", sShortName)
        Next
      Else
        Filter = New UCClient.dbFilter("DeviceId", m_Device.Id)
      End If
      ' Live connections arrive under UC-CONN with all connection and call fields. With the
      ' InitialValues option, calls already present reach PostConnectionEvent as INITIAL events.
      Result = m_Session.dbMonitor("CONNECTION", "UC-CONN:" & m_Device.Id, Filter, Nothing, New UCClient.dbFields("All,Call\All"), New UCClient.dbOptions("InitialValues"))

      ' Ringing devices are resolved asynchronously. The DEVICE query is tagged RINGINGDEVICES,
      ' and m_Session_AsyncResponse starts the UC-RING monitor from its result. An empty list ends
      ' that monitor instead.
      If m_RingingExts <> m_Config.Value("RingingDevices") Then
        If Len(m_Config.Value("RingingDevices")) > 0 Then
          Filter = New UCClient.dbFilter
          For Each sShortName In m_Config.Value("RingingDevices").ToString.Split(",")
            sShortName = Trim(sShortName)
            If Len(sShortName) = 0 Then Continue For
            Filter.Add("ShortName", sShortName)
          Next
          If Filter.Count > 0 Then
            Result = m_Session.dbGet("DEVICE", Filter, New UCClient.dbFields("Id,ShortName"), Nothing, Nothing, "RINGINGDEVICES")
          Else
            m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
          End If
        Else
          m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
        End If
      End If

      ' If we have a user, then DP device login adds the user to the capabilities, else add the normal device id
      ' The first option is usually taken.
      ' UCGate users go to option two.
      If m_Session.User Is Nothing Then
        AppendLog("No user selected")
        Filter = New UCClient.dbFilter("UserId=" & m_Device.Id)
      Else
        ' With a user logged in, DeviceLogin binds the user to this device, and messages are then
        ' monitored for both the device id and the user id. A failed login is only logged.
        Result = m_Session.dbCommand("USER", "DeviceLogin", New UCClient.dbPacket("Packet", "Id=" & m_Session.User.Id & ",DeviceId=" & m_Device.Id))
        If Not Result.Success Then
          AppendLog("Device login failed")
        End If
        Filter = New UCClient.dbFilter("UserId=" & m_Device.Id & ",UserId=" & m_Session.User.Id)
      End If

      'Messaging - Monitor the unread
      Filter.Value("Unread") = "True"
      ' Only unread messages are monitored, under UC-MESSAGES.
      Result = m_Session.dbMonitor("MESSAGE", "UC-MESSAGES:" & m_Device.Id, Filter, Nothing, New UCClient.dbFields("All,Folder.All,CreateUser.ShortName,CreateUser.Name"), New UCClient.dbOptions("InitialValues"))
      If Not Result.Success Then
        m_Ready = False
        AppendLog("Message monitor failed")
      End If

      ' Any error trapped during Load leaves m_Error set and skips this step. READY is posted only
      ' while m_Ready is False, which includes the state after the Unload that a changed
      ' configuration triggers.
      If Len(m_Error) = 0 Then
        'If the conditions above are changed. This "if" must be moved to correct level
        If Not m_Ready Then PostEvent("READY")
        m_Ready = True
        AppendLog("Load successful")
      End If
    Else
      m_Ready = False
      AppendLog("Connection to server failed: " & m_Config.Value("Server", "127.0.0.1") & vbCrLf & Result.ErrorText)
    End If

    Return Result
Error_Handler:
    ' Load and Unload record errors in m_Error and the log instead of calling DealError. Resume
    ' Next then continues with the next statement, so the rest of Load still runs and only the
    ' final m_Error check reflects the failure.
    m_Error = Err.Description
    AppendLog("Error: " & m_Error)
    Resume Next
  End Function

  ''' <summary>
  ''' Disposes the entity, logs the user out of the device, and closes the session only when Load
  ''' created it. The reference is cleared either way, so after Unload an external session must be
  ''' set again or Load opens its own.
  ''' </summary>
  Public Overridable Function Unload() As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Unload
    On Error GoTo Error_Handler
    m_Ready = False
    If Not m_Device Is Nothing Then
      m_Device.Dispose()
      m_Device = Nothing
    End If

    If Not m_Session Is Nothing Then
      m_Session.dbCommand("USER", "DeviceLogout", New UCClient.dbPacket("Packet", "Id=" & m_Session.User.Id), "IGNORE")
      If Not m_ExternalSession Then m_Session.Close()
    End If
    m_Session = Nothing

    Return New UCClient.dbResult("SUCCESS")
Error_Handler:
    m_Error = Err.Description
    AppendLog("Error: " & m_Error)
    Resume Next
  End Function

  ''' <summary>
  ''' ICON returns the contact image for state CONTACT and the telephone icon otherwise. ICON16 and
  ''' ACTIONPICTURE return fixed images, and any other name returns the 32-pixel telephone.
  ''' </summary>
  Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As System.Drawing.Image Implements UCClient.Interfaces.IDevice.GetPicture
    On Error GoTo Error_Handler

    Select Case UCase(sPicture)
      Case "ICON"
        'advisable to be retrieved from app.resources
        If UCase(sState) = "CONTACT" Then
          Return My.Resources.Contact16
        Else
          Return My.Resources.telephone_ico.ToBitmap
        End If
      Case "ICON16"
        Return My.Resources.telephone16
      Case "ACTIONPICTURE"
        Return My.Resources.Contact16
      Case Else
        Return My.Resources.telephone32
    End Select
Error_Handler:
    DealError(Err.Description & " @ GetPicture")
    Resume Next
  End Function

 ''' <summary>
 ''' Single lookup point for the client. It returns fixed descriptive strings and images, packets
 ''' built on request, and live objects such as the session, log and entity. For any other name it
 ''' returns the matching field of the DEVICE entity, or Nothing before Load.
 ''' </summary>
 Public Overridable Function GetProperty(ByVal sProperty As String) As Object Implements UCClient.Interfaces.IDevice.GetProperty
    'The above is just the skeleton implementation of the function. Names is recommended convention, NOT to be followed currently
    On Error GoTo Error_Handler
    Dim xCap As UCClient.dbPacket
    Dim xPacket As UCClient.dbPacket

    Select Case UCase(sProperty)
      Case "ICON16"
        Return My.Resources.telephone16
      Case "ICON32"
        Return My.Resources.telephone32
      Case "ACTIONPICTURE"
        Return "Contact16"
      Case "CONFIGURATION"
        ' CONFIGURATION returns the stored packet itself, after writing the current Id into it, so
        ' changes made by the caller reach this device.
        If m_Config Is Nothing Then Return New UCClient.dbPacket("Configuration")
        m_Config.Value("Id") = m_Id
        Return m_Config
      Case "CONFIGURATIONCONTROLS"
        'This should be delivered from central
        xCap = New UCClient.dbPacket("ConfigurationControls")
        xCap.Value("Page1\Id") = "Configuration1"
        xCap.Value("Page1\Name") = "Configuration"
        Return xCap
      Case "CONFIGURATION1"
        Return New ConfigControl With {.m_Device = Me}
      Case "CONFIGURATIONCONTROL"
        Return New ConfigControl With {.m_Device = Me}
      Case "SETTINGS"
        xPacket = New UCClient.dbPacket("Settings")
        xPacket.Append(New UCClient.dbPacket("Input", "L=30||40||-70||20,Label=Number:,Name=Device,Value=" & m_Config.Value("Device")))
        Return xPacket
      Case "LOCALINFORMATION"
        Return New UCClient.dbPacket("LocalInformation")
      Case "FEATURES"
        Return New UCClient.dbPacket("Features")
      Case "LOCATION"
        Return m_Location.Clone("Location")
      Case "CAPABILITIES"
        ' Capabilities are cloned, then a fixed set of Yes flags for client features is added on
        ' top of the equipment values, overriding any equipment value with the same name.
        xCap = m_Capabilities.Clone("Capabilities")
        xCap.Value("Configuration") = "Yes" 'if not delivered from central
        xCap.Value("LocalInfo") = "Yes" 'if not delivered from central
        xCap.Value("Extensions") = "Yes" 'if not delivered from central
        xCap.Value("Agents") = "Yes" 'if not delivered from central
        xCap.Value("Recording") = "Yes" 'if not delivered from central
        xCap.Value("Time") = "Yes" 'if not delivered from central
        xCap.Value("History") = "Yes" 'if not delivered from central
        xCap.Value("HistoryFilter") = "Yes" 'if not delivered from central
        xCap.Value("Messages") = "Yes" 'if not delivered from central
        Return xCap
      Case "PEERTYPES"
        xCap = New UCClient.dbPacket("PeerTypes")
        xCap.Value("PeerType1\ShortName") = "Extension"
        xCap.Value("PeerType1\Name") = "Extension"
        xCap.Value("PeerType2\ShortName") = "Device"
        xCap.Value("PeerType2\Name") = "All Devices"
        xCap.Value("PeerType3\ShortName") = "User"
        xCap.Value("PeerType3\Name") = "User"
        Return xCap
      Case "SESSION"
        Return m_Session
      Case "LOG"
        Return m_Log
      ' CONNECTIONS builds a snapshot under the lock: each non-empty slot is cloned and given its
      ' Actions, in the same shape a CONNECTIONUPDATE event carries.
      Case "CONNECTIONS"
        'Reproduce the old phonetel way of handling calls with referential columns and parameters
        Dim oPacket As UCClient.dbPacket
        Dim xConnections As New UCClient.dbPacket("Connections")
        SyncLock Connections.SyncRoot
          For Each oConnection As Connection In Connections
            If Not oConnection Is Nothing AndAlso Len(oConnection.Id) > 0 Then
              oPacket = oConnection.Clone
              AddCallActions(oPacket)
              xConnections.Append(oPacket)
            End If
          Next oConnection
        End SyncLock
        Return xConnections
      Case "USERSTATE"
        'Look up the device state and convert to user state. Phonetel knows how to look this up, Maybe move logic from client to e.g. devPhonetel
        If Len(m_UserState) > 0 Then Return m_UserState
        Return "AVAILABLE"
      Case "SHORTNAME"
        Return "devUC.Device"
      Case "TYPE"
        Return "Device"
      Case "NAME"
        Return "Telephone System device"
      Case "ABNAME"
        Return "Shared Address Book"
      Case "CONFIGNAME"
        Return UCase(m_Config.Name)
      Case "DISPLAYNAME"
        If m_Device Is Nothing Then Return "Undefined"
        Return m_Device.Value("ShortName", "Unknown") & " " & m_Device.Value("Name", "Unknown")
      Case "ERROR"
        Return m_Error
      Case "DATA"
        Return m_Device
      Case Else
        'Property mapping (Device object).
        If Not m_Device Is Nothing Then
          Return m_Device.Value(sProperty)
        End If
    End Select
    Return Nothing
Error_Handler:
    DealError(Err.Description & " @ GetProperty")
    Resume Next
  End Function

  ''' <summary>
  ''' SESSION injects a session and marks it external, so Unload will not close it. STATE is
  ''' ignored. USERSTATE is stored upper-cased and written to the user and, once loaded, to the
  ''' device. ABSENCETEXT is written to the user only. Without a session or user, a user state is
  ''' kept locally. Unknown names are ignored.
  ''' </summary>
  Public Sub SetProperty(ByVal sProperty As String, ByVal value As Object) Implements UCClient.Interfaces.IDevice.SetProperty
    On Error GoTo Error_Handler
    Select Case UCase(sProperty)
      Case "SESSION"
        m_Session = value
        m_ExternalSession = True
      Case "STATE"
        Exit Sub
      Case "TRANSLATION"
        m_Translate = value
      Case "USERSTATE"
        'This command is aimed at other devices and not phonetel in this case. 
        m_UserState = UCase(value.ToString)
        Dim Values As New UCClient.dbValues
        Values.Value(sProperty) = m_UserState
        If m_Session Is Nothing OrElse m_Session.User Is Nothing Then Exit Sub
        m_Session.dbSet("USER", New UCClient.dbFilter("Id", m_Session.User.Id), Values, Nothing, "IGNORE")
        If Not m_Device Is Nothing Then
          m_Session.dbSet("DEVICE", New UCClient.dbFilter("Id", m_Device.Id), Values, Nothing, "IGNORE")
        End If
      Case "ABSENCETEXT"
        Dim values As New UCClient.dbValues
        values.Value(sProperty, True) = value.ToString
        If m_Session Is Nothing OrElse m_Session.User Is Nothing Then Exit Sub
        m_Session.dbSet("USER", New UCClient.dbFilter("Id", m_Session.User.Id), values, Nothing, "IGNORE")

      Case Else
        'So we know if we are connected or no
    End Select
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ SetProperty")
    Resume Next
  End Sub

  ''' <summary>
  ''' Expects Type:Id as produced by GetPeers. Example: Device:42 queries DEVICE with Id 42, while a
  ''' bare 42 gives type 42 and an empty Id, so Nothing is returned. The first entity is renamed
  ''' Peer and tagged devUC.Device or devUC.User.
  ''' </summary>
  Public Function GetPeer(ByVal sId As String) As UCClient.dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeer
    On Error GoTo Error_Handler
    Dim Packet As UCClient.dbPacket
    Dim Result As UCClient.dbResult
    Dim sPeerType As String
    sPeerType = UCase(Left(sId, InStr(sId & ":", ":") - 1))
    sId = Mid(sId, InStr(sId & ":", ":") + 1)
    If Len(sId) = 0 Then Return Nothing
    If sPeerType = "DEVICE" Then
      Dim fields As New UCClient.dbFields("Id,ShortName,Name,State,UserState,DirectionState,MessageState,ContactState,CurrentTel,AbsenceText,Hide")
      fields.Add("sp_User_Mobile", "''")
      Result = m_Session.dbGet("DEVICE", New UCClient.dbFilter("Id", sId), fields)
    ElseIf sPeerType = "USER" Then
      Dim fields As New UCClient.dbFields("Id,ShortName,Name,State,UserState,DirectionState,MessageState,ContactState,CurrentTel,AbsenceText,Hide")
      fields.Add("sp_User_Mobile", "''")
      Result = m_Session.dbGet("USER", New UCClient.dbFilter("Id", sId), fields)
    Else
      Return Nothing
    End If
    If Not Result.Success Then Return Nothing
    Packet = Result.Packet.SubPacket("Entities\Entity")
    Packet.Rename("Peer")
    Packet.Value("Type") = "devUC." & Proper(sPeerType)
    Return Packet
Error_Handler:
    DealError(Err.Description & " @ GetPeer")
    Resume Next
  End Function

  ''' <summary>
  ''' Runs up to three queries on the caller's filter, with PeerType blanked each time. Devices are
  ''' queried when PeerType is empty or DEVICE, devices of class DE only for EXTENSION, and users
  ''' when PeerType is empty or USER. Hidden rows are skipped. Ids are prefixed Device: or User: so
  ''' GetPeer and MonitorPeer can route them, and device rows use their ShortName as CurrentTel.
  ''' </summary>
  Public Function GetPeers(ByVal Filter As UCClient.dbPacket) As UCClient.dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeers
    On Error GoTo Error_Handler
    Dim Result As UCClient.dbResult = Nothing
    Dim Packet As New UCClient.dbPacket("Peers")
    Dim DbFilter As New UCClient.dbFilter

    If Filter Is Nothing Then Filter = New UCClient.dbPacket("Filter")
    Dim sPeerType As String = UCase(Filter.Value("PeerType"))
    Dim Condition As Integer = 1
    ' Condition runs from 1 to 3, so each query runs at most once. Result is reset each pass, so a
    ' skipped pass adds no rows.
    Do
      Result = Nothing

      Select Case Condition
        Case 1
          If Len(sPeerType) = 0 Or sPeerType = "DEVICE" Then
            DbFilter = New UCClient.dbFilter(Filter.Clone)
            DbFilter.Value("PeerType") = ""
            Result = m_Session.dbGet("DEVICE", DbFilter, New UCClient.dbFields("Id,ShortName,Name,Department,State,Hide"), Nothing, New UCClient.dbOptions("Complex"))
          End If
        Case 2
          If sPeerType = "EXTENSION" Then
            DbFilter = New UCClient.dbFilter(Filter.Clone)
            DbFilter.Value("ClassType") = "DE"
            DbFilter.Value("PeerType") = ""
            Result = m_Session.dbGet("DEVICE", DbFilter, New UCClient.dbFields("Id,ShortName,Name,Department,State,Hide"), Nothing, New UCClient.dbOptions("Complex"))
          End If
        Case 3
          If Len(sPeerType) = 0 Or sPeerType = "USER" Then
            DbFilter = New UCClient.dbFilter(Filter.Clone)
            DbFilter.Value("PeerType") = ""
            Result = m_Session.dbGet("USER", DbFilter, New UCClient.dbFields("Id,CurrentTel,ShortName,Name,Department,State,Hide"), Nothing, New UCClient.dbOptions("Complex"))
          End If
      End Select
      If Not Result Is Nothing AndAlso Result.Success Then
        Dim Row As UCClient.dbRow
        For Each Row In Result.Rows("Entities")
          If IsTrue(Row.Value("Hide")) Then Continue For

          'change Identifier to PeerId
          If Condition = 3 Then
            Row.Value("Type") = "User"
            Row.Value("Id") = "User:" & Row.Value("Id")
          Else
            Row.Value("Type") = "Device"
            Row.Value("CurrentTel") = Row.Value("ShortName")
            Row.Value("Id") = "Device:" & Row.Value("Id")
          End If
          Packet.Append(Row)
        Next
      End If

      Condition += 1
    Loop Until Condition > 3

    Return Packet
Error_Handler:
    DealError(Err.Description & " @ GetPeers")
    Resume Next
  End Function
#End Region

#Region " Device Commands "

  ' This functions only supports outgoing calls
  Public Function GetHeldConnectionId(ByVal sConsultId As String) As String
    'Supporting only held connections

    On Error GoTo Error_Handler

    ' sConsultId matters only in being non-empty; when it is empty the result is Nothing.
    ' Otherwise the method returns the first HELDXFER connection, else the first HELD one, else an
    ' empty string.
    Dim Connection As Connection

    ' Check if we are passing an empty (dbnull) value
    If Len(sConsultId) = 0 Then Return Nothing

    Connection = GetConnection("", "HeldXfer")
    If Connection Is Nothing Then Connection = GetConnection("", "Held")
    If Connection Is Nothing Then Return ""

    GetHeldConnectionId = Connection.Id
    Exit Function
Error_Handler:
    DealError(Err.Description & "  @  devUC.GetHeldConnectionId")
    Resume Next
  End Function

  ''' <summary>
  ''' A connection GUID is generated and sent as NewConnectionId. On success or pending it is also
  ''' copied into the result next to PendingId. The number goes through DigitsOnly with spaces
  ''' allowed, so +45 1234 is sent as is while letters are dropped.
  ''' </summary>
  Public Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.MakeCall
    On Error GoTo Error_Handler
    Dim Result As UCClient.dbResult
    Dim sConnectionId As String
    sConnectionId = GetGuid(False)
    If Len(sNumber) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Result = SendCommand("MakeCall", "", "Destination", DigitsOnly(sNumber, True), "NewConnectionId", sConnectionId, "Custom", sCustom)
    If Result.Success Or Result.Pending Then Result.Packet.Value("NewConnectionId") = sConnectionId
    Return Result
Error_Handler:
    DealError(Err.Description & " @ devUC.MakeCall(" & sNumber & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' Sends the feature code and requested state as a device-level command, so no connection is
  ''' needed.
  ''' </summary>
  Public Overridable Function Feature(ByVal sCode As String, ByVal sState As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Feature
    On Error GoTo Error_Handler
    If Len(sCode) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Return SendCommand("Feature", "", "Feature", sCode, "State", sState)
Error_Handler:
    DealError(Err.Description & " @ Feature(" & sCode & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' Sends a device-level command carrying the agent, the ACD group and the password as PIN.
  ''' </summary>
  Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As UCClient.dbResult
    On Error GoTo Error_Handler
    Return SendCommand("AgentLogin", "", "Agent", sAgent, "AcdGroup", sGroup, "PIN", sPassword)
Error_Handler:
    DealError(Err.Description & " @ AgentLogin(" & sAgent & ")")
    Resume Next
  End Function

  Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As UCClient.dbResult
    On Error GoTo Error_Handler
    Return SendCommand("AgentLogout", "", "Agent", sAgent, "AcdGroup", sGroup)
Error_Handler:
    DealError(Err.Description & " @ AgentLogout(" & sAgent & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' DigitsOnly runs with AllowSpace off here, so only digits, * and # reach the switch.
  ''' </summary>
  Public Function Pickup(ByVal sNumber As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Pickup
    On Error GoTo Error_Handler
    If Len(sNumber) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Return SendCommand("Pickup", "", "Destination", DigitsOnly(sNumber, 0))
Error_Handler:
    DealError(Err.Description & " @ Pickup(" & sNumber & ")")
    Resume Next
  End Function

  'All connections that have this as the originating call should terminate
  Public Function Answer(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Answer
    On Error GoTo Error_Handler
    Dim Connection As Connection
    Dim Result As UCClient.dbResult
    'We require either ConnectionId or a AcdGroup name
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    ' Only checks that the Id exists, since State is not a filter when an Id is given. A
    ' connection marked Additional, one ringing on a monitored ringing device, is pulled here by
    ' deflecting it to this device's configured Device instead of answering it.
    Connection = GetConnection(ConnectionId, "Ringing")
    'Check to make sure the call is ok to answer. If aleady answered, make sure to return SUCCESS (client soft button enforces different commands based on state of buttons)
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    If IsTrue(Connection.Value("Additional")) Then
      Result = SendCommand("Deflect", ConnectionId, "Destination", m_Config.Value("Device"))
    Else
      Result = SendCommand("Answer", ConnectionId)
    End If
    Return Result
Error_Handler:
    DealError(Err.Description & " @ Answer")
    Resume Next
  End Function

  'All connections that are connected to this ring group/extension should terminate
  Public Function Hangup(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Hangup
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    ' As with Answer, a known Id passes whatever its state. The command is asynchronous, so the
    ' result is PENDING unless SendCommand fails early.
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("Hangup", ConnectionId)
Error_Handler:
    DealError(Err.Description & " @ Hangup")
    Resume Next
  End Function

  Public Function Hold(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Hold
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("Hold", ConnectionId)
Error_Handler:
    DealError(Err.Description & " @ Hold")
    Resume Next
  End Function

  Public Function Unhold(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Unhold
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Held")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("Unhold", ConnectionId)
Error_Handler:
    DealError(Err.Description & " @ Unhold")
    Resume Next
  End Function

  ''' <summary>
  ''' Remembers the connection in m_TempXfer, so its later HELD state is shown as HELDXFER. The
  ''' destination is reduced to digits, * and #.
  ''' </summary>
  Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferBlind
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(Number) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    m_TempXfer = ConnectionId
    Return SendCommand("TransferBlind", ConnectionId, "Destination", DigitsOnly(Number))
Error_Handler:
    DealError(Err.Description & " @ TransferBlind(" & Number & ")")
    Resume Next
  End Function

  Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferVM
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(Number) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("TransferVM", ConnectionId, "Destination", DigitsOnly(Number))
Error_Handler:
    DealError(Err.Description & " @ TransferVM(" & Number & ")")
    Resume Next
  End Function

  Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.Deflect
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(Number) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Connection = GetConnection(ConnectionId, "Ringing")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("Deflect", ConnectionId, "Destination", DigitsOnly(Number))
Error_Handler:
    DealError(Err.Description & " @ Deflect(" & Number & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' Consult transfer. m_TempXfer makes the original call show as HELDXFER, which gives it Cancel
  ''' and Make call actions and the top held priority in SetActiveConnection until it leaves the
  ''' held state.
  ''' </summary>
  Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.SetupTransfer
    On Error GoTo Error_Handler
    Dim Connection As Connection
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(Number) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    m_TempXfer = ConnectionId

        Return SendCommand("SetupTransfer", ConnectionId, "Destination", DigitsOnly(Number))
Error_Handler:
    DealError(Err.Description & " @ SetupTransfer(" & Number & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' Unlike SetupTransfer, this does not set m_TempXfer, so the held call stays plain HELD.
  ''' </summary>
  Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.SetupConference
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(Number) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("SetupConference", ConnectionId, "Destination", DigitsOnly(Number))
Error_Handler:
    DealError(Err.Description & " @ SetupConference(" & Number & ")")
    Resume Next
  End Function

  ''' <summary>
  ''' ConnectionId is the held call and ConsultId the consultation call. ConsultId may be empty
  ''' here, unlike in TransferComplete and ConferenceComplete.
  ''' </summary>
  Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferCancel
    On Error GoTo Error_Handler
    Dim Connection As Connection
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Held,HeldXfer")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("TransferCancel", ConnectionId, "ConsultId", ConsultId)
Error_Handler:
    DealError(Err.Description & " @ TransferCancel")
    Resume Next
  End Function

  ' This function completes a consult transfer (connect the held party to the non-connected party)
  Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.TransferComplete
    On Error GoTo Error_Handler
    Dim Connection As Connection

    ' Both the held call and the consultation id are required. Only the held call is checked
    ' against the table.
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(ConsultId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Held,HeldXfer")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("TransferComplete", ConnectionId, "ConsultId", ConsultId)
Error_Handler:
    DealError(Err.Description & " @ TransferComplete")
    Resume Next
  End Function

  Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.ConferenceComplete
    On Error GoTo Error_Handler
    Dim Connection As Connection

    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(ConsultId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Held,HeldXfer")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("ConferenceComplete", ConnectionId, "ConsultId", ConsultId)
Error_Handler:
    DealError(Err.Description & " @ ConferenceComplete")
    Resume Next
  End Function

  ' Destined for the new messaging system - text instead of voice (fax/video)
  Public Function SendMessage(ByVal Destination As String, ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SendMessage
    On Error GoTo Error_Handler
    ' The packet's Text becomes the body. ThreadMessageId, when present, is passed along with it.
    ' SendCommand routes CreateAndSend to the MESSAGE entity without an Id.
    Dim Body As String = Packet.Value("Text")
    If Len(Destination) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    If Len(Body) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Return SendCommand("CreateAndSend", "", "Values\Destination", Destination, "Values\Body", Body, "Values\ThreadMessageId", Packet.Value("ThreadMessageId"))
Error_Handler:
    DealError(Err.Description & " @ SendMessage")
    Resume Next
  End Function
#End Region

  ''' <summary>
  ''' Requires a known connection and a non-empty DTMF string, which is sent unfiltered.
  ''' </summary>
  Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.SendDTMF
    On Error GoTo Error_Handler
    Dim Connection As Connection
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If Len(DTMF) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("SendDTMF", ConnectionId, "DTMF", DTMF)
Error_Handler:
    DealError(Err.Description & " @ SendDTMF")
    Resume Next
  End Function

  ''' <summary>
  ''' Recording start and stop always report COMMANDNOTSUPPORTED. Only suspend and resume are sent.
  ''' </summary>
  Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.RecordStart
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function RecordStop(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.RecordStop
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  'Mono recording. One connection handles one recording.
  Public Function RecordResume(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.RecordResume
    ' Sends the stored CallId of the connection along with the command.
    On Error GoTo Error_Handler
    Dim Connection As Connection
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("RecordResume", ConnectionId, "CallId", Connection.Value("CallId"))
Error_Handler:
    DealError(Err.Description & "  @  Accounts.RecordResume")
    Resume Next
  End Function

  'Mono recording. One connection handles one recording.
  Public Function RecordSuspend(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.RecordSuspend
    On Error GoTo Error_Handler
    Dim Connection As Connection
    If Len(ConnectionId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    Connection = GetConnection(ConnectionId, "Connected")
    If Connection Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    Return SendCommand("RecordSuspend", ConnectionId, "CallId", Connection.Value("CallId"))
Error_Handler:
    DealError(Err.Description & "  @  Accounts.RecordSuspend")
    Resume Next
  End Function

#Region " Send Commands "


  ''' <summary>
  ''' Builds one command packet and sends it without waiting. Device-level commands target DEVICE by
  ''' this device's Id; CreateAndSend and Send target MESSAGE; everything else targets CONNECTION by
  ''' ConnectionId. Up to four name/value pairs are added, skipping empty names; names may be paths
  ''' such as Values\Destination.
  ''' </summary>
  Private Function SendCommand(ByVal sCommand As String, ByVal ConnectionId As String,
                              Optional ByVal n1 As String = "", Optional ByVal p1 As Object = Nothing,
                              Optional ByVal n2 As String = "", Optional ByVal p2 As Object = Nothing,
                              Optional ByVal n3 As String = "", Optional ByVal p3 As Object = Nothing,
                              Optional ByVal n4 As String = "", Optional ByVal p4 As Object = Nothing
                             ) As UCClient.dbResult
    On Error GoTo Error_Handler
    'Prepare an generic command to be sent to the device or entity. Missing parameters are ignored.

    'Select case commands into each of the entity types. Then only basic parameters is needed. Connection state should only be obtained
    'at the deepes level 

    'commands of interest are:
    'MakeCall, Feature, Reset, Pickup 
    'AgentLogin, AgentLogout 

    Dim Packet As New UCClient.dbPacket("Packet")
    Dim sInternalCommand As String

    ' Returns a failure result, rather than raising an error, when the device is not loaded or the
    ' session is missing or disconnected.
    If Me.m_Device Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")
    If Me.m_Session Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    If Not m_Session.Connected Then Return New UCClient.dbResult("FAILURE", "NOTREADY")

    Packet.Value("Command") = sCommand
    'Are there any commands aimed at the device object (state)?
    Select Case UCase(sCommand)
      Case "MAKECALL", "FEATURE", "RESET", "PICKUP", "AGENTLOGIN", "AGENTLOGOUT"
        Packet.Value("Entity") = "DEVICE"
        Packet.Value("Id") = Me.m_Device.Id
      Case "CREATEANDSEND", "SEND"
        Packet.Value("Entity") = "MESSAGE"
      Case Else
        Packet.Value("Entity") = "CONNECTION"
        Packet.Value("Id") = ConnectionId
    End Select
    If Len(n1) > 0 Then Packet.Value(n1) = p1
    If Len(n2) > 0 Then Packet.Value(n2) = p2
    If Len(n3) > 0 Then Packet.Value(n3) = p3
    If Len(n4) > 0 Then Packet.Value(n4) = p4
    sInternalCommand = Common.GetGuid(False)
    ' RequestId is PENDING: plus a GUID. m_Session_AsyncResponse recognizes the prefix and strips
    ' its 8 characters to recover the GUID, which the caller already holds as PendingId.
    Packet.Value("RequestId") = "PENDING:" & sInternalCommand
    m_Session.Send(Packet) 'Issue asynchronous command to switch - using a sendCommand call to the telephone switch

    'Return confirmation of pending action to avoid MainWindow Lock until the call is complete.
    Packet = New UCClient.dbPacket("Packet")
    Packet.Value("PendingId") = sInternalCommand
    Return New UCClient.dbResult("PENDING", Packet)
Error_Handler:
    DealError(Err.Description & " @ SendCommand")
    Resume Next
  End Function
#End Region

  ''' <summary>
  ''' Shows the configuration form modally, with the passed config placed in the shared
  ''' devCommon.ConfigTemp, and returns whatever that holds when the dialog closes. The result is
  ''' not applied to this device here.
  ''' </summary>
  Public Function Configure(ByVal Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Configure
    On Error GoTo Error_Handler
    Dim oForm As New frmConfig
    devCommon.ConfigTemp = Config
    oForm.ConfigControl1.m_Device = Me
    oForm.ShowDialog()
    Return New UCClient.dbResult("SUCCESS", devCommon.ConfigTemp)
Error_Handler:
    DealError(Err.Description & " @ Configure")
    Resume Next
  End Function

#Region " Events "
  ''' <summary>
  ''' Only DISCONNECTED is handled: the device leaves the ready state and NOTREADY is posted.
  ''' Becoming ready again needs another Load.
  ''' </summary>
  Private Sub m_Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles m_Session.AsyncEvent
    On Error GoTo Error_Handler

    If sEventName = "DISCONNECTED" Then
      m_Ready = False
      PostEvent("NOTREADY")
    End If
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ m_Session_AsyncEvent")
    Resume Next
  End Sub

  ''' <summary>
  ''' Routes monitor callbacks by the part of the monitor id before the first colon, upper-cased. So
  ''' UC-CONN:42 becomes UC-CONN and Peer-Device:7 becomes PEER-DEVICE.
  ''' </summary>
  Private Sub m_Session_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles m_Session.AsyncMonitor
    On Error GoTo Error_Handler ' If an error arises the error trap will resume to the next line
    Dim oVal As UCClient.dbPacket
    Dim sCallState As String
    Dim sConnectionId As String
    Dim iDuration As Integer

    sMonitorId = UCase(Left(sMonitorId, InStr(sMonitorId & ":", ":") - 1))
    Select Case sMonitorId

      Case "UC-CONN" 'multiple device monitoring
UC_CONN:
        sConnectionId = xPacket.Value("Id")

        Select Case UCase(sEventName)
          Case "ADD", "INITIAL", "UPDATE"
            oVal = xPacket.SubPacket("Values")
            sCallState = UCase(oVal.Value("State"))
            ' Updates for completed connections are dropped. The others get a DurationTotal that
            ' sums the connected, ringing, held and other durations, for example 30 + 5 + 10 + 0 =
            ' 45.
            If oVal.Value("Completed", False) <> True Then
              'Calculate local start of call new code to be used with complete monitor
              iDuration = oVal.Value("Call\DurationConnected", 0) + oVal.Value("Call\DurationRinging", 0)
              iDuration += oVal.Value("Call\DurationHeld", 0) + oVal.Value("Call\DurationOther", 0)

              oVal.Value("Call\DurationTotal") = iDuration
              'Transfer routine keeps track of which state the connection is in...
              If sConnectionId = m_TempXfer Then
                ' For the connection under transfer, HELD is relabelled HELDXFER. Any state other
                ' than HELD or HELDXFER ends the tracking.
                If sCallState = "HELD" Then
                  sCallState = "HELDXFER"
                ElseIf sCallState <> "HELDXFER" Then
                  m_TempXfer = ""
                End If
              End If
              'Connection state
              PostConnectionEvent(sConnectionId, sCallState, oVal)
            End If
          ' REMOVE is reported as CLEARED, which frees the slot, or does nothing for an unknown
          ' Id.
          Case "REMOVE"
            oVal = xPacket.SubPacket("Values")
            'Connection state
            PostConnectionEvent(sConnectionId, "CLEARED")
        End Select

      ' A call ringing on one of the ringing devices gets Additional=1 and joins the normal
      ' connection path. Any other state on those devices is treated as REMOVE, so the call leaves
      ' this client once it stops ringing there.
      Case "UC-RING" 'needed to set the ,"Additional=1" for the RINGING connections in other devices. To do the "second click= deflect call"
        Select Case UCase(xPacket.Value("Values\State")).ToString
          Case "RINGING"
            xPacket.Value("Values\Additional") = "1"
          Case Else
            sEventName = "REMOVE"
        End Select
        GoTo UC_CONN

      ' Only additions to the history monitor are forwarded, as CONNECTIONCOMPLETE with the row
      ' values.
      Case "UC-COMPLETE"
        If UCase(sEventName) = "ADD" Then
          PostEvent("CONNECTIONCOMPLETE", xPacket.SubPacket("Values"))
        End If

      ' Class types MR, MA and MJ are the peer request, accept and reject messages that
      ' RequestPeer and AcceptPeer send. A request's Body is copied to Message before posting.
      ' Other messages go out as MESSAGEUPDATE, and removals as MESSAGEREMOVE with the whole
      ' packet.
      Case "UC-MESSAGES"
        If UCase(sEventName) = "REMOVE" Then
          PostEvent("MESSAGEREMOVE", xPacket)
        Else
          Select Case UCase(xPacket.Value("Values\ClassType").ToString)
            Case "MR"
              xPacket.Value("Values\Message") = xPacket.Value("Values\Body")
              PostEvent("PEERREQUEST", xPacket.SubPacket("Values"))
            Case "MA"
              PostEvent("PEERACCEPT", xPacket.SubPacket("Values"))
            Case "MJ"
              PostEvent("PEERREJECT", xPacket.SubPacket("Values"))
            Case Else
              PostEvent("MESSAGEUPDATE", xPacket.SubPacket("Values"))
          End Select
        End If

      ' The peer type is put back in front of the Id, so PEERUPDATE ids match the Type:Id form
      ' used by GetPeers and GetPeer.
      Case "PEER-DEVICE"
        PostPeerEvent("Device:" & xPacket.Value("Values\Id"), xPacket.Value("Values\ShortName"), xPacket.Value("Values\Name"), xPacket.Value("Values\State"), xPacket.SubPacket("Values"))
      Case "PEER-USER"
        PostPeerEvent("User:" & xPacket.Value("Values\Id"), xPacket.Value("Values\ShortName"), xPacket.Value("Values\Name"), xPacket.Value("Values\State"), xPacket.SubPacket("Values"))

    End Select
    Exit Sub

Error_Handler:
    DealError(Err.Description & " @ m_Session_AsyncMonitor")
    Resume Next
  End Sub

  ''' <summary>
  ''' The text test matches any change name containing State, such as UserState or ForwardState.
  ''' Each match calls PostStateEvent with the current State, which drops repeats. ACCOUNTUPDATE
  ''' follows every time with a clone of the entity.
  ''' </summary>
  Private Sub m_Device_Updated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String) Handles m_Device.Updated
    'Get home state description
    On Error GoTo Error_Handler
    If InStr(sChanges, "State", vbTextCompare) Then PostStateEvent(CStr(m_Device.Value("State")))
    PostEvent("ACCOUNTUPDATE", m_Device.Clone)
    Exit Sub
Error_Handler:
    DealError(Err.Description & " @ m_Device_Updated")
    Resume Next
  End Sub

#End Region

  ''' <summary>
  ''' Accepts Type:Id, or a bare Id treated as a Device. The monitor name Peer-Type:Id reaches
  ''' AsyncMonitor as PEER-DEVICE or PEER-USER. A PENDING reply is reported as SUCCESS.
  ''' </summary>
  Public Function MonitorPeer(ByVal sId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.MonitorPeer
    'Implement only in devices that are going to moitor from the deviceUC class
    On Error GoTo Error_Handler
    Dim Result As UCClient.dbResult
    Dim sEntity As String
    Dim sFields As String
    If InStr(sId, ":") > 0 Then
      sEntity = Left(sId, InStr(sId, ":") - 1)
      sId = Mid(sId, InStr(sId, ":") + 1)
      sFields = "Id,ShortName,Name,Department,State,UserState,DirectionState,MessageState,ContactState,DndState,ForwardState,CurrentTel,AbsenceText,Hide"
    Else
      'Inserts the sId searched for 
      sEntity = "Device"
      sFields = "Id,ShortName,Name,Department,State,UserState,DirectionState,MessageState,ContactState,DndState,ForwardState,CurrentTel,AbsenceText,Hide"
    End If
    Result = m_Session.dbMonitor(sEntity, "Peer-" & sEntity & ":" & sId, New UCClient.dbFilter("Id", sId), New UCClient.dbEvents(sFields), Nothing, New UCClient.dbOptions("InitialValues"), "Ignore", Nothing)
    If Result.ToString = "PENDING" Then Return New UCClient.dbResult("SUCCESS")
    Return Result
Error_Handler:
    DealError(Err.Description & "  @  MonitorPeer")
    Resume Next
  End Function

  ''' <summary>
  ''' Ends the monitor named Peer- plus sId, so sId must be given in the same Type:Id form that
  ''' started it.
  ''' </summary>
  Public Function UnmonitorPeer(ByVal sId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.UnmonitorPeer
    'Not necessary to implement only if you call MonitorXXX
    On Error GoTo Error_Handler
    'Remove this monitor from the list of monitors
    If m_Session Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    m_Session.dbMonitorEnd("Peer-" & sId)
    Return New UCClient.dbResult("SUCCESS")
Error_Handler:
    DealError(Err.Description & "  @  UnmonitorPeer")
    Resume Next
  End Function

#Region " History "
  ''' <summary>
  ''' Reads call history for this device only. DeviceId overrides any value the caller supplied, and
  ''' the All entry is removed. Rows are sorted on Start and paged by iMaxRows and iPageNo, with a
  ''' Timeout of 15000.
  ''' </summary>
  Public Function GetCalls(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.GetCalls
    On Error GoTo Error_Handler
    Dim sEntity As String
    Dim xFields As UCClient.dbFields = Nothing
    Dim xSorts As New UCClient.dbSorts("Start", True)
    Dim xOptions As New UCClient.dbOptions("MaxRows=" & iMaxRows & ",PageNo=" & iPageNo)
    Dim Result As UCClient.dbResult

    If m_Device Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    If Filter Is Nothing Then Filter = New UCClient.dbFilter
    Filter.Remove("All")

    sEntity = "CONNECTIONHISTORY"
    xFields = New UCClient.dbFields("Start,Direction,DurationTotal,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CallerContact\ClassType,CallerContact\ForeignId,CalledContact\Id,CalledContact\Name,CalledContact\ClassType,CalledContact\ForeignId,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded,CallHistory\Trunk,CallHistory\DurationTotal")
    Filter.Value("DeviceId") = m_Device.Id
    xOptions.Value("Timeout") = "15000"
    Result = m_Session.dbGet(sEntity, New UCClient.dbFilter(Filter), xFields, xSorts, xOptions)
    Return Result
Error_Handler:
    DealError(Err.Description & "  @  GetCalls")
    Resume Next
  End Function

  ''' <summary>
  ''' A negative iMaxRows sets the sort flag on Sent, while its absolute value sets the page size;
  ''' for example -20 gives 20 rows with the flag True. Voice and fax types are refused. The filter
  ''' names both the device and user ids, and the Unique option on ThreadMessageId returns one row
  ''' per thread.
  ''' </summary>
  Public Function GetThreads(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
    On Error GoTo Error_Handler
    Dim sEntity As String
    Dim xFields As UCClient.dbFields = Nothing
    Dim xSorts As New UCClient.dbSorts("Start", True)
    Dim xOptions As New UCClient.dbOptions("MaxRows=" & Math.Abs(iMaxRows) & ",PageNo=" & iPageNo)
    Dim Result As UCClient.dbResult

    If Filter Is Nothing Then Filter = New UCClient.dbFilter
    Filter.Remove("All")
    If UCase(Filter.Value("Type")) = "VOICE" Then Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    If UCase(Filter.Value("Type")) = "FAX" Then Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    sEntity = "MESSAGE"
    xFields = New UCClient.dbFields("All,CreateUser\ShortName,CreateUser\Name")
    xSorts = New UCClient.dbSorts("Sent", iMaxRows < 0)

    'MUST ALSO CONTAIN USER!
    If Not m_Device Is Nothing Then
      Filter.Value("UserId") = m_Device.Id
    End If
    If Not m_Session Is Nothing AndAlso Not m_Session.User Is Nothing Then Filter.AppendValues("UserId=" & m_Session.User.Id)

    If Filter.Count = 0 Then Return New UCClient.dbResult("FAILURE", "NOENTITY")

    'WE START WITH LATEST MESSAGE AND SELECT THE REST...
    xOptions.Add("Unique\ThreadMessageId", "1")

    Result = m_Session.dbGet(sEntity, New UCClient.dbFilter(Filter), xFields, xSorts, xOptions)
    Return Result
Error_Handler:
    DealError(Err.Description & "  @  GetThreads")
    Resume Next
  End Function

  ''' <summary>
  ''' Same query as GetThreads without collapsing threads and without the type check. It needs a
  ''' loaded device and a session.
  ''' </summary>
  Public Function GetMessages(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
    On Error GoTo Error_Handler
    Dim sEntity As String
    Dim xFields As UCClient.dbFields = Nothing
    Dim xSorts As New UCClient.dbSorts("Start", True)
    Dim xOptions As New UCClient.dbOptions("MaxRows=" & Math.Abs(iMaxRows) & ",PageNo=" & iPageNo)
    Dim Result As UCClient.dbResult

    If Filter Is Nothing Then Filter = New UCClient.dbFilter
    Filter.Remove("All")

    sEntity = "MESSAGE"
    xFields = New UCClient.dbFields("All,CreateUser\ShortName,CreateUser\Name")
    xSorts = New UCClient.dbSorts("Sent", iMaxRows < 0)

    'MUST ALSO CONTAIN USER!
    Filter.Value("UserId") = Me.m_Device.Id
    If Not m_Session.User Is Nothing Then Filter.AppendValues("UserId=" & m_Session.User.Id)

    Result = m_Session.dbGet(sEntity, New UCClient.dbFilter(Filter), xFields, xSorts, xOptions)
    Return Result
Error_Handler:
    DealError(Err.Description & "  @  GetMessages")
    Resume Next
  End Function

  ''' <summary>
  ''' Only company search is supported, with CONTACT accepted as another name for it. MaxRows moves
  ''' from the filter to the options, defaulting to 50. Telephone entries are copied under the name
  ''' Who, and Who, What and Where entries as they are, into CompanyWord. Other filter entries are
  ''' not used, and results are sorted by DisplayName.
  ''' </summary>
  Public Function Search(ByVal sType As String, ByVal Filter As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Search
    On Error GoTo Error_Handler
    Dim Result As UCClient.dbResult
    Dim FilterCont As New UCClient.dbFilter
    Dim oOptions As New UCClient.dbOptions("Timeout=15000")
    If m_Session Is Nothing Then Return New UCClient.dbResult("FAILURE", "UNDERLYING")
    If Not m_Session.Connected Then Return New UCClient.dbResult("FAILURE", "UNDERLYING")

    If Filter Is Nothing Then Filter = New UCClient.dbFilter
    oOptions.Add("MaxRows", Filter.Value("MaxRows", 50))
    Filter.Remove("MaxRows")
    Filter.Remove("All")

    If UCase(sType) = "CONTACT" Then sType = "COMPANY"

    If UCase(sType) = "COMPANY" Then
      Dim xW As UCClient.dbPacket = FilterCont.SubPacket("CompanyWord", True)
      Dim [oR] As UCClient.dbPacket
      For Each [oR] In Filter.SubPackets
        Select Case UCase([oR].Name)
          Case "TELEPHONE"
            xW.Append([oR].Clone("Who"))
          Case "WHO", "WHAT", "WHERE"
            xW.Append([oR].Clone)
        End Select
      Next
      Result = m_Session.dbGet(sType, FilterCont, Nothing, New UCClient.dbSorts("DisplayName"), oOptions)

    Else
      Result = New UCClient.dbResult("FAILURE", "WRONGTYPE") '- Is only contact search allowed
    End If
    Return Result
Error_Handler:
    DealError(Err.Description & "  @  Search")
    Resume Next
  End Function

  ''' <summary>
  ''' Replies tagged PENDING: become PendingEvent. The RINGINGDEVICES reply becomes a DeviceId
  ''' filter for the UC-RING connection monitor, and an empty reply ends that monitor.
  ''' </summary>
  Private Sub m_Session_AsyncResponse(ByVal sRequestId As String, ByVal Result As UCClient.dbResult) Handles m_Session.AsyncResponse
    On Error GoTo Error_Handler
    If Left(sRequestId, 8) = "PENDING:" Then
      PostPendingEvent(Mid(sRequestId, 9), Result)
    ElseIf sRequestId = "RINGINGDEVICES" Then
      Dim Filter As New UCClient.dbFilter
      Dim Row As UCClient.dbPacket
      For Each Row In Result.Entities
        Filter.Add("DeviceId", Row.Id)
      Next
      If Filter.Count > 0 Then
        Result = m_Session.dbMonitor("CONNECTION", "UC-RING:" & m_Device.Id, Filter, Nothing, New UCClient.dbFields("All,Call\All"), New UCClient.dbOptions("InitialValues"))
      Else
        m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
      End If
    End If
    Exit Sub
Error_Handler:
    HandleError("m_Session_AsyncResponse", Err)
    Resume Next
  End Sub

  ''' <summary>
  ''' THREAD deletes every message of the thread whose UserId is the user's or the device's. MESSAGE
  ''' deletes one message by Id. Other types return Nothing.
  ''' </summary>
  Public Overloads Function Delete(ByVal sType As String, ByVal sEntityId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Delete
    'Contact, connection, message 
    On Error GoTo Error_Handler
    Dim oFilter As UCClient.dbFilter
    If Len(sEntityId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    If UCase(sType) = "THREAD" Then
      oFilter = New UCClient.dbFilter
      oFilter.Add("ThreadMessageId", sEntityId)
      oFilter.Add("UserId", m_Session.User.Id)
      oFilter.Add("UserId", m_Device.Id)
      Return m_Session.dbDelete("MESSAGE", oFilter)
    ElseIf UCase(sType) = "MESSAGE" Then
      Return m_Session.dbDelete("MESSAGE", New UCClient.dbFilter("Id", sEntityId))
    End If
    Exit Function
Error_Handler:
    DealError(Err.Description & " @ DeleteMessage")
    Resume Next
  End Function
#End Region

#Region "Messaging"
  ''' <summary>
  ''' Only CONNECTION is supported. The Id is taken out of the values and used as the filter, so it
  ''' is not written as a field. The update is not awaited, and SUCCESS is returned even when no Id
  ''' was given.
  ''' </summary>
  Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.Save, UCClient.Interfaces.IDeviceTelephony.Save
    On Error GoTo Error_Handler
    Dim sConnectionId As String
    If UCase(sType) = "CONNECTION" Then
      sConnectionId = xValues.Value("Id")
      xValues.Value("Id") = ""
      'First do it then wait for ASYNC. Only update if complete, if not request results again until it is.
      If Len(sConnectionId) > 0 Then
        m_Session.dbSet("CONNECTION", New UCClient.dbFilter("Id", sConnectionId), xValues, Nothing, "IGNORE")
      End If
      Return New UCClient.dbResult("SUCCESS")
    Else
      Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End If

Error_Handler:
    DealError(Err.Description & " @ Save")
    Resume Next
  End Function

  ''' <summary>
  ''' bRead True writes Unread=False and False writes Unread=True. THREAD applies the change to
  ''' every message sharing that ThreadMessageId.
  ''' </summary>
  Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SetRead
    On Error GoTo Error_Handler
    If Len(sMessageId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
    sEntityType = UCase(sEntityType)
    If sEntityType = "MESSAGE" Then
      Return m_Session.dbSet("MESSAGE", New UCClient.dbFilter("Id", sMessageId), New UCClient.dbValues("Unread=" & IIf(bRead, False, True)))
    ElseIf sEntityType = "THREAD" Then
      Return m_Session.dbSet("MESSAGE", New UCClient.dbFilter("ThreadMessageId", sMessageId), New UCClient.dbValues("Unread=" & IIf(bRead, False, True)))
    Else
      Return New UCClient.dbResult("FAILURE", "NOENTITY")
    End If
Error_Handler:
    DealError(Err.Description & " @ SetRead")
    Resume Next
  End Function
#End Region

  Public Function GetActions(ByVal oEntity As UCClient.dbPacket, ByVal sEntityType As String) As UCClient.dbPacket
    On Error GoTo Error_Handler
    'actions should be set on dataset here.
    Return Nothing
Error_Handler:
    DealError(Err.Description & "  @  basDevice.GetActions")
    Resume Next
  End Function

#Region "Devicecontacts"
  ''' <summary>
  ''' With bStyleOnly the answer comes from the text alone. Example: 1234 is all digits with length
  ''' 3 to 5, so vrExtension; 12345678 and +451234 give vrTelephone; anything with @ is vrNonEntity.
  ''' Otherwise the destination is looked up as a user, then as a DE-class device, by upper-cased
  ''' ShortName or Name, giving vrEntity on a hit and vrNoEntry otherwise.
  ''' </summary>
  Public Overridable Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As UCClient.Interfaces.ValidationResult Implements UCClient.Interfaces.IDeviceContacts.ValidateDestination, UCClient.Interfaces.IDeviceTelephony.ValidateDestination, UCClient.Interfaces.IDeviceMessaging.ValidateDestination
    '# Returns the following constants depending on the style or meaning of the input value
    '# is a general contact related to the device
    '# is valid DE - Destination Extension      - MUST BE ENTERED AS XXXXX
    '# is valid DT - Destination Telephone      - MUST BE ENTERED AS +45XXXXXXXX
    '# is valid DS - Destination Short Number   - MUST BE ENTERED AS QXXXXXXXQ or wwww trumped only when greater than NNN
    'Python DIALER gives the following:
    '    +                 Prefix for international numbers
    '    [0-9]             Generic digit
    '    [1-9]             Leading digit for destinations
    '    [x]               Substitute digit, X[X[X]]
    '    T                 T - Trunk Access Code table number (see above about multiple trunks)
    '    ![0-9]            Display digit
    '    W                 Write Tel number
    '    *                 NOT ALLOWED: System transfer tone
    '    #                 NOT ALLOWED: TeleUSE key      

    On Error GoTo Error_Handler

    If bStyleOnly Then
      'Basic test - if nothing was send back without any validation
      If Len(sDestination) = 0 Then Return UCClient.Interfaces.ValidationResult.vrNoEntry

        If InStr(sDestination, "@") > 0 Then Return UCClient.Interfaces.ValidationResult.vrNonEntity

        'XXXXX
        If DigitsOnly(sDestination) = sDestination Then
          If Len(sDestination) > 2 And Len(sDestination) < 6 Then Return UCClient.Interfaces.ValidationResult.vrExtension
          Return UCClient.Interfaces.ValidationResult.vrTelephone
        End If
      'XXXXXXXX
      Return UCClient.Interfaces.ValidationResult.vrTelephone
      'Phone Numbers in other formats must be validated against database. Lookup. Must be done somewhere.(UCGate or CCM for instance)
    End If

    'Ext type validation (querying against central) - It should not be externally validated.
    'Is extension OR name. Else same result.

    If InStr(sDestination, "@") > 0 Then Return UCClient.Interfaces.ValidationResult.vrNonEntity

    Dim Result As UCClient.dbResult
    Dim Filter As New UCClient.dbFilter
    Filter.Value("Condition.Or\ShortName") = UCase(sDestination)
    Filter.Value("Condition.Or\Name") = UCase(sDestination)

        If Len(sDestination) = 0 Then Return UCClient.Interfaces.ValidationResult.vrNoEntry

        ' see if the user is statring to write part of a name
        Result = m_Session.dbGet("USER", Filter, New UCClient.dbFields("Id"))
        If Result.Success Then
          If Result.Entities.Count > 0 Then Return UCClient.Interfaces.ValidationResult.vrEntity
        End If

        'DEVICE
        Filter.Add("ClassType", "DE")
        ' The same filter is reused, so the device query keeps the ShortName/Name condition and
        ' adds ClassType DE.
        Result = m_Session.dbGet("DEVICE", Filter, New UCClient.dbFields("Id"))
        If Result.Success Then
          If Result.Entities.Count > 0 Then Return UCClient.Interfaces.ValidationResult.vrEntity
        End If
        Return UCClient.Interfaces.ValidationResult.vrNoEntry
Error_Handler:
    DealError(Err.Description & "  @  basDevice.ValidateDestination")
    Resume Next
  End Function
#End Region

  ''' <summary>
  ''' An empty state returns an empty string rather than the first connection, which GetConnection
  ''' would give. Otherwise the result is the first connection whose state is in the comma list.
  ''' </summary>
  Public Function GetConnectionId(ByVal sState As String) As String Implements UCClient.Interfaces.IDeviceTelephony.GetConnectionId
    On Error GoTo Error_Handler

    'GetPartyByValue + GetParty basic function
    If Len(sState) = 0 Then Return ""
    Dim Connection As Connection
    Connection = GetConnection("", sState)
    If Connection Is Nothing Then Return ""
    GetConnectionId = Connection.Id
    Exit Function

Error_Handler:
    DealError(Err.Description & "  @  GetConnectionId")
    Resume Next
  End Function

  Public Function CacheRecord() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.CacheRecord
    'Sends the BasicId, ExtensionId, SubExtensionId, Name and Company W/O sending to Client.
    'In the client (HistoryMailer?) these details will be used to display information about a cache selected item, a mailer for instance. 
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function CacheStart(ByVal sType As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.CacheStart
    ' Sends the BasicID and if different the extensionId/SubEextension depending on the mail_type present.
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function CacheStop() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.CacheStop
    ' Stops sending BasicId and clears BasicId and any ExtensionId..
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  ''' <summary>
  ''' Opens a contact form. SHOWCONTACT needs an id and passes the given values to the form.
  ''' CREATECONTACT starts a blank contact prefilled from the call values. Other actions return
  ''' COMMANDNOTSUPPORTED.
  ''' </summary>
  Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.DoAction
    'Actions are composed of the action part of the format key
    'sAkder in this case.
    'Operation, Properties
    'State, On|Off
    'Open,sType="Contact",sId=3423423
    'Used for Contact Browsing, it should emulate the open contact function
    'Group is contacts group, ContactId is the contact id of the master extension, BasicId is the Main contact Id 
    On Error GoTo Error_Handler
    Dim ctx As New frmContact
    Dim sTel As String

    Select Case UCase(sAction)
      Case "SHOWCONTACT"
        If Len(sContactId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")

        ' Create a contact form for this contact Id 
        ctx.m_devUC = Me
        ctx.Id = sContactId
        ctx.Packet = xValues

      Case "CREATECONTACT"
        ctx.m_devUC = Me
        ctx.Packet = New UCClient.dbPacket
        If Not xValues Is Nothing Then
          sTel = Trim(xValues.Value("DisplayTel"))
          ' DisplayTel is used for Phone1 unless it is empty or contains +; in those cases the raw
          ' Tel is used.
          If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then
            sTel = xValues.Value("Tel")
          End If

          ctx.Packet.Value("Telephone\Phone1") = sTel
          ' The area name becomes the town only when the number's area is neither non-geographic
          ' nor mobile.
          If IsFalse(xValues.Value("Location\Area\NonGeographic")) And IsFalse(xValues.Value("Location\Area\Mobile")) Then ctx.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name")
        End If
      Case Else
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Select


    'Contact form
    ctx.Show()
    ' Setting TopMost on and then off raises the form above other windows once without leaving it
    ' pinned on top.
    ctx.TopMost = True
    ctx.TopMost = False
    ctx.BringToFront()

    Return New UCClient.dbResult("SUCCESS")
Error_Handler:
    DealError(Err.Description & "  @  basDevice.DoAction")
    Resume Next
  End Function

  Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.GetContactData
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  'LEGACY COMMAND SET NEEDED FOR LEGACY CONTACTBROWSER
  Public Function ConnectionCommand(ByVal sCommand As String, ByVal sDestination As String) As UCClient.dbResult
    'basic function
    On Error GoTo Error_Handler
    Dim sHeldId As String
    Dim sConnId As String
    'format MakeCall(Destination=2221,ConnectionId=2345)
    'format Complete(ConnectionId=2345,HeldId=33422)

    If Len(sCommand) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")

    ' Parses the Action strings built by AddCallActions. Example: Hangup(,ConnectionId=c1) gives
    ' command Hangup and connection c1. For Complete(,ConnectionId=c1,HeldConnectionId=h1), the
    ' text after ConnectionId= up to ) is c1,HeldConnectionId=h1, which is then cut at the first
    ' comma to c1.
    sConnId = Mid(sCommand & "ConnectionId=", InStr(sCommand & "ConnectionId=", "ConnectionId=", vbTextCompare) + 13)
    sConnId = Left(sConnId, InStr(sConnId & ")", ")") - 1)
    sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)

    sHeldId = Mid(sConnId & "HeldConnectionId=", InStr(sConnId & "HeldConnectionId=", "HeldConnectionId=", vbTextCompare) + 17)
    sConnId = Left(sConnId, InStr(sConnId & ",", ",") - 1)

    ' The results of the dispatched calls are discarded, and PENDING is returned for every
    ' command, including unknown ones.
    Select Case UCase(sCommand)
      Case "MAKECALL"
        MakeCall(Trim(sDestination))
      Case "CONSULT"
        SetupTransfer(sConnId, Trim(sDestination))
      Case "DEFLECT"
        Deflect(sConnId, Trim(sDestination))
      Case "TRANSFER"
        TransferBlind(sConnId, Trim(sDestination))
      Case "PICKUP"
        Pickup(Trim(sDestination))
      Case "ANSWER"
        Answer(sConnId)
      Case "HANGUP"
        Hangup(sConnId)
      Case "HOLD"
        Hold(sConnId)
      Case "UNHOLD"
        Unhold(sConnId)
      Case "COMPLETE"
        TransferComplete(sHeldId, sConnId)
      Case "CANCEL"
        TransferCancel(sHeldId, sConnId)
      Case "SENDDTMF", "SENDDIGITS"
        SendDTMF(sConnId, sDestination)
      Case "RECORDSUSPEND"
        RecordSuspend(sConnId)
      Case "RECORDRESUME"
        RecordResume(sConnId)
    End Select

    Return New UCClient.dbResult("PENDING")
Error_Handler:
    DealError(Err.Description & "  @  basDevice.ConnectionCommand")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns the text unchanged until a Translation is set through SetProperty("TRANSLATION").
  ''' </summary>
  Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
    On Error GoTo Error_Handler
    If m_Translate Is Nothing Then Return sText
    Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
Error_Handler:
    DealError(Err.Description & "  @  basDevice.QT")
    Resume Next
  End Function

  ''' <summary>
  ''' Replies to a peer request with a message of class MA for accept or MJ for reject. The
  ''' UC-MESSAGES handler maps those class types to PEERACCEPT and PEERREJECT.
  ''' </summary>
  Public Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDevicePeers.AcceptPeer
    On Error GoTo Error_Handler
    If Len(sShortName) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Return SendCommand("CreateAndSend", "", "Values\Destination", sShortName, "Values\ClassType", IIf(bAccept, "MA", "MJ"))
Error_Handler:
    DealError(Err.Description & " @ AcceptPeer")
    Resume Next
  End Function

  ''' <summary>
  ''' Sends a message of class MR with the request text as Body. The UC-MESSAGES handler turns such
  ''' a message into PEERREQUEST, with Body copied to Message.
  ''' </summary>
  Public Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevicePeers.RequestPeer
    On Error GoTo Error_Handler
    If Len(sShortName) = 0 Then Return New UCClient.dbResult("FAILURE", "NODESTINATION")
    Return SendCommand("CreateAndSend", "", "Values\Destination", sShortName, "Values\ClassType", "MR", "Values\Body", sMessage)
Error_Handler:
    DealError(Err.Description & " @ RequestPeer")
    Resume Next
  End Function

  Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.DoAction
    Return DoAction(sAction, sContactId, Nothing)
  End Function

  Public Function GetMessages(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
    Return GetMessages(Filter, iMaxRows, 1)
  End Function

  Public Function GetThreads(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
    Return GetThreads(Filter, iMaxRows, 1)
  End Function

  Public Function GetPeers() As UCClient.dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeers
    Return GetPeers(Nothing)
  End Function

  Public Function GetPicture(ByVal sPicture As String) As System.Drawing.Image Implements UCClient.Interfaces.IDevice.GetPicture
    Return GetPicture(sPicture, "")
  End Function
#End Region
End Class
