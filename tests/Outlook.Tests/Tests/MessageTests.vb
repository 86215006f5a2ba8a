''' <summary>Message threads and messages from the messages folder; sending a message; the Messages window
''' and its chat on the program's device with the UC server's account beside Outlook's.</summary>
Public Class MessageTests
    <Fact()>
    Public Sub Threads_Messages_Send()
        Using d As New OutlookDevice("Id=OUTLOOK,Profile=Outlook,SendEmail=1")
            Dim oMsg As IDeviceMessaging = CType(d.Device, IDeviceMessaging)
            Dim Result As dbResult = oMsg.GetThreads(New dbPacket("Filter", "Type=VOICE"), 50, 1)
            Assert.True(Result.Success, Result.ErrorCode)
            Assert.Equal("VM: Call from 0123456789", CStr(Result.FirstEntity.Value("Subject")))
            Assert.Equal("MV", CStr(Result.FirstEntity.Value("ClassType")))

            Result = oMsg.GetMessages(New dbPacket("Filter", "Type=THREAD,ThreadMessageId=0000000000000000000000000000000000000001"), 50, 1)
            Assert.Equal("Are you free at three?", CStr(Result.FirstEntity.Value("Body")))
            Assert.Equal("carol@jones.example", CStr(Result.FirstEntity.Value("CreateUser\ShortName")))

            Assert.Equal(ValidationResult.vrValid, oMsg.ValidateDestination("carol@jones.example", False))
            Result = oMsg.SendMessage("carol@jones.example", New dbPacket("Message", "Text=See you at three"))
            Assert.True(Result.Success, Result.ErrorCode)
            Result = oMsg.GetMessages(New dbPacket("Filter", "Type=IM"), 50, 1)
            Assert.Equal(2, Result.Packet.SubPacket("Entities").Count)
            Assert.Contains("See you at three", Result.Packet.OuterXml)
            Assert.Contains("Name=""carol@jones.example""", File.ReadAllText(OutlookDevice.DataFile))
        End Using
    End Sub
    <Fact()>
    Public Sub MessagesWindow_ListsOutlookBesideTheUCServer_AReplyReachesOutlook()
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Using oServer As New ServerFixture(), d As New OutlookDevice()
            Dim oUC As IDevice = CType(CreateNetObjectFrom(Path.Combine(OutlookDevice.Root, "bin", "devUC.dll"), "devUC.Device"), IDevice)
            oUC.SetProperty("Translation", New Translation())
            Assert.True(oUC.Initialize(New dbPacket("Configuration", "Id=MAIN201,Device=201,Server=" & oServer.Server)).Success)
            Dim oAll As New UCClient.Device()
            oAll.AddAccount(oUC)
            oAll.AddAccount(d.Device)
            Assert.True(oUC.Load().Success)

            ' The threads as the Messages window (MessageHistory) asks the program's device for them.
            Dim oThreads As List(Of dbPacket) = oAll.GetThreads(Nothing, -50).Entities.Cast(Of dbPacket)().ToList()
            Assert.Contains(oThreads, Function(x) CStr(x.Value("Body")) = "Can you call Acme back?")

            ' The Outlook thread opened in a chat shows it (from Outlook) and sends the reply to Outlook.
            Dim oChat As New UCClientUI.Chat()
            oChat.Initialize(oAll, oThreads.First(Function(x) CStr(x.Value("Body")) = "Voice message, 12 seconds"))
            Assert.Contains("Voicemail: Voice message, 12 seconds", CType(GetType(UCClientUI.Chat).GetProperty("txtHistory", Flags).GetValue(oChat), TextBox).Text)
            CType(GetType(UCClientUI.Chat).GetProperty("txtMessage", Flags).GetValue(oChat), TextBox).Text = "Calling you back"
            GetType(UCClientUI.Chat).GetMethod("Send", Flags).Invoke(oChat, Nothing)
            Assert.Contains("Calling you back", File.ReadAllText(OutlookDevice.DataFile))
            Assert.Contains("Name=""voicemail@example.com""", File.ReadAllText(OutlookDevice.DataFile))
            oUC.Unload()
        End Using
    End Sub
End Class
