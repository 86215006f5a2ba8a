''' <summary>
''' Startup splash form that loads branding and settings, initializes the shared UI library, tray
''' and connection API globals, and shows a branded splash that a one-shot timer hides. It also sets
''' up process-wide hooks for assembly resolution and display, power and session changes. It
''' receives WM_COPYDATA text from other processes and routes it to DoAction. Only a Windows
''' shutdown or Task Manager close ends the whole application from here.
''' </summary>
Public NotInheritable Class frmSplash

#Region "Properties"
    ' This removes the flicker from the form and allows the form to smooth
    ' the corners of the form's paint when opacity is less than 255.
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' As in every member here, errors go to DealError and execution resumes at the next
            ' statement.
            On Error GoTo L0
            GoTo L1
L0:
            DealError(Err.Description & " @ frmPhone.CreateParams")
            Resume Next
L1:

            Dim cp As CreateParams = MyBase.CreateParams
            ' ORs the layered-window extended style bit into the base creation parameters.
            cp.ExStyle = cp.ExStyle Or &H80000
            Return cp
        End Get
    End Property
#End Region

    Private Sub frmSplash_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmSplash.Load")
        Resume Next
L1:

        ' Only WindowsShutDown and TaskManagerClosing fall through, to close gfrmPhone and then
        ' End the process. Every other close reason returns without doing anything.
        Select Case e.CloseReason
            Case CloseReason.WindowsShutDown
            Case CloseReason.MdiFormClosing : Exit Sub
            Case CloseReason.UserClosing : Exit Sub
            Case CloseReason.TaskManagerClosing
            Case Else : Exit Sub
        End Select

        gfrmPhone.Close()
        End
    End Sub

    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmSplash.Load")
        Resume Next
L1:

        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged

        ' Load dll-required settings 
        LoadBranding()

        ' Branding must be loaded first so its display name can replace gProductName. A "-Demo"
        ' argument, matched case-insensitively, appends " Demo" before LoadSettings runs, so
        ' settings are loaded under the demo name.
        gProductName = GetBrandingText("ApplicationDisplayName", gProductName)
        If InStr(Command(), "-Demo", CompareMethod.Text) > 0 Then
            gProductName &= " Demo"
            gDemo = True
        End If

        LoadSettings(gProductName)
        gfrmSplash = Me

        gTrayMenu = New UCClientUI.TrayMenu()
        gTrayMenu.ShowTrayIcon("MISSING")

        ' FirstParty is "1" when branding defines a non-empty Device text, and empty otherwise.
        xCombinedSettings("FirstParty") = IIf(Len(libBranding.GetBrandingText("Device", "")) > 0, "1", "")
        xCombinedSettings("Demo") = IIf(gDemo, "1", "")

        UCClientUI.UCClientUi.Initialize(gProductName.ToString, GetSetting("Machine\Mode", "CRM"), xCombinedSettings, False)

        Me.Hide()

        gVisualStyle = UCase(xUserSettings("Interface\Branding"))
        InitConnectionApi()

        ' Show branded form

        UCClientUI.UCClientUi.ShowBrandedForm(Me, libBranding.GetBrandingImage("Splash"), False)

        ' The splash stays for 500 ms with "-nosplash" and for 6000 ms otherwise.
        Timer.Interval = IIf(InStr(Command(), "-nosplash", CompareMethod.Text) > 0, 500, 6000)

        ' gDevice is read only after Initialize has set up the UI library, and LoadTray runs after
        ' it.
        gDevice = UCClientUI.UCClientUi.Device

        LoadTray()

        ' With no machine settings at all, the Settings action is opened at startup.
        If xMachineSettings.Count = 0 Then
            DoAction("Settings", Nothing)
        End If

    End Sub

    Public Sub InitConnectionApi()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmSplash.InitConnectionApi")
        Resume Next
L1:

        gConnApiDir = GetSetting("Machine\ConnectionAPIDir", My.Application.Info.DirectoryPath & "\")
        gConnApiFile = GetSetting("Machine\ConnectionAPIFile", "*")
        gConnApiMode = GetSetting("Machine\ConnectionAPIMode", "")
        gConnApiStates = GetSetting("Machine\ConnectionAPIStates", "*")
        gConnApiFormat = GetSetting("Machine\ConnectionAPIFormat", "*")

        ' Registry.GetValue returns Nothing when the key is absent, so If keeps the value from
        ' settings. A registry value, when present, overrides the setting.
        gConnApiDir = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConnectionApi", "Directory", gConnApiDir), gConnApiDir)
        gConnApiFile = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConnectionApi", "File", gConnApiFile), gConnApiFile)
        gConnApiMode = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConnectionApi", "Mode", gConnApiMode), gConnApiMode)
        gConnApiStates = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConnectionApi", "States", gConnApiStates), gConnApiStates)
        gConnApiFormat = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConnectionApi", "Format", gConnApiFormat), gConnApiFormat)

        ' Wraps a state list in commas, so "A,B" becomes ",A,B,". The wildcard "*" is left
        ' unchanged.
        If gConnApiStates <> "*" Then gConnApiStates = "," & gConnApiStates & ","

        If gConnApiMode = "TEXT" Then gConnApiMode = "TXT"

    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmSplash.Timer5_Tick")
        Resume Next
L1:

        ' Set transparent
        UCClientUI.UCClientUi.HideBrandedForm(Me)
        ' Disabling the timer makes the tick fire only once.
        Timer.Enabled = False
    End Sub


    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  frmSplash.WndProc")
        Resume Next
L1:

        Dim cds As Win32.CopyData
        If m.Msg = WM_COPYDATA Then
            cds = CType(m.GetLParam(GetType(Win32.CopyData)), Win32.CopyData) 'converts the WM_COPYDATA message to a CopyData structure
            Dim msg As String
            ' cbData is a byte count, so it is divided by the character size. For example, 20
            ' bytes with 2-byte characters gives 10 characters.
            msg = System.Runtime.InteropServices.Marshal.PtrToStringAuto(cds.lpData, cds.cbData \ System.Runtime.InteropServices.Marshal.SystemDefaultCharSize) 'reads the message text
            DoAction(msg, New UCClient.dbPacket)
            ' Returns 1 to the sending process. Any other message goes to the base handler.
            m.Result = (New IntPtr(1)) 'send back success
        Else
            MyBase.WndProc(m)
        End If

    End Sub
End Class
