''' <summary>Message threads and messages from the messages folder; sending a message.</summary>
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
End Class
