' The program's state (settings, device, tray) is global: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Connect started in the test process the way the program starts (its main form frmSplash
''' is shown), on settings in a private folder that point at a stand-in UC server.</summary>
Public Class ProgramFixture
    Implements IDisposable

    Public ReadOnly Server As New ServerFixture()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "connect-" & GetGuid(False))
    Public ReadOnly Check As New Session()

    Public Sub New()
        Dim sSettings As String = Path.Combine(Folder, "Go Communicator")
        Directory.CreateDirectory(sSettings)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
        File.WriteAllText(Path.Combine(sSettings, "Machine.xml"), "<Machine><Server>" & Server.Server & "</Server><DeviceMode>MACHINE</DeviceMode><Devices><MainDevice><ShortName>devUC.Device</ShortName><Device>201</Device><Id>MAIN201</Id></MainDevice></Devices></Machine>")
        File.WriteAllText(Path.Combine(sSettings, "User.xml"), "<User><Recording><UI>1</UI></Recording></User>")
        Connect.My.MyProject.Forms.frmSplash.Show()
        Assert.True(Wait(Function() ClientApp.gDevice IsNot Nothing AndAlso ClientApp.gDevice.State <> ""), "the device did not load")
        Assert.True(Check.AutoConnect(Server.Server, "Check", "bob", "", "Client").Success)
    End Sub

    ''' <summary>Pumps the program's messages until the check holds or the time is up.</summary>
    Public Shared Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If oCheck() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Now < dEnd
        Return oCheck()
    End Function

    ''' <summary>The first row of a table on the server that matches.</summary>
    Public Function Row(ByVal sEntity As String, ByVal sFilter As String) As dbPacket
        Return Check.dbGet(sEntity, New dbFilter(sFilter)).FirstEntity
    End Function

    ''' <summary>Unloads the devices, lets the events under way reach the windows and takes the tray
    ''' and the windows away, as ending the program does, so that no finalizer is left to do it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ClientApp.gDevice.Unload()
        UCClientUI.UCClientUi.gSession.Close()
        Wait(Function() False, 1)
        basConnect.gTrayMenu.TrayIcon.ContextMenuStrip.Dispose()
        basConnect.gTrayMenu.TrayIcon.Dispose()
        basConnect.gTrayMenu.MessageIcon.Dispose()
        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            oForm.Dispose()
        Next
        Check.Close()
        Server.Dispose()
    End Sub
End Class
