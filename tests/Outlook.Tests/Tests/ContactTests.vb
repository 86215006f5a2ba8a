''' <summary>Contacts: search by number and by name, the contact's data, its picture and the contact cache.</summary>
Public Class ContactTests
    Const Carol As String = "0000000000000000000000000000000000000021"
    Const Dave As String = "0000000000000000000000000000000000000022"

    <Fact()>
    Public Sub Search_ByNumberAndName_ContactData_Picture()
        Using d As New OutlookDevice()
            ' A caller's number as the program looks it up (UCClient.Device: Telephone, MaxRows=1).
            Dim Result As dbResult = d.Device.Search("CONTACT", New dbPacket("Filter", "Telephone=+44 123 456789,MaxRows=1"))
            Assert.True(Result.Success, Result.ErrorCode)
            Assert.Equal(Carol, CStr(Result.FirstEntity.Id))
            Assert.Equal("Jones, Carol", CStr(Result.FirstEntity.Value("DisplayName")))
            Assert.Equal("0123 456789", CStr(Result.FirstEntity.Value("Telephone\Business")))

            Result = d.Device.Search("CONTACT", New dbPacket("Filter", "Who=smith"))
            Assert.Equal(Dave, CStr(Result.FirstEntity.Id))
            Assert.Equal("Photo:" & Dave, CStr(Result.FirstEntity.Value("Photo")))
            Assert.Equal("NOROWS", d.Device.Search("CONTACT", New dbPacket("Filter", "Telephone=0999 999999")).ErrorCode)

            ' The contact's data through the aggregate device, by "deviceId:contactId".
            Dim oAll As New UCClient.Device()
            oAll.AddAccount(d.Device)
            Result = oAll.GetContactData("CONTACT", "OUTLOOK:" & Carol)
            Assert.True(Result.Success, Result.ErrorCode)
            Assert.Equal("Leeds", CStr(Result.FirstEntity.Value("Address\Business\Town")))
            Assert.Equal("carol@jones.example", CStr(Result.FirstEntity.Value("Email")))

            Using oPhoto As Drawing.Image = d.Device.GetPicture("Photo", "Photo:" & Dave)
                Assert.Equal(48, oPhoto.Width)
            End Using
        End Using
    End Sub

    ''' <summary>A call rings on the UC device: the program's device looks the caller up in Outlook and raises the
    ''' call again with the contact (Call\CallerContact\Data\DeviceOUTLOOK, UpdatedDeviceId).</summary>
    <Fact()>
    Public Sub Ring_CallerFoundInOutlook()
        Using oServer As New ServerFixture(), d As New OutlookDevice()
            Dim oUC As IDevice = CType(CreateNetObjectFrom(Path.Combine(OutlookDevice.Root, "bin", "devUC.dll"), "devUC.Device"), IDevice)
            oUC.SetProperty("Translation", New Translation())
            Assert.True(oUC.Initialize(New dbPacket("Configuration", "Server=" & oServer.Server & ",Device=201,Id=MAIN201")).Success)
            Assert.True(oUC.Load().Success)
            Dim oAll As New UCClient.Device()
            oAll.AddAccount(oUC)
            oAll.AddAccount(d.Device)
            Dim xFound As dbPacket = Nothing
            AddHandler oAll.DeviceEvent, Sub(x) If CStr(x.Value("UpdatedDeviceId")) = "OUTLOOK" Then xFound = x
            Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ring --port {1} --device 201 --from 0123456789", Path.Combine(OutlookDevice.Root, "stubs", "UCServer", "bin", "UCServer.exe"), oServer.Port)) With {.UseShellExecute = False}).WaitForExit()
            Assert.True(OutlookDevice.Wait(Function() xFound IsNot Nothing), "no contact on the call")
            Assert.Equal(Carol, CStr(xFound.Value("Call\CallerContact\Data\DeviceOUTLOOK\Id")))
            oUC.Unload()
        End Using
    End Sub

    <Fact()>
    Public Sub Cache_ReturnsEveryContactThenEof()
        Using d As New OutlookDevice()
            Assert.True(d.Device.CacheStart("CONTACT").Success)
            Dim oNames As New List(Of String)
            Do
                Dim Result As dbResult = CType(d.Device, IDeviceContacts).CacheRecord()
                Assert.True(Result.Success, Result.ErrorCode)
                If IsTrue(Result.Value("Eof")) Then Exit Do
                oNames.Add(CStr(Result.Packet.Value("ContactName")))
                If oNames.Count = 1 Then Assert.Equal("0123 456789", CStr(Result.Packet.Value("Telephone\Phone1")))
            Loop While oNames.Count < 10
            Assert.Equal({"Carol Jones", "Dave Smith", "Eve Brown"}, oNames.ToArray())
            d.Device.CacheStop()
        End Using
    End Sub

    <Fact()>
    Public Sub Search_WhileServerDown_StartsIt()
        OutlookDevice.NewData()
        Dim oDevice As IDevice = OutlookDevice.Create()
        Assert.True(oDevice.Initialize(New dbPacket("Configuration", "Id=OUTLOOK,Profile=Outlook")).Success)
        Assert.True(oDevice.Load().Success)
        ' The server program ends under the device (it was ended, or it failed).
        Process.GetProcessById(OutlookDevice.ServerIds()(0)).Kill()
        Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Servers() = 0), "the server did not end")

        Dim Result As dbResult = oDevice.Search("CONTACT", New dbPacket("Filter", "Telephone=07700900333"))
        Assert.Equal(1, OutlookDevice.Servers())
        Assert.True(Result.Success, Result.ErrorCode)
        Assert.Equal("Eve Brown", CStr(Result.FirstEntity.Value("ContactName")))
        oDevice.Unload()
        Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Servers() = 0))
    End Sub
End Class
