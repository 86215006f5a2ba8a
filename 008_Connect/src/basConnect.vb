''' <summary>
''' Builds the tray menu and carries out what is chosen from it. LoadTray assembles a packet of item
''' descriptors, some of them gated by branding flags, and hands it to the shared gTrayMenu. The
''' menu's DoAction event then routes each action string to forms, device calls or the phone window.
''' ShowPhone brings the phone form forward, first moving itself onto the splash form's thread when
''' needed, and keeps the form inside its monitor's working area. RestoreLocation and SaveLocation
''' keep each form's position and size in My.Settings, keyed by the upper-cased form name.
''' </summary>
Module basConnect
    ''' <summary>
    ''' WithEvents is what lets DoAction attach through Handles gTrayMenu.DoAction; LoadTray only
    ''' sets properties on this object, so an instance must already be assigned before LoadTray
    ''' runs.
    ''' </summary>
    Public WithEvents gTrayMenu As UCClientUI.TrayMenu

    Public gProductName As String = "Go Communicator"
    ''' <summary>
    ''' ShowPhone shows the phone form plainly for "AERO" or "NONE"; any other value, including this
    ''' empty default, takes the branded path.
    ''' </summary>
    Public gVisualStyle As String = ""

    Public Sub LoadTray()
        On Error GoTo ErrorHandler

        ' Each child packet's text is a comma-separated list of Key=Value pairs (Type, Action,
        ' Text, Picture, Policy), appended in the order written here.
        Dim xButtons As New UCClient.dbPacket()

            xButtons.Append(New UCClient.dbPacket("Item", "Type=Makecall,Policy=Control"))
            xButtons.Append(New UCClient.dbPacket("Item", "Type=Recent,Policy=Control"))

            ' HasPresence defaults to 1, so the profile rows appear unless branding turns them
            ' off; the Presence item further down reads the same key, so the two come and go
            ' together.
            If IsTrue(libBranding.GetBrandingInteger("HasPresence", 1)) Then
                xButtons.Append(New UCClient.dbPacket("Item", "Type=Separator,Policy=Availability"))
                xButtons.Append(New UCClient.dbPacket("Item", "Type=Profile,Policy=Availability"))
            End If

            xButtons.Append(New UCClient.dbPacket("Item", "Type=Separator,Policy=Control"))

            xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Phone(),Text=Phone,Picture=Handset16"))

            If IsTrue(libBranding.GetBrandingInteger("HasPresence", 1)) Then
                xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Presence(Detached=1||Label=Presence),Text=Presence,Picture=Presence16,Policy=Presence"))
            End If

            ' Without a HasMessaging value, the default comes from Device: an empty Device text
            ' gives 1 and shows Messages, while any non-empty Device gives 0 and hides it.
            If IsTrue(libBranding.GetBrandingInteger("HasMessaging", IIf(Len(libBranding.GetBrandingText("Device", "")) = 0, 1, 0))) Then
                xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Messages(),Text=Messages,Picture=Message16,Policy=Messaging"))
            End If

            xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb"))
            xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=CallHistory(),Text=Call History,Picture=CallHistory16,Policy=History"))
            xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Settings(),Text=Configuration,Picture=Settings16,Policy=EditOwn"))
            xButtons.Append(New UCClient.dbPacket("Item", "Type=Separator"))
            ' This is the only item marked Translated=1, and its text is already run through QT
            ' with gAppDisplayName filling <1>.
            xButtons.Append(New UCClient.dbPacket("Item", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=" & ClientApp.QT("Exit <1>", False, gAppDisplayName, "")))

            ' These properties are set before Initialize, which receives the display name, the
            ' item packet and the device.
            gTrayMenu.Parent = frmSplash
            gTrayMenu.PreviewCalls = True
            gTrayMenu.SupportPackages = True
            gTrayMenu.SupportDtmf = True
            gTrayMenu.Initialize(gAppDisplayName, xButtons, UCClientUI.UCClientUi.Device)
        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  basConnect.LoadTray")
        Resume Next

    End Sub
    ''' <summary>
    ''' The first word of sAction, up to an optional "(", picks the case, compared upper-cased;
    ''' xValues may be Nothing for actions built from text alone.
    ''' </summary>
    Public Sub DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket) Handles gTrayMenu.DoAction
        On Error GoTo ErrorHandler

        Dim sKey As String
        Dim sText As String

        ' Appending "(" ensures InStr finds one. "Quit" gives key "QUIT" and an empty sText, while
        ' "Dial(123)" gives "DIAL" and sText "123)", so the closing parenthesis stays in sText.
        sKey = UCase(Left(sAction, InStr(sAction & "(", "(") - 1))
        sText = Mid(sAction, InStr(sAction & "(", "(") + 1)

        Select Case sKey
          Case "SETREAD"
            gDevice.SetRead("Message", UCClientUI.UCClientUi.GetParam(sAction, "Id"), True)

          Case "MESSAGES"
              frmMsgHistory.Show()
              frmMsgHistory.Focus()

          Case "MESSAGE"
              Dim xChat As New frmChat
              ' An action that came without a packet gets one built from its Destination
              ' parameter, stored as ShortName.
              If xValues Is Nothing Then xValues = New UCClient.dbPacket("Packet", "ShortName=" & UCClientUI.UCClientUi.GetParam(sAction, "Destination"))

              Select Case UCase(xValues.Value("Type", Nothing))
                Case "DEVICE"

                Case "USER"
              End Select

              ' Reads CreateUser\ShortName with ShortName as the fallback argument and writes the
              ' result back, so the chat has a creator name even when the packet held only
              ' ShortName.
              xValues.Value("CreateUser\ShortName", Nothing) = xValues.Value("CreateUser\ShortName", xValues.Value("ShortName", Nothing))

              ' Setting TopMost on and then off around Show lifts the window above the others
              ' without leaving it pinned; MULTIACTION and ShowPhone use the same pair.
              xChat.TopMost = True
              xChat.Show()
              xChat.TopMost = False
              xChat.Initialize(xValues)

          Case "NEWMESSAGE"
              Dim xChat As New frmChat
              xChat.TopMost = True
              xChat.Show()
              xChat.TopMost = False
              xChat.Initialize(xValues)

          Case "SETPROFILE"
              ' Taking the first four characters also drops the closing parenthesis, so
              ' "SetProfile(ABCD)" passes "ABCD".
              UCClientUI.UCClientUi.SetUserState(Left(sText, 4))

          Case "PHONE", "DOUBLECLICK"
                ShowPhone()

            Case "PRESENCE"
              frmPresence.Show()
              frmPresence.Focus()

              Exit Sub

          Case "CALLHISTORY"
                frmCallHistory.Show()
                frmCallHistory.Initialize(gDevice)
                frmCallHistory.Focus()

          Case "OTHERHISTORY"
              frmCallHistory.Show()

              ' This case reads both the Filter sub-packet and the Name value from xValues, so the
              ' action needs a packet.
              Dim xUserFilter As New UCClient.dbFilter(xValues.SubPacket("Filter", False))
              frmCallHistory.Initialize(xUserFilter)

              frmCallHistory.Text = ClientApp.QT("Call History", False, "", "") & ": " & xValues.Value("Name", Nothing)
              frmCallHistory.Focus()

          Case "CONTACTS"
                frmAB.Show()
                frmAB.Focus()
                Exit Sub

            Case "MULTIACTION"

              frmAB.Show()
              frmAB.Focus()
              frmAB.BringToFront()
              frmAB.TopMost = True
              frmAB.TopMost = False

              With frmAB
                ' Fills the search box with Tel, opens the advanced panel, selects DeviceId in the
                ' device list, then runs the search as though the button had been clicked.
                .txtWho.Text = Trim(xValues.Value("Tel", Nothing))
                .pnlAdvanced.Expand()

                SetComboId(.cmbDevice, xValues.Value("DeviceId", Nothing))
                .btnSearch_Click(Nothing, Nothing)
              End With

          Case "SHOWCALL"
                Call ShowPhone()

            Case "SETTINGS"
                ' Configuration runs on its own STA thread, which Windows Forms needs, so the tray
                ' thread is not blocked.
                ' Under Mono a form on a second thread hangs when it scrolls (the tray's thread reads its X
                ' events), so there the dialog runs on the tray's thread.
                If Type.GetType("Mono.Runtime") IsNot Nothing Then
                    ' Exit Select skips the thread start below, so configuration is launched once,
                    ' on the splash form's thread.
                    gfrmSplash.BeginInvoke(New Action(Of Object)(AddressOf ClientApp.Async_Configure), New Object() {Nothing})
                    Exit Select
                End If
                Dim thrd1 As New System.Threading.Thread(AddressOf ClientApp.Async_Configure)
                ' The STA apartment must be set before Start; it cannot be changed once the thread
                ' is running.
                thrd1.SetApartmentState(Threading.ApartmentState.STA)
                thrd1.Start()

            Case "QUIT"
                ' The icon is hidden before the device unloads and the system event handlers are
                ' removed; End then stops the process without raising any form closing events.
                gTrayMenu.TrayIcon.Visible = False
                ClientApp.gDevice.Unload()
                RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf ClientApp.DisplaySessionOrPowerChanged
                End

            Case "CLICK"

            Case "DIAL"
                ' A leading "[" becomes "+" before DigitsOnly filters the number, and the ")" left
                ' over from the parse also goes through that filter.
                If Left(sText, 1) = "[" Then sText = "+" & Mid(sText, 2)

                gDevice.MakeCall(DigitsOnly(sText, True))

            Case "RECORDSUSPEND"
                ' The balloon appears only when User\Recording\UI is true; the recording is
                ' suspended either way. RECORDRESUME follows the same rule.
                If IsTrue(xCombinedSettings.Value("User\Recording\UI", Nothing)) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(BalloonTimeOut, gAppDisplayName, ClientApp.QT("Recording muted", False, "", ""), ToolTipIcon.Info)
                End If

                gDevice.RecordSuspend("*")

            Case "RECORDRESUME"
                If IsTrue(xCombinedSettings.Value("User\Recording\UI", Nothing)) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(BalloonTimeOut, gAppDisplayName, ClientApp.QT("Recording unmuted", False, "", ""), ToolTipIcon.Info)
                End If

                gDevice.RecordResume("*")

            Case "HANGUP"
                gDevice.Hangup("*")

            Case "HOLD"
                gDevice.Hold("*")

            Case "UNHOLD"
                gDevice.Unhold("*")

            Case "MAKECALL", "CONTACT", "SENDDIGITS"
                ShowPhone()
                ' ShowPhone runs first so the form is on screen, then the whole unparsed action,
                ' arguments included, goes to the call pages.
                gfrmPhone.CallPages.ConnectionCommand(sAction)

            End Select

        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  basConnect.DoAction")
        Resume Next

    End Sub

    Public Sub ShowPhone()

        On Error GoTo ErrorHandler

        Dim rcMonitor As Rectangle

        ' When called off the UI thread, it queues itself on the splash form's thread and returns
        ' at once, so the caller does not wait.
        If gfrmSplash.InvokeRequired Then
            gfrmSplash.BeginInvoke(New Delegate_ShowPhone(AddressOf ShowPhone))
            Exit Sub
        End If

        If Not gfrmPhone.Visible Then
            Select Case gVisualStyle
                Case "AERO", "NONE"
                    gfrmPhone.Show()
                Case Else
                    UCClientUI.UCClientUi.ShowBrandedForm(gfrmPhone, libBranding.GetBrandingImage("Connect"), False)
            End Select
        End If

        ' The working area comes from the monitor that contains the form's top-left corner, taken
        ' before any move.
        rcMonitor = Screen.GetWorkingArea(gfrmPhone.Location)

        gfrmPhone.TopMost = True
        gfrmPhone.TopMost = False

        gfrmPhone.BringToFront()

        ' A minimized form is only restored; the edge checks and owner sync below are skipped for
        ' it.
        Select Case gfrmPhone.WindowState
            Case FormWindowState.Minimized
                gfrmPhone.WindowState = FormWindowState.Normal
                Exit Sub

        End Select

        ' The form is pulled back when its left or top edge is outside the area, or when less than
        ' 100 pixels remain before the right or bottom edge. For example, with a right edge of
        ' 1920, width 400 and Left 1850, 1950 exceeds 1920, so Left becomes 1520.
        If gfrmPhone.Left < rcMonitor.Left Then gfrmPhone.Left = rcMonitor.Left
        If gfrmPhone.Top < rcMonitor.Top Then gfrmPhone.Top = rcMonitor.Top
        If (gfrmPhone.Left + 100) > rcMonitor.Right Then gfrmPhone.Left = rcMonitor.Right - gfrmPhone.Width
        If (gfrmPhone.Top + 100) > rcMonitor.Bottom Then gfrmPhone.Top = rcMonitor.Bottom - gfrmPhone.Height

        ' An owner window is moved to the phone's position and kept off the taskbar.
        If gfrmPhone.Owner IsNot Nothing Then
            gfrmPhone.Owner.Location = gfrmPhone.Location

            gfrmPhone.Owner.ShowInTaskbar = False
        End If

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  basConnect.ShowPhone")
        Resume Next

    End Sub

#Region "Delegate_ShowPhone"
    Public Delegate Sub Delegate_ShowPhone()
#End Region

    ''' <summary>
    ''' Reads the saved place for the four known form names; any other form is returned untouched,
    ''' and the phone form gets a location but no size.
    ''' </summary>
    Public Sub RestoreLocation(ByVal frm As Form)

        On Error GoTo ErrorHandler
        Dim ptLocation As New Drawing.Point(-1, -1)
        Dim width As Integer = -1, height As Integer = -1
        Dim sName As String

        sName = UCase(frm.Name)
        Select Case sName
            Case "FRMAB"
                ptLocation = My.Settings.LocationAB
                width = My.Settings.SizeAB.Width
                height = My.Settings.SizeAB.Height
            Case "FRMCALLHISTORY"
                ptLocation = My.Settings.LocationHistory
                width = My.Settings.SizeHistory.Width
                height = My.Settings.SizeHistory.Height
            Case "FRMPRESENCE"
                ptLocation = My.Settings.LocationPresence
                width = My.Settings.SizePresence.Width
                height = My.Settings.SizePresence.Height
            Case "FRMPHONE"
                ptLocation = My.Settings.LocationPhone
            Case Else
                Exit Sub
        End Select

        ' A negative saved Y leaves the designer position in place.
        If ptLocation.Y >= 0 Then
            frm.Location = ptLocation
        End If

        ' Size is applied only when the saved height exceeds 100, so the phone form (height -1)
        ' and empty or tiny saved sizes keep the form's own size.
        If height > 100 Then
            frm.Size = New Size(width, height)
        End If

        ' The form is clamped to the primary screen's working area. Bottom and right are fixed
        ' first, then top and left are floored at 0, so a form larger than the screen ends up at
        ' 0.
        If frm.Bottom > Screen.PrimaryScreen.WorkingArea.Bottom Then
            frm.Top = Screen.PrimaryScreen.WorkingArea.Bottom - frm.Height
        End If
        If frm.Right > Screen.PrimaryScreen.WorkingArea.Right Then
            frm.Left = Screen.PrimaryScreen.WorkingArea.Right - frm.Width
        End If
        If frm.Top < 0 Then frm.Top = 0
        If frm.Left < 0 Then frm.Left = 0

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  basInterface.RestoreLocation")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes the same settings keys that RestoreLocation reads; Save runs for every form, even a
    ''' name that changed nothing.
    ''' </summary>
    Public Sub SaveLocation(ByVal frm As Form)

        On Error GoTo ErrorHandler
        Select Case UCase(frm.Name)
            Case "FRMAB"
                My.Settings.LocationAB = frm.Location
                My.Settings.SizeAB = frm.Size
            Case "FRMCALLHISTORY"
                My.Settings.LocationHistory = frm.Location
                My.Settings.SizeHistory = frm.Size
            Case "FRMPRESENCE"
                My.Settings.LocationPresence = frm.Location
                My.Settings.SizePresence = frm.Size
            Case "FRMPHONE"
                My.Settings.LocationPhone = frm.Location
            Case Else
                frm = frm
        End Select

        My.Settings.Save()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  basInterface.SaveLocation")
        Resume Next

    End Sub

End Module
