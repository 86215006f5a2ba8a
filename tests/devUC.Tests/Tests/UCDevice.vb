' The tests share open forms and UDP port 21059: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A devUC device created as the program creates it (from bin/devUC.dll), on a session of
''' its own logged in to the stand-in, with the events it raises collected for the test.</summary>
Public Class UCDevice
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))

    Public ReadOnly Device As IDevice
    Public ReadOnly Session As Session
    Public ReadOnly DeviceId As String
    Public ReadOnly ShortName As String
    Public ReadOnly LoadResult As dbResult
    Private ReadOnly m_Events As New List(Of dbPacket)
    Private ReadOnly m_Pending As New Concurrent.ConcurrentDictionary(Of String, dbResult)
    Private m_Cursor As Integer

    ''' <summary>A device as the program creates it, not initialized nor loaded.</summary>
    Public Shared Function Create() As IDevice
        Dim oDevice As IDevice = CType(CreateNetObjectFrom(Path.Combine(Root, "bin", "devUC.dll"), "devUC.Device"), IDevice)
        Assert.NotNull(oDevice)
        oDevice.SetProperty("Translation", New Translation())
        Return oDevice
    End Function

    ''' <summary>sUser "" lets the device connect by itself from its configuration's Server.</summary>
    Public Sub New(ByVal sServer As String, ByVal sShortName As String, Optional ByVal sUser As String = "alice")
        ShortName = sShortName
        Device = Create()
        AddHandler Device.DeviceEvent, Sub(xPacket)
                                           SyncLock m_Events
                                               m_Events.Add(xPacket.Clone())
                                           End SyncLock
                                       End Sub
        AddHandler Device.PendingEvent, Sub(Result) m_Pending(CStr(Result.Value("PendingId"))) = Result
        If sUser <> "" Then
            Session = New Session()
            Dim Result As dbResult = Session.AutoConnect(sServer, "UCDevice", sUser, "", "Client")
            Assert.True(Result.Success, Result.ErrorCode & " " & Result.ErrorText)
            Device.SetProperty("Session", Session)
        End If
        Assert.True(Device.Initialize(New dbPacket("Configuration", "Server=" & sServer & ",Device=" & sShortName & ",Id=" & GetGuid())).Success)
        LoadResult = Device.Load()
        If Session Is Nothing Then Session = CType(Device.GetProperty("SESSION"), Session)
        DeviceId = CStr(Device.GetProperty("Id"))
    End Sub

    Public ReadOnly Property Tel As IDeviceTelephony
        Get
            Return CType(Device, IDeviceTelephony)
        End Get
    End Property

    Public ReadOnly Property Msg As IDeviceMessaging
        Get
            Return CType(Device, IDeviceMessaging)
        End Get
    End Property

    Public ReadOnly Property Peers As IDevicePeers
        Get
            Return CType(Device, IDevicePeers)
        End Get
    End Property

    Public ReadOnly Property Contacts As IDeviceContacts
        Get
            Return CType(Device, IDeviceContacts)
        End Get
    End Property

    ''' <summary>Waits for the next event of that name (and match) after the last one waited for;
    ''' fails the test when none comes.</summary>
    Public Function WaitFor(ByVal sEvent As String, Optional ByVal oMatch As Func(Of dbPacket, Boolean) = Nothing) As dbPacket
        Dim xFound As dbPacket = Nothing
        Dim bFound As Boolean = Wait(Function()
                                         SyncLock m_Events
                                             For i As Integer = m_Cursor To m_Events.Count - 1
                                                 If String.Equals(CStr(m_Events(i).Value("Event")), sEvent, StringComparison.OrdinalIgnoreCase) AndAlso (oMatch Is Nothing OrElse oMatch(m_Events(i))) Then
                                                     xFound = m_Events(i)
                                                     m_Cursor = i + 1
                                                     Return True
                                                 End If
                                             Next
                                         End SyncLock
                                         Return False
                                     End Function)
        Assert.True(bFound, "no " & sEvent & " event; seen: " & Seen())
        Return xFound
    End Function

    ''' <summary>The next CONNECTIONUPDATE of the connection in that state.</summary>
    Public Function WaitState(ByVal sConnectionId As String, ByVal sState As String) As dbPacket
        Return WaitFor("CONNECTIONUPDATE", Function(p) CStr(p.Value("State")) = sState AndAlso (sConnectionId = "" OrElse CStr(p.Value("ConnectionId")) = sConnectionId))
    End Function

    ''' <summary>The server's answer to a command sent as PENDING.</summary>
    Public Function WaitPending(ByVal Pending As dbResult) As dbResult
        Assert.True(Pending.Pending, Pending.Status & " " & Pending.ErrorCode)
        Dim sId As String = CStr(Pending.Value("PendingId"))
        Assert.True(Wait(Function() m_Pending.ContainsKey(sId)), "no answer to " & sId)
        Return m_Pending(sId)
    End Function

    Public Function Seen() As String
        SyncLock m_Events
            Return Join(m_Events.Select(Function(p) CStr(p.Value("Event")) & If(p.HasValue("State"), ":" & CStr(p.Value("State")), "")).ToArray(), " ")
        End SyncLock
    End Function

    Public Shared Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If oCheck() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Now < dEnd
        Return oCheck()
    End Function

    ''' <summary>Sends a command packet to the stand-in as it is, e.g. "Command=Ring,Entity=DEVICE,...";
    ''' returns the server's answer.</summary>
    Public Shared Function Command(ByVal oSession As Session, ByVal sValues As String) As dbResult
        Dim sRequestId As String = "T:" & GetGuid(False)
        Dim Result As dbResult = Nothing
        Dim oHandler As Session.AsyncResponseEventHandler = Sub(sId, r)
                                                                If sId = sRequestId Then Result = r
                                                            End Sub
        AddHandler oSession.AsyncResponse, oHandler
        oSession.Send(New dbPacket("Packet", sValues & ",RequestId=" & sRequestId))
        Wait(Function() Result IsNot Nothing)
        RemoveHandler oSession.AsyncResponse, oHandler
        Assert.NotNull(Result)
        Return Result
    End Function

    ''' <summary>Rings the device from an outside number, as the stand-in's ring subcommand does.</summary>
    Public Function RingFrom(ByVal sFrom As String) As String
        Dim Result As dbResult = Command(Session, "Command=Ring,Entity=DEVICE,Destination=" & ShortName & ",From=" & sFrom & ",Name=Carol Jones")
        Assert.True(Result.Success, Result.ErrorCode & " " & Result.ErrorText)
        Return CStr(Result.Value("Id"))
    End Function

    ''' <summary>Clears what the test left on the server (calls), then unloads the device.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Session IsNot Nothing AndAlso Session.Connected AndAlso DeviceId <> "" Then
            Session.Send(New dbPacket("Packet", "Command=Reset,Entity=DEVICE,Id=" & DeviceId & ",RequestId=IGNORE"))
        End If
        Device.Unload()
        If Session IsNot Nothing Then Session.Close()
    End Sub
End Class
