''' <summary>Messages: the threads window, the chat (Message, NewMessage, send, the other side's reply,
''' Esc), the chat of an unread message at the start and of a message with its reply, and SetRead.</summary>
<Collection("Connect")>
Public Class MessageTests
    Private ReadOnly F As ConnectFixture
    Private Const AcmeMessage As String = "5E5A6E00-0000-4000-8000-000000000001"

    Public Sub New(ByVal oFixture As ConnectFixture)
        F = oFixture
    End Sub

    Private Function History(ByVal oChat As Form) As String
        Return F.Ui(Function() ConnectFixture.Member(ConnectFixture.Find(oChat, "Chat1"), "txtHistory").Text)
    End Function

    Private Sub Keys(ByVal oChat As Form, ByVal sBox As String, ByVal eKey As Windows.Forms.Keys)
        F.Ui(Sub()
                 Dim oChatControl As Control = ConnectFixture.Find(oChat, "Chat1")
                 ConnectFixture.Member(oChatControl, "Chat_KeyDown", ConnectFixture.Member(oChatControl, sBox), New KeyEventArgs(eKey))
             End Sub)
    End Sub

    <Fact()>
    Public Sub Messages_ThreadsAndMessages_OpeningOneOpensAChat()
        F.DoAction("Messages")
        Dim oForm As Form = F.OpenForm("frmMsgHistory")
        Dim oHistory As Control = ConnectFixture.Find(oForm, "History")
        Dim lvThreads As ListView = ConnectFixture.Member(oHistory, "lvThreads")
        Assert.True(F.Wait(Function() lvThreads.Items.Cast(Of ListViewItem)().Any(Function(i) i.SubItems(1).Text = "Can you call Acme back?" And i.Text = "Bob Sample")))
        F.Ui(Sub() lvThreads.Items.Cast(Of ListViewItem)().First(Function(i) i.SubItems(1).Text = "Can you call Acme back?").Selected = True)
        Assert.Contains("Bob Sample: Can you call Acme back?", F.Ui(Function() ConnectFixture.Member(oHistory, "txtMessages").Text))
        F.Ui(Sub() ConnectFixture.Member(oHistory, "OpenThread"))
        Dim oChat As Form = F.OpenForm("frmChat")
        Assert.Contains("Bob Sample: Can you call Acme back?", History(oChat))
        Assert.Equal("Message thread: Bob Sample (bob)", F.Ui(Function() oChat.Text))
        F.CloseAll("frmChat")
        F.CloseAll("frmMsgHistory")
    End Sub

    <Fact()>
    Public Sub Chat_SendsToTheOtherSide_ShowsTheReply_EscCloses()
        F.DoAction("Message(,Destination=202)", F.Rows("DEVICE", "ShortName=202")(0))
        Dim oChat As Form = F.OpenForm("frmChat")
        F.Ui(Sub() ConnectFixture.Member(ConnectFixture.Find(oChat, "Chat1"), "txtMessage").Text = "Lunch at one?")
        Keys(oChat, "txtMessage", Windows.Forms.Keys.Enter)
        Dim xSent As dbPacket = Nothing
        Assert.True(F.Wait(Function()
                               xSent = F.Rows("MESSAGE", "Body=Lunch at one?").FirstOrDefault()
                               Return xSent IsNot Nothing
                           End Function), "nothing reached the server")
        Assert.Equal(F.DeviceId("202"), CStr(xSent.Value("UserId")))
        Assert.Contains("Me: Lunch at one?", History(oChat))

        ' Bob answers in the thread: the chat shows it, and the tray opens no second chat for it.
        F.Command("Command=CreateAndSend,Entity=MESSAGE,Values\Destination=alice,Values\Body=Yes please,Values\ThreadMessageId=" & xSent.Id)
        Assert.True(F.Wait(Function() History(oChat).Contains("Bob Sample: Yes please")), History(oChat))
        Threading.Thread.Sleep(500)
        Assert.Equal(1, F.Count("frmChat"))
        Assert.True(F.Wait(Function() Not IsTrue(F.Rows("MESSAGE", "Body=Yes please")(0).Value("Unread"))), "the reply shown is not read on the server")

        Keys(oChat, "txtMessage", Windows.Forms.Keys.Escape)
        Assert.True(F.Wait(Function() F.Count("frmChat") = 0), "Esc did not close the chat")
    End Sub

    <Fact()>
    Public Sub Start_TheUnreadMessageOpensOneChatWithIt()
        Assert.Equal("Bob Sample: Can you call Acme back?", Assert.Single(F.StartChats).Trim())
    End Sub

    <Fact()>
    Public Sub MessageAndItsReply_OpenOneChat_ShownAreRead()
        Dim sThread As String = GetGuid(False)
        For Each sBody As String In New String() {"Are you in?", "About Acme"}
            F.Bob.Send(New dbPacket("Packet", "Command=CreateAndSend,Entity=MESSAGE,Values\Destination=alice,Values\Body=" & sBody & ",Values\ThreadMessageId=" & sThread & ",RequestId=IGNORE"))
        Next
        Dim oChat As Form = F.OpenForm("frmChat")
        Assert.True(F.Wait(Function() History(oChat).Contains("Bob Sample: About Acme")), History(oChat))
        Threading.Thread.Sleep(500)
        Assert.Equal(1, F.Count("frmChat"))
        Assert.True(F.Wait(Function() F.Rows("MESSAGE", "ThreadMessageId=" & sThread).All(Function(m) Not IsTrue(m.Value("Unread")))), "the messages shown are not read on the server")
        F.CloseAll("frmChat")
    End Sub

    <Fact()>
    Public Sub NewMessage_OpensAChatWithIt()
        F.DoAction("NewMessage", F.Rows("MESSAGE", "Id=" & AcmeMessage)(0))
        Assert.Contains("Can you call Acme back?", History(F.OpenForm("frmChat")))
        F.CloseAll("frmChat")
    End Sub

    <Fact()>
    Public Sub SetRead_MarksTheMessageReadOnTheServer()
        F.Bob.dbSet("MESSAGE", New dbFilter("Id", AcmeMessage), New dbValues("Unread=1"))
        F.DoAction("SetRead(Id=" & AcmeMessage & ")")
        Assert.True(F.Wait(Function() Not IsTrue(F.Rows("MESSAGE", "Id=" & AcmeMessage)(0).Value("Unread"))))
    End Sub
End Class
