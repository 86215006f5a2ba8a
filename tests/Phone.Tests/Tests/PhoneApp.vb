' The tests drive one running program: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("Phone")>
Public Class PhoneCollection
    Implements ICollectionFixture(Of PhoneApp)
End Class

''' <summary>Connect started as its users start it: settings for device 201 on the stand-in are
''' seeded, then the splash form runs on a UI thread of its own and its Load starts the program.
''' Connect's modules are Friend: their members are reached by name.</summary>
Public Class PhoneApp
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public ReadOnly Server As New ServerFixture()
    Public ReadOnly Program As Assembly = GetType(Connect.frmSplash).Assembly
    Private m_Splash As Form

    Public Sub New()
        Dim sHome As String = Path.Combine(Path.GetTempPath(), "phone-tests-" & Server.Port)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sHome)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", sHome)
        Directory.CreateDirectory(Path.Combine(sHome, "Go Communicator"))
        File.WriteAllText(Path.Combine(sHome, "Go Communicator", "Machine.xml"), "<Machine><Server>" & Server.Server & "</Server><DeviceMode>MACHINE</DeviceMode><Mode>CRM</Mode><Devices><MainDevice><ShortName>devUC.Device</ShortName><Device>201</Device><Id>MAIN201</Id><Filename>" & Path.Combine(Root, "bin", "devUC.dll") & "</Filename></MainDevice></Devices></Machine>")
        File.WriteAllText(Path.Combine(sHome, "Go Communicator", "User.xml"), "<User></User>")
        Dim oStarted As New Threading.ManualResetEvent(False)
        Dim oThread As New Threading.Thread(Sub()
                                                m_Splash = Connect.My.MyProject.Forms.frmSplash
                                                AddHandler m_Splash.Load, Sub() oStarted.Set()
                                                Application.Run(m_Splash)
                                            End Sub) With {.IsBackground = True}
        oThread.SetApartmentState(Threading.ApartmentState.STA)
        oThread.Start()
        Assert.True(oStarted.WaitOne(60000), "the program did not start")
        Assert.True(Wait(Function() (CStr(Ui(Function() Device.GetProperty("DisplayName"))) & "").StartsWith("201")), "device 201 did not load")
    End Sub

    Public ReadOnly Property Device As Device
        Get
            Return UCClientUI.UCClientUi.Device
        End Get
    End Property

    ''' <summary>The program's action, as the tray and other programs send it (basConnect.DoAction).</summary>
    Public Sub DoAction(ByVal sAction As String)
        Ui(Function() Program.GetType("Connect.basConnect").GetMethod("DoAction").Invoke(Nothing, New Object() {sAction, Nothing}))
    End Sub

    Public ReadOnly Property Phone As Form
        Get
            Return CType(Program.GetType("Connect.ClientApp").GetField("gfrmPhone").GetValue(Nothing), Form)
        End Get
    End Property

    Public ReadOnly Property Page As UCClientUI.CallPage
        Get
            Return Find(Of UCClientUI.CallPage)(Phone, "CallPages")
        End Get
    End Property

    Public Function Ui(Of T)(ByVal oFunction As Func(Of T)) As T
        Return CType(m_Splash.Invoke(oFunction), T)
    End Function

    Public Sub Ui(ByVal oAction As Action)
        m_Splash.Invoke(oAction)
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal oParent As Control, ByVal sName As String) As T
        Return CType(oParent.Controls.Find(sName, True).FirstOrDefault(), T)
    End Function

    ''' <summary>A click on the control as the mouse gives it.</summary>
    Public Sub Click(ByVal oControl As Control)
        Ui(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oControl, New Object() {EventArgs.Empty}))
    End Sub

    ''' <summary>Waits for the named control of the phone's page and clicks it.</summary>
    Public Sub ClickAction(ByVal sName As String)
        Assert.True(Wait(Function() Ui(Function() Find(Of Control)(Page, sName) IsNot Nothing)), "no " & sName)
        Click(Ui(Function() Find(Of Control)(Page, sName)))
    End Sub

    ''' <summary>Keys typed while the phone window has the keyboard.</summary>
    Public Sub Type(ByVal sKeys As String)
        For Each cKey As Char In sKeys
            Ui(Sub() GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Phone, New Object() {New KeyPressEventArgs(cKey)}))
        Next
    End Sub

    Public Function OpenForm(ByVal sName As String) As Form
        Dim oForm As Form = Nothing
        Wait(Function()
                 oForm = Ui(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = sName AndAlso f.Visible))
                 Return oForm IsNot Nothing
             End Function)
        Assert.True(oForm IsNot Nothing, "no " & sName)
        Return oForm
    End Function

    ''' <summary>Answers the open number dialog (frmMakeCall): its title, after the number is given and OK clicked.</summary>
    Public Function AnswerMakeCall(ByVal sNumber As String) As String
        Dim oForm As Form = OpenForm("frmMakeCall")
        Return Ui(Function()
                      Dim sTitle As String = oForm.Text
                      oForm.Controls("txtNumber").Text = sNumber
                      CType(oForm.Controls("OK"), Button).PerformClick()
                      Return sTitle
                  End Function)
    End Function

    ''' <summary>The device's calls, as it has them.</summary>
    Public Function Calls() As List(Of dbPacket)
        Return Ui(Function() CType(Device.GetProperty("Connections"), dbPacket).SubPackets.ToList())
    End Function

    Public Function WaitCall(ByVal oMatch As Func(Of dbPacket, Boolean)) As dbPacket
        Dim xCall As dbPacket = Nothing
        Assert.True(Wait(Function()
                             xCall = Calls().FirstOrDefault(oMatch)
                             Return xCall IsNot Nothing
                         End Function), "no such call; calls: " & String.Join(" ", Calls().Select(Function(p) CStr(p.Value("State")))))
        Return xCall
    End Function

    ''' <summary>Rings 201 from an outside number, as a tester does with the stand-in's ring command.</summary>
    Public Function Ring(ByVal sFrom As String) As String
        Dim oRing As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ring --port {1} --device 201 --from {2} --name ""Carol Jones""", Path.Combine(Root, "stubs", "UCServer", "bin", "UCServer.exe"), Server.Port, sFrom)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim sOut As String = oRing.StandardOutput.ReadToEnd()
        oRing.WaitForExit()
        Assert.StartsWith("SUCCESS connection ", sOut)
        Dim sId As String = Mid(sOut, 20).Trim()
        WaitCall(Function(c) c.Id = sId)
        Return sId
    End Function

    ''' <summary>Ends the calls and closes the dialogs a test left.</summary>
    Public Sub Clear()
        Ui(Sub()
               For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Name = "frmMakeCall" OrElse f.Name = "frmContact").ToList()
                   oForm.Close()
               Next
           End Sub)
        For Each xCall As dbPacket In Calls()
            Ui(Function() Device.Hangup(xCall.Id))
        Next
        Assert.True(Wait(Function() Calls().Count = 0), "calls left")
    End Sub

    Public Shared Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If oCheck() Then Return True
            Threading.Thread.Sleep(50)
        Loop While Now < dEnd
        Return oCheck()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The windows and the tray are disposed on their own thread: left to the finalizers they
            ' fail once the thread is gone and stop the runner.
            Ui(Sub()
                   Device.Unload()
                   With UCClientUI.UCClientUi.gTrayMenu
                       .TrayIcon.ContextMenuStrip.Dispose()
                       .TrayIcon.Dispose()
                       .MessageIcon.Dispose()
                   End With
                   For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
                       oForm.Dispose()
                   Next
                   Application.ExitThread()
               End Sub)
        Finally
            Server.Dispose()
        End Try
    End Sub
End Class
