''' <summary>Configuring the device: its configuration control, the modal configuration form, and
''' the Detect button that finds the server by UDP.</summary>
Public Class ConfigureTests

    <Fact()>
    Public Sub ConfigurationControl_ShowsAndGivesBackServerAndDevice()
        Dim oControl As Object = UCDevice.Create().GetProperty("CONFIGURATIONCONTROL")
        oControl.SetValues(New dbPacket("Configuration", "Server=127.0.0.1:21060,Device=201"))
        Assert.Equal("127.0.0.1:21060", CType(oControl, Control).Controls("setServer").Text)
        Dim xValues As dbPacket = oControl.GetValues()
        Assert.Equal("127.0.0.1:21060", CStr(xValues.Value("Server")))
        Assert.Equal("201", CStr(xValues.Value("Device")))
    End Sub

    <Fact()>
    Public Sub Configure_ModalFormOk_ReturnsTheEditedValues()
        Dim oDevice As IDevice = UCDevice.Create()
        Dim sShown As String = Nothing
        Dim oOk As New Timer With {.Interval = 200}
        AddHandler oOk.Tick, Sub()
                                 Dim oForm As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmConfig")
                                 If oForm Is Nothing Then Return
                                 oOk.Stop()
                                 Dim oServer As Control = oForm.Controls.Find("setServer", True).Single()
                                 sShown = oServer.Text
                                 oServer.Text = "127.0.0.1:21061"
                                 CType(oForm.Controls("OK"), Button).PerformClick()
                             End Sub
        oOk.Start()
        Dim Result As dbResult = oDevice.Configure(New dbPacket("Configuration", "Server=127.0.0.1,Device=202"))
        oOk.Stop()
        Assert.True(Result.Success)
        Assert.Equal("127.0.0.1", sShown)
        Assert.Equal("127.0.0.1:21061", CStr(Result.Packet.Value("Server")))
        Assert.Equal("202", CStr(Result.Packet.Value("Device")))
    End Sub

    <Fact()>
    Public Sub Detect_SetsTheServerThatAnswersFindServer()
        Using oServer As New ServerFixture(21059), oForm As New Form()
            Dim oControl As Control = CType(UCDevice.Create().GetProperty("CONFIGURATIONCONTROL"), Control)
            oForm.Controls.Add(oControl)
            oForm.Show()
            Dim oServerBox As Control = oControl.Controls("setServer")
            oServerBox.Text = ""
            CType(oControl.Controls("setServerDetect"), Button).PerformClick()
            Assert.True(UCDevice.Wait(Function() oServerBox.Text = "127.0.0.1"), "no answer to FindServer")
        End Using
    End Sub
End Class
