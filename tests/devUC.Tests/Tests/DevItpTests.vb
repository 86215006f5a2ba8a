''' <summary>devITP: a devUC device that starts the softphone program on load, shows or hides its
''' window with the SOFTPHONE feature, and stops it on unload.</summary>
Public Class DevItpTests
    Implements IClassFixture(Of ServerFixture)

    Private Const Title As String = "OfficeServ Softphone 1.3"
    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub Load_StartsSoftphone_FeatureShowsIt_UnloadStopsIt()
        Dim oDevice As IDeviceTelephony = CType(CreateNetObjectFrom(Path.Combine(UCDevice.Root, "bin", "devITP.dll"), "devITP.Device"), IDeviceTelephony)
        oDevice.SetProperty("Translation", New Translation())
        oDevice.Initialize(New dbPacket("Configuration", "Server=" & m_Server.Server & ",Device=203"))
        Assert.True(oDevice.Load().Success)
        Assert.True(UCDevice.Wait(Function() FindWindow(0, Title) <> 0, 20), "no softphone window")

        Assert.True(oDevice.Feature("SOFTPHONE", "SHOW").Success)
        Assert.Equal("1", CStr(CType(oDevice.GetProperty("Capabilities"), dbPacket).Value("Softphone")))
        Assert.True((oDevice.ValidateDestination("SOFTPHONE", True) And Interfaces.ValidationResult.StyleCheck) <> 0)

        Assert.True(oDevice.Unload().Success)
        Assert.True(UCDevice.Wait(Function() FindWindow(0, Title) = 0), "the softphone still runs")
    End Sub
End Class
