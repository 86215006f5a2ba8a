''' <summary>Messaging between two devices: a message sent arrives, is listed in its thread, read and
''' deleted.</summary>
Public Class MessageTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub SendMessage_ListedInThread_ReadAndDeleted()
        Using a As New UCDevice(m_Server.Server, "201"), b As New UCDevice(m_Server.Server, "202", "bob")
            Assert.True(a.WaitPending(a.Msg.SendMessage("202", New dbPacket("Packet", "Text=Hello Bob"))).Success)
            Dim xFirst As dbPacket = b.WaitFor("MESSAGEUPDATE", Function(p) CStr(p.Value("Body")) = "Hello Bob")
            Dim sThread As String = CStr(xFirst.Value("ThreadMessageId"))
            Assert.True(a.WaitPending(a.Msg.SendMessage("202", New dbPacket("Packet", "Text=Still there?,ThreadMessageId=" & sThread))).Success)
            b.WaitFor("MESSAGEUPDATE", Function(p) CStr(p.Value("Body")) = "Still there?")

            ' The thread is listed once, its messages both.
            Dim xThreads As dbResult = b.Msg.GetThreads(Nothing, 10)
            Assert.True(xThreads.Success)
            Assert.Single(xThreads.Entities, Function(p) CStr(p.Value("ThreadMessageId")) = sThread)
            Assert.Equal(2, b.Msg.GetMessages(New dbFilter("ThreadMessageId", sThread), 10).Entities.Count)

            Assert.True(b.Msg.SetRead("MESSAGE", xFirst.Id, True).Success)
            b.WaitFor("MESSAGEREMOVE", Function(p) p.Id = xFirst.Id)
            Assert.Equal(1, CInt(b.Device.Delete("MESSAGE", xFirst.Id).Value("RowsAffected", 0)))
            Assert.Equal(1, CInt(b.Device.Delete("THREAD", sThread).Value("RowsAffected", 0)))
            Assert.Equal(0, b.Msg.GetMessages(New dbFilter("ThreadMessageId", sThread), 10).Entities.Count)
        End Using
    End Sub
End Class
