''' <summary>Peers: the list of devices and users, a peer's presence followed, and peer requests
''' answered between two devices.</summary>
Public Class PeerTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub GetPeers_MonitorPeer_ChangeSeenAsPeerEvent()
        Using a As New UCDevice(m_Server.Server, "201")
            Dim xPeers As dbPacket = a.Peers.GetPeers()
            Dim xBob As dbPacket = xPeers.SubPackets.First(Function(p) CStr(p.Value("ShortName")) = "202")
            Assert.StartsWith("Device:", xBob.Id)
            Assert.Contains(xPeers.SubPackets, Function(p) CStr(p.Value("ShortName")) = "bob" AndAlso p.Id.StartsWith("User:"))

            Dim oEvents As New Concurrent.ConcurrentQueue(Of dbPacket)
            AddHandler a.Peers.PeerEvent, Sub(x) oEvents.Enqueue(x.Clone())
            Assert.True(a.Tel.MonitorPeer(xBob.Id).Success)
            a.Session.dbSet("DEVICE", New dbFilter("ShortName", "202"), New dbValues("UserState=BUSY"))
            Assert.True(UCDevice.Wait(Function() oEvents.Any(Function(p) CStr(p.Value("Id")) = xBob.Id AndAlso CStr(p.Value("Event")) = "PEERUPDATE" AndAlso CStr(p.Value("UserState")) = "BUSY")))
            Assert.True(a.Tel.UnmonitorPeer(xBob.Id).Success)
        End Using
    End Sub

    <Fact()>
    Public Sub RequestPeer_ArrivesAsRequest_AcceptAndRejectGoBack()
        Using a As New UCDevice(m_Server.Server, "201"), b As New UCDevice(m_Server.Server, "202", "bob")
            Assert.True(a.WaitPending(a.Peers.RequestPeer("202", "May I follow you?")).Success)
            Dim xRequest As dbPacket = b.WaitFor("PEERREQUEST")
            Assert.Equal("May I follow you?", CStr(xRequest.Value("Message")))
            Dim sFrom As String = CStr(xRequest.Value("ReplyAddress"))
            Assert.Equal("alice", sFrom)

            Assert.True(b.WaitPending(b.Peers.AcceptPeer(sFrom, True)).Success)
            a.WaitFor("PEERACCEPT")
            Assert.True(b.WaitPending(b.Peers.AcceptPeer(sFrom, False)).Success)
            a.WaitFor("PEERREJECT")
        End Using
    End Sub
End Class
