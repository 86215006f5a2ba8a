''' <summary>Load and unload: the device reads its entity, posts READY and its state, and logs the
''' session's user in on the device (DeviceLogin) and out again (DeviceLogout).</summary>
Public Class LoadTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub Load_ReadyStateAndDeviceLogin_UnloadLogsOut()
        Dim oCheck As New Session()
        Assert.True(oCheck.AutoConnect(m_Server.Server, "UCDevice", "bob", "", "Client").Success)
        Using d As New UCDevice(m_Server.Server, "201")
            Assert.True(d.LoadResult.Success, d.LoadResult.ErrorCode)
            Assert.Equal("ONHOOK", CStr(d.WaitFor("STATEUPDATE").Value("State")))
            d.WaitFor("READY")
            Assert.Equal(d.DeviceId, CStr(oCheck.dbGet("USER", New dbFilter("ShortName", "alice")).FirstEntity.Value("DeviceId")))
            Assert.True(IsTrue(oCheck.dbGet("DEVICE", New dbFilter("Id", d.DeviceId)).FirstEntity.Value("LoggedIn")))

            ' A change of the device's state on the server follows as STATEUPDATE.
            oCheck.dbSet("DEVICE", New dbFilter("Id", d.DeviceId), New dbValues("State=OFFHOOK"))
            Assert.Equal("OFFHOOK", CStr(d.WaitFor("STATEUPDATE").Value("State")))

            Assert.True(d.Device.Unload().Success)
            Assert.True(UCDevice.Wait(Function() CStr(oCheck.dbGet("USER", New dbFilter("ShortName", "alice")).FirstEntity.Value("DeviceId")) = ""))
            Assert.False(IsTrue(oCheck.dbGet("DEVICE", New dbFilter("Id", d.DeviceId)).FirstEntity.Value("LoggedIn")))
        End Using
        oCheck.Close()
    End Sub

    <Fact()>
    Public Sub Load_ConnectsItselfFromServerSetting_UnloadCloses()
        Using d As New UCDevice(m_Server.Server, "202", "")
            Assert.True(d.LoadResult.Success, d.LoadResult.ErrorCode)
            d.WaitFor("READY")
            Assert.True(d.Session.Connected)
            d.Device.Unload()
            Assert.False(d.Session.Connected)
        End Using
    End Sub
End Class
