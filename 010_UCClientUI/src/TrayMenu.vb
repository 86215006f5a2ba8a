' Shows a telephony device in the Windows tray: a coloured notify icon, an optional second message
' icon, and a context menu built from a menu packet. Initialize builds the menu and tags each item
' with its subpacket. Clicks reach TrayItem_Click and then RaiseAction, which parses the command
' text and either calls the device directly or raises DoAction. Device events recolour and blink
' the icon through the ring timer, update the availability check marks, keep a recent-calls list
' saved as XML, and stack preview windows at the screen corner. Methods that touch controls queue
' themselves onto the UI thread with BeginInvoke, and each handler logs errors through
' Common.DealError and resumes at the next statement.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.Win32
Imports UCClient
Imports UCClient.Interfaces

Public Class TrayMenu
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Set only when the command line has -NoTray; while it is set, ShowTrayIcon sends states to
    ''' this form instead of the notify icon.
    ''' </summary>
    Private m_TrayForm As frmTray = Nothing
    ''' <summary>
    ''' Tooltip prefix and balloon title; ShowTrayIcon appends the state to it only when it is
    ''' non-empty.
    ''' </summary>
    Private m_Caption As String = ""
    ''' <summary>
    ''' WithEvents, so the DeviceEvent and PendingEvent handlers attach on assignment. It stays
    ''' Nothing until the three-argument Initialize runs, and until then RaiseAction forwards every
    ''' command through DoAction unparsed.
    ''' </summary>
    Private WithEvents m_Device As UCClient.Interfaces.IDevice = Nothing
    ''' <summary>
    ''' Upper-case state last drawn; RingTimer_Tick blinks the icon only while this is RINGING or
    ''' HELD.
    ''' </summary>
    Private m_State As String = "UNKNOWN"
    ''' <summary>
    ''' Last user state applied to the check marks; ACCOUNTUPDATE compares against it so an
    ''' unchanged state is not reapplied.
    ''' </summary>
    Private m_UserState As String = "UNKNOWN"
    ''' <summary>
    ''' Set by the three-argument Initialize; it guards the single ring-timer attach, icon refreshes
    ''' on device events, and hiding the icons on dispose.
    ''' </summary>
    Private m_TrayActive As Boolean = False
    ''' <summary>
    ''' One cap shared by RecentCheck (entries kept in the file) and mnuTray_Opening (entries
    ''' shown).
    ''' </summary>
    Private m_MaxRecents As Integer = 10
    ''' <summary>
    ''' Empty until a RECENT menu item is built; RecentCheck writes the list only when this holds a
    ''' path.
    ''' </summary>
    Private m_RecentFile As String = ""
    ''' <summary>
    ''' Recent calls as subpackets, newest first; loaded once from the file, then replaced whole by
    ''' RecentCheck and ClearRecent.
    ''' </summary>
    Private m_xRecent As dbPacket = Nothing
    ''' <summary>
    ''' Preview windows by slot; index 0 is never used, every loop runs from 1 to UBound, and a
    ''' freed slot is set to Nothing for reuse.
    ''' </summary>
    Private Previews(0) As frmPreview

    ''' <summary>
    ''' Availability items; tsmUnavail and tsmNone exist only after a COMMPILOT item is built, as
    ''' m_ProfileEx records.
    ''' </summary>
    Private tsmAvail As ToolStripMenuItem = Nothing
    Private tsmBusy As ToolStripMenuItem = Nothing
    Private tsmAway As ToolStripMenuItem = Nothing
    Private tsmUnavail As ToolStripMenuItem = Nothing
    Private tsmNone As ToolStripMenuItem = Nothing
    ''' <summary>
    ''' Destination box placed under tsmForward; pressing Enter in it or leaving it sets forwarding
    ''' to what was typed.
    ''' </summary>
    Private WithEvents tsForwardDest As ToolStripTextBox = Nothing
    Private tsmForward As ToolStripMenuItem = Nothing
    Private tsmDnd As ToolStripMenuItem = Nothing
    Private tsmForwardOff As ToolStripMenuItem = Nothing

    ''' <summary>
    ''' True when the five-item COMMPILOT availability menu was built, False for the three-item
    ''' PROFILE menu; SetUserState uses it to know which items exist.
    ''' </summary>
    Private m_ProfileEx As Boolean = False

    Public SupportPackages As Boolean = False
    Public SupportDtmf As Boolean = False
    ''' <summary>
    ''' When False, connection events and tray mouse moves open no call previews.
    ''' </summary>
    Public PreviewCalls As Boolean = False
    ''' <summary>
    ''' When True a new message opens a preview; when False it is passed on as a NewMessage action.
    ''' </summary>
    Public PreviewMessages As Boolean = False

    Public WithEvents TrayIcon As NotifyIcon = New NotifyIcon
    Public WithEvents MessageIcon As NotifyIcon = New NotifyIcon

    ''' <summary>
    ''' Raised for commands this control does not carry out itself, and for every command while no
    ''' device is attached.
    ''' </summary>
    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    Public Delegate Sub Delegate_RaiseAction(ByVal sCommand As String, ByVal xValues As dbPacket)
    ''' <summary>
    ''' Any thread may call this. When the parent form needs invoking, the call is queued onto the
    ''' UI thread and this call returns at once; without a parent form it runs on the caller's
    ''' thread.
    ''' </summary>
    Friend Sub RaiseAction(ByVal sCommand As String, ByVal xValues As dbPacket)
        On Error GoTo HandleError

        If Me.ParentForm IsNot Nothing Then
            If Me.ParentForm.InvokeRequired Then
                Me.ParentForm.BeginInvoke(New Delegate_RaiseAction(AddressOf RaiseAction), New Object() {sCommand, xValues})
                Exit Sub
            End If
        End If

        If Len(sCommand) = 0 Then Exit Sub

        If m_Device Is Nothing Then
            ' Semicolons become "~~" on this path only; the device path below parses the command
            ' text as given.
            RaiseEvent DoAction(Replace(sCommand, ";", "~~"), xValues)
            Exit Sub
        End If

        Dim vNotResponsed As dbResult
        Dim sAction, sConnectionId, sHeldConnectionId, sEntityId As String
        sAction = sCommand
        ' Only the part before the first comma is kept, so a parameter value of "12,34" gives
        ' connection "12".
        sConnectionId = UCClientUi.GetParam(sCommand, "ConnectionId")
        sConnectionId = Strings.Left(sConnectionId, InStr(sConnectionId & ",", ",") - 1)
        ' Commands look like Name(entity,...). "SetProfile(Busy)" gives sEntityId "Busy)" (each
        ' case strips the bracket) and sAction "SetProfile". A command with no bracket, such as
        ' "Click", gives sAction "Click" and an empty sEntityId.
        sEntityId = Mid$(sAction, InStr(sAction & "(", "(") + 1)
        sEntityId = Strings.Left(sEntityId, InStr(sEntityId & ",", ",") - 1)  'could fail for custom action text with comma - not a crash, just action not found
        sAction = Strings.Left(sAction, InStr(sAction & "(", "(") - 1)
        sHeldConnectionId = UCClientUi.GetParam(sCommand, "HeldConnectionId")

        ' Matching ignores case through UCase$; names with no case here fall to Case Else and go
        ' out through DoAction.
        Select Case UCase$(sAction)
            Case "CUSTOM"
                Dim xApplication As dbPacket
                ' The entity names an application under the combined settings; a missing or
                ' invalid entry ends the action without a message.
                xApplication = Common.xCombinedSettings.SubPacket("User\Events\Applications\" & Replace(sEntityId, ")", ""))
                If xApplication Is Nothing Then Exit Sub
                If Not xApplication.Valid Then Exit Sub

                DoAppAction(CType(xApplication.Value("Text"), String), xApplication, CType(m_Device, Device).GetConnection(sConnectionId))

            Case "DEVICEACTION"
                ' Looks up the device named by DeviceId and falls back to the global device when
                ' none matches; the call is late-bound.
                Dim xDevice As Object = AccountManagementGlobal.GetDevice(UCClientUi.GetParam(sCommand, "DeviceId"))
                If xDevice Is Nothing Then xDevice = UCClientUi.gDevice
                vNotResponsed = xDevice.DoAction(UCClientUi.GetParam(sCommand, "Action"), UCClientUi.GetParam(sCommand, "ContactId"), xValues)

            Case "MULTIACTION"
                ' xValues must not be Nothing here; the DeviceId and Tel parameters are copied
                ' into it before the event is raised.
                xValues.Value("DeviceId") = UCClientUi.GetParam(sCommand, "DeviceId")
                xValues.Value("Tel") = UCClientUi.GetParam(sCommand, "Tel")
                RaiseEvent DoAction(sCommand, xValues)

            Case "SOFTPHONE"
                CType(m_Device, Interfaces.IDeviceTelephony).Feature("SOFTPHONE", "SHOW")

            Case "DIALDEVICE"
                ' This property is the one the dial-device submenu reads in mnuTray_Opening to
                ' place its check mark.
                m_Device.SetProperty("DialDeviceId", Replace$(sEntityId, ")", ""))

            Case "ANSWER"
                CType(m_Device, IDeviceTelephony).Answer(sConnectionId)

            Case "HANGUP"
                CType(m_Device, IDeviceTelephony).Hangup(sConnectionId)

            Case "HOLD"
                CType(m_Device, IDeviceTelephony).Hold(sConnectionId)

            Case "UNHOLD"
                CType(m_Device, IDeviceTelephony).Unhold(sConnectionId)

            Case "COMPLETE"
                ' Transfer and conference calls take the held connection first and the active
                ' connection second, both read from the command parameters.
                CType(m_Device, IDeviceTelephony).TransferComplete(sHeldConnectionId, sConnectionId)

            Case "CANCEL"
                CType(m_Device, IDeviceTelephony).TransferCancel(sHeldConnectionId, sConnectionId)

            Case "CONFERENCE"
                CType(m_Device, IDeviceTelephony).ConferenceComplete(sHeldConnectionId, sConnectionId)

            Case "SETPROFILE"
                ' Calls UCClientUi.SetUserState, not the method of this class; the check marks
                ' here change only through this class's SetUserState, which Initialize and
                ' ACCOUNTUPDATE call.
                UCClientUi.SetUserState(Replace(sEntityId, ")", ""))

            Case "MOUSEMOVE"
                ' Sent by TrayIcon_MouseMove; refreshes or opens a preview for each current
                ' connection of the device.
                If PreviewCalls = False Then Exit Sub
                If m_Device Is Nothing Then Exit Sub
                Dim xConnections As dbPacket
                xConnections = CType(m_Device, IDeviceTelephony).GetProperty("Connections")
                Dim xCall As dbPacket
                For Each xCall In xConnections.SubPackets
                    UpdatePreview(xCall.Id, "Connection", xCall)
                Next

            Case Else
                RaiseEvent DoAction(sCommand, xValues)

        End Select

        Exit Sub
' Resume Next means a failing statement is logged and skipped, so later statements still run with
' whatever values were set before the error.
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.RaiseAction")
        Resume Next

    End Sub

#Region " Construct & Initialize "

    Public Sub New()

        InitializeComponent()
        ' gTrayMenu is also the lock object that RemovePreview uses.
        gTrayMenu = Me

    End Sub

    ''' <summary>
    ''' Rebuilds the whole menu from xMenu's subpackets, clearing earlier items first. Each
    ''' subpacket's Type picks the kind of item, and each top-level item keeps its subpacket in Tag
    ''' for mnuTray_Opening.
    ''' </summary>
    Public Sub Initialize(ByVal sCaption As String, ByVal xMenu As dbPacket)

        On Error GoTo HandleError

        Dim iPos As Integer = -1
        Dim mnuItem As ToolStripItem = Nothing
        Dim mnuGroup As ToolStripMenuItem = Nothing

        ' Removing the handlers before adding them keeps one subscription when Initialize runs
        ' again; without that, these static events would call the handler once per call to
        ' Initialize.
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged
        AddHandler SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged

        mnuTray.RightToLeft = gTranslate.RightToLeft
        mnuTray.Items.Clear()

        Dim xItem As dbPacket
        Dim Canvas As Graphics
        For Each xItem In xMenu.SubPackets
            ' Reset for each item so a group from an earlier item is not taken as this item's
            ' group when Tag is assigned below.
            mnuGroup = Nothing
            Select Case UCase(xItem.Value("Type"))

                Case "SEPARATOR"
                    iPos = mnuTray.Items.Add(New ToolStripSeparator)
                    mnuItem = mnuTray.Items.Item(iPos)

                Case "MAKECALL"
                    iPos = mnuTray.Items.Add(New ToolStripTextBox)
                    mnuItem = mnuTray.Items.Item(iPos)
                    mnuItem.Text = CType(xItem.Value("Text", UCClientUi.QT("(Enter search text or number to dial)", False, "", "")), String)
                    ' The box does not size itself: the prompt text is measured (at most 1000
                    ' pixels wide) and the width is fixed with AutoSize off.
                    Canvas = Me.CreateGraphics
                    mnuItem.AutoSize = False
                    mnuItem.Width = Canvas.MeasureString(mnuItem.Text, mnuItem.Font, 1000).Width
                    If Canvas IsNot Nothing Then Canvas.Dispose()
                    With CType(mnuItem, ToolStripTextBox)
                        AddHandler .Click, AddressOf mnuMakeCall_Click
                        AddHandler .GotFocus, AddressOf mnuMakeCall_GotFocus
                        AddHandler .KeyPress, AddressOf mnuMakeCall_KeyPress
                        AddHandler .LostFocus, AddressOf mnuMakeCall_LostFocus
                    End With
                    ' Puts the box into its grey italic prompt state before it is first shown.
                    mnuMakeCall_LostFocus(mnuItem, Nothing)

                Case "DIALDEVICE"
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Preferred device", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "DialDevice16"), String)))
                    ' A blank label gives the group a submenu arrow before it has real entries;
                    ' mnuTray_Opening replaces it for RECENT and DIALDEVICE.
                    mnuGroup.DropDownItems.Add(New ToolStripLabel(""))

                Case "SOFTPHONE"
                    mnuItem = mnuTray.Items.Add(UCClientUi.QT(CType(xItem.Value("Text", "Show softphone"), String), False, "", ""), _
                                    Resources.GetPicture(CType(xItem.Value("Picture", "Softphone16"), String)))
                    AddHandler mnuItem.Click, AddressOf TrayItem_Click

                Case "RECENT"
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Recent", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "Recent16"), String)))
                    mnuGroup.DropDownItems.Add(New ToolStripLabel(""))
                    ' The recent list is read from disk only the first time; later rebuilds keep
                    ' the list in memory. A missing or empty file gives a fresh empty Recent
                    ' packet.
                    If m_xRecent Is Nothing Then
                        Dim sContent As String
                        m_RecentFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & Common.gAppName & "\Recent.xml"
                        If System.IO.File.Exists(m_RecentFile) Then
                            sContent = My.Computer.FileSystem.ReadAllText(m_RecentFile)
                            m_xRecent = UCDatabase.StringToPacket(sContent)
                        End If
                        If m_xRecent Is Nothing OrElse m_xRecent.Count = 0 Then m_xRecent = New dbPacket("Recent")
                    End If

                Case "FAVORITE"
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Favorite", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "Favorite16"), String)))
                    mnuGroup.DropDownItems.Add(New ToolStripLabel(""))

                Case "FEATURE"
                    ' Branding can hide the whole Features group; Continue For then also skips the
                    ' Tag assignment, so no item exists for it.
                    If Common.IsFalse(libBranding.GetBrandingInteger("ShowFeatures", IIf(InStr(Command(), "-beta", CompareMethod.Text) > 0, 1, 1))) Then Continue For
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Features", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "Feature16"), String)))
                    ' The three feature items share TrayForward_Click, which switches on Tag; Set
                    ' Forward All has no Tag and acts only through its destination box.
                    tsmForward = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("Set &Forward All", True, "", ""), My.Resources.ForwardAll16, AddressOf TrayForward_Click), ToolStripMenuItem)
                    tsForwardDest = New ToolStripTextBox
                    With tsForwardDest
                        .ForeColor = Color.Gray
                        .Size = New Size(120, 23)
                        .Text = UCClientUi.QT("(Enter destination)", False, "", "")
                    End With
                    tsmForward.DropDownItems.Add(tsForwardDest)
                    tsmDnd = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("Set &Do Not Disturb", True, "", ""), My.Resources.Dnd16, AddressOf TrayForward_Click), ToolStripMenuItem)
                    tsmDnd.Tag = "DND"
                    tsmForwardOff = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Cancel Forward", True, "", ""), My.Resources.ForwardNone16, AddressOf TrayForward_Click), ToolStripMenuItem)
                    ' mnuTray_Opening retags this item FORWARDOFF or DNDOFF on every path that
                    ' makes it visible.
                    tsmForwardOff.Tag = "CANCEL"

                Case "PROFILE"
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Availability", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "Profile16"), String)))
                    tsmAvail = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Available", True, "", ""), My.Resources.MailOff32, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAvail.Tag = New dbPacket("Item", "Action=SetProfile(Available)")
                    tsmBusy = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Meeting", True, "", ""), My.Resources.Busy16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmBusy.Tag = New dbPacket("Item", "Action=SetProfile(Busy)")
                    tsmAway = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Out of office", True, "", ""), My.Resources.Away16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAway.Tag = New dbPacket("Item", "Action=SetProfile(Away)")
                    ' Reading UserState right away brings the check marks into step with the
                    ' device; without a device they stay as created until ACCOUNTUPDATE.
                    m_ProfileEx = False
                    If m_Device IsNot Nothing Then SetUserState(m_Device.GetProperty("UserState").ToString)

                Case "COMMPILOT"
                    mnuGroup = mnuTray.Items.Add(CType(xItem.Value("Text", UCClientUi.QT("Availability", False, "", "")), String), _
                                 Resources.GetPicture(CType(xItem.Value("Picture", "Profile16"), String)))
                    tsmAvail = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Available", True, "", ""), My.Resources.MailOff32, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAvail.Tag = New dbPacket("Item", "Action=SetProfile(Available)")
                    tsmBusy = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Meeting", True, "", ""), My.Resources.Busy16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmBusy.Tag = New dbPacket("Item", "Action=SetProfile(Busy)")
                    tsmAway = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&Out of office", True, "", ""), My.Resources.Away16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAway.Tag = New dbPacket("Item", "Action=SetProfile(Away)")
                    tsmUnavail = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("N&ot available", True, "", ""), My.Resources.Dnd16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmUnavail.Tag = New dbPacket("Item", "Action=SetProfile(Unavailable)")
                    tsmNone = CType(mnuGroup.DropDownItems.Add(UCClientUi.QT("&None", True, "", ""), My.Resources.Blank1, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmNone.Tag = New dbPacket("Item", "Action=SetProfile(None)")
                    m_ProfileEx = True
                    If m_Device IsNot Nothing Then SetUserState(m_Device.GetProperty("UserState").ToString)

                Case Else
                    ' When Translated is true the Text is used as given; otherwise it passes
                    ' through UCClientUi.QT first.
                    If Common.IsTrue(xItem.Value("Translated")) Then
                        mnuItem = mnuTray.Items.Add(CType(xItem.Value("Text"), String), _
                                    Resources.GetPicture(CType(xItem.Value("Picture"), String)))
                    Else
                        mnuItem = mnuTray.Items.Add(UCClientUi.QT(CType(xItem.Value("Text"), String), False, "", ""), _
                                    Resources.GetPicture(CType(xItem.Value("Picture"), String)))
                    End If
                    AddHandler mnuItem.Click, AddressOf TrayItem_Click

            End Select
            ' A group keeps its packet on the group item itself, so mnuTray_Opening finds the Type
            ' on the top-level entry.
            If mnuGroup IsNot Nothing Then mnuItem = mnuGroup
            mnuItem.Tag = xItem

        Next

        m_Caption = sCaption

        ' InStr ignores case here and any nonzero position counts as true; the notify icon is
        ' hidden and frmTray takes its place.
        If InStr(Command, "-NoTray", CompareMethod.Text) Then
            m_TrayForm = New frmTray
            m_TrayForm.Initialize(sCaption, Me)
            TrayIcon.Visible = False
            Exit Sub
        End If

        ' The icon starts grey until ShowTrayIcon draws the device state, and the message icon
        ' stays hidden until a message state is read.
        TrayIcon.Text = m_Caption
        TrayIcon.ContextMenuStrip = mnuTray
        TrayIcon.Icon = Resources.GetIcon("CircleGrey16")
        TrayIcon.Visible = True
        MessageIcon.Icon = Resources.GetIcon("MailOn")
        MessageIcon.Visible = False

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.ShowTray")
        Resume Next
    End Sub

    Private Function IsMultipleTrayAllowed() As Boolean
        ' The message-waiting icon is a second tray icon; -NoMultiTray on the command line, in any
        ' case, suppresses it.
        If InStr(Command(), "-NoMultiTray", CompareMethod.Text) = 0 Then Return True
        Return False
    End Function

    Private Sub mnuMakeCall_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo HandleError

        ' Selects the prompt or typed text so typing replaces it; sender is a late-bound
        ' ToolStripTextBox, and TextBox is its hosted control.
        sender.TextBox.Select(0, Len(sender.TextBox.Text))
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Click")
        Resume Next
    End Sub

    Private Sub mnuMakeCall_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo HandleError

        sender.TextBox.ForeColor = Color.Black
        sender.TextBox.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Enter")
        Resume Next
    End Sub

    Private Sub mnuMakeCall_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        On Error GoTo HandleError

        ' Enter (13) chooses between a contact search and a dial. Any letter from a to z, in
        ' either case, makes it Contacts(text), so "Smith" searches and the menu stays open. "+44
        ' 20 555" has no letters, so it becomes Dial(+44 20 555) and the menu closes. The box's
        ' packet goes along as the action values.
        If Asc(e.KeyChar) = 13 Then
            Dim sValue As String = sender.TextBox.Text
            Dim i As Integer
            For i = 1 To Len(sender.TextBox.Text)
                If InStr("abcdefghijklmnopqrstuvwxyz", Mid$(sValue, i, 1), CompareMethod.Text) > 0 Then
                    RaiseAction("Contacts(" & sender.TextBox.Text & ")", sender.tag)
                    Exit Sub
                End If
            Next
            RaiseAction("Dial(" & sender.TextBox.Text & ")", sender.tag)
            mnuTray.Hide()
        End If
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_KeyPress")
        Resume Next
    End Sub

    ''' <summary>
    ''' Each loss of focus discards the typed text and restores the prompt, so Enter must be pressed
    ''' before leaving the box.
    ''' </summary>
    Private Sub mnuMakeCall_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo HandleError

        sender.TextBox.ForeColor = Color.DarkGray
        sender.TextBox.Text = UCClientUi.QT("(Enter search text or number to dial)", False, "", "")
        sender.TextBox.Font = New Font("Segoe UI", 9.0!, FontStyle.Italic)
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Enter")
        Resume Next
    End Sub

    Private Sub TrayItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo HandleError

        Dim xItem As dbPacket

        ' Each tag is a packet whose Action value is the command. "Action=SetProfile(Busy)" gives
        ' RaiseAction("SetProfile(Busy)"), which reaches UCClientUi.SetUserState("Busy").
        xItem = sender.tag
        RaiseAction(xItem.Value("Action"), xItem)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.TrayItem_Click")
        Resume Next
    End Sub

    Private Sub TrayForward_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo HandleError

        ' Late-bound compare on the item's string Tag; "DND" turns Do Not Disturb on, and
        ' mnuTray_Opening assigns the two OFF tags.
        Select Case sender.tag
            Case "DND"
                CType(m_Device, Device).Feature("DND", "ON")

            Case "DNDOFF"
                CType(m_Device, Device).Feature("DND", "OFF")

            Case "FORWARDOFF"
                CType(m_Device, Device).Feature("FORWARD", "OFF")

        End Select

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.TrayForward_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Entry point when a device is attached. The device is stored before the menu is built so the
    ''' availability items can read its UserState; ShowTrayIcon then draws the current state.
    ''' </summary>
    Public Sub Initialize(ByVal sCaption As String, ByVal xMenu As dbPacket, ByVal Device As IDevice)

        On Error GoTo HandleError

        ' The ring timer is attached only on the first call; later calls just rebind the device
        ' and rebuild the menu.
        If Not m_TrayActive Then
            m_TrayActive = True
            UCClientUi.RingTimer.AttachEvent(AddressOf RingTimer_Tick)
        End If
        m_Device = Device
        Initialize(sCaption, xMenu)
        ShowTrayIcon()

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.ShowTray2")
        Resume Next
    End Sub

#End Region

    Public Sub HideTrayIcon()
        On Error GoTo HandleError

        TrayIcon.Visible = False
        MessageIcon.Visible = False

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ UiSession.HideTrayIcon")
        Resume Next
    End Sub

    Private Delegate Sub Delegate_ShowTrayIcon(ByVal sState As String)
    ''' <summary>
    ''' An empty sState means everything is read from the device, which needs m_Device set. A given
    ''' state only recolours the icon and tooltip and leaves icon visibility as it is.
    ''' </summary>
    Public Sub ShowTrayIcon(Optional ByVal sState As String = "")

        On Error GoTo HandleError

        If Me.ParentForm IsNot Nothing AndAlso Me.ParentForm.InvokeRequired Then
            Me.ParentForm.BeginInvoke(New Delegate_ShowTrayIcon(AddressOf ShowTrayIcon), New Object() {sState})
            Exit Sub
        End If

        Dim sWaitingCount As String
        If Len(sState) = 0 Then
            sState = m_Device.State
            sWaitingCount = CType(m_Device.GetProperty("MessageState"), String)
            TrayIcon.Visible = True
            ' MessageState is both a flag and a count: the icon shows when it reads as true. The
            ' tooltip reads "Messages: 3" for a value of 3, and "Message waiting" when the value
            ' is not a positive number.
            MessageIcon.Visible = IsMultipleTrayAllowed() AndAlso Common.IsTrue(sWaitingCount)
            MessageIcon.Text = IIf(Val(sWaitingCount) > 0, UCClientUi.QT("Messages", False, "", "") & ": " & sWaitingCount, UCClientUi.QT("Message waiting", False, "", ""))
        End If
        If Len(sState) = 0 Then sState = "MISSING"

        If m_TrayForm IsNot Nothing Then
            m_TrayForm.ShowState(sState)
            Exit Sub
        End If

        ' With -NoTray and no frmTray there is no icon to update for a missing state.
        If sState = "MISSING" AndAlso InStr(Command(), "-NoTray", CompareMethod.Text) > 0 Then
            Exit Sub
        End If

        ' The old icon's native handle is freed before a new icon is assigned.
        If TrayIcon.Icon IsNot Nothing Then Win32.DestroyIcon(TrayIcon.Icon.Handle)
        ' Unknown states get grey. RINGING and OFFHOOK share red and differ only in that
        ' RingTimer_Tick blinks RINGING.
        Select Case UCase$(sState)
            Case "HELD"
                TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
            Case "MISSING"
                TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
            Case "OFFHOOK"
                TrayIcon.Icon = Resources.GetIcon("CircleRed16")
            Case "ONHOOK"
                TrayIcon.Icon = Resources.GetIcon("CircleGreen16")
            Case "RINGING"
                TrayIcon.Icon = Resources.GetIcon("CircleRed16")
            Case Else
                TrayIcon.Icon = Resources.GetIcon("CircleGrey16")
        End Select
        m_State = UCase$(sState)
        ' A caption of "Phone+" gets an extra space and gives "Phone+ : " followed by the
        ' translated state; a caption of "Phone" gives "Phone: ".
        If Len(m_Caption) > 0 Then TrayIcon.Text = m_Caption & IIf(Strings.Right(m_Caption, 1) = "+", " ", "") & ": " & UCClientUi.QT(Common.Proper(sState, False), False, "", "")

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ UiSession.ShowTrayIcon")
        Resume Next
    End Sub

    Public Sub ShowTrayForm(ByVal sState As String)

        ' Only records the state for RingTimer_Tick; the icon is not redrawn.
        m_State = UCase$(sState)

    End Sub

    ''' <summary>
    ''' Quarter is the timer phase, and phases 0 to 3 are handled. While RINGING the icon is red at
    ''' 0 and transparent at 2 and unchanged at 1 and 3, giving one blink per cycle. HELD switches
    ''' every quarter, giving two yellow blinks per cycle. Other states leave the icon alone.
    ''' </summary>
    Private Sub RingTimer_Tick(ByVal Quarter As Integer)

        On Error GoTo HandleError

        If Me.ParentForm IsNot Nothing AndAlso Me.ParentForm.InvokeRequired Then
            Me.ParentForm.BeginInvoke(New RingTimerTick(AddressOf RingTimer_Tick), New Object() {Quarter})
            Exit Sub
        End If
        Dim oOldIcon As Icon = TrayIcon.Icon

        If m_State = "RINGING" Then
            Select Case Quarter
                Case 0
                    TrayIcon.Icon = Resources.GetIcon("CircleRed16")
                Case 2
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
            End Select
            m_State = "RINGING"

        ElseIf m_State = "HELD" Then
            Select Case Quarter
                Case 0
                    TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
                Case 1
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
                Case 2
                    TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
                Case 3
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
                Case Else
                    Exit Sub
            End Select
        End If

        ' A handle is freed only when the icon object really changed, so a quarter that keeps the
        ' icon does not destroy the icon on display.
        If oOldIcon IsNot Nothing AndAlso oOldIcon IsNot TrayIcon.Icon Then Win32.DestroyIcon(oOldIcon.Handle)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.RingTimer_Tick")
        Resume Next
    End Sub

    Private Sub TrayIcon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.Click
        On Error GoTo HandleError

        ' RaiseAction has no case for Click or DoubleClick, so both reach DoAction.
        RaiseAction("Click", New dbPacket)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.TrayIcon_Click")
        Resume Next
    End Sub

    Private Sub TrayIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.DoubleClick
        On Error GoTo HandleError

        RaiseAction("DoubleClick", New dbPacket)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.TrayIcon_DoubleClick")
        Resume Next
    End Sub

    Private Sub TrayIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.BalloonTipClicked
        On Error GoTo HandleError

        ' The tag holds what the last balloon stands for. A tag starting "Dial(", in any case,
        ' dials on the global device with the text after that five-character prefix; any other
        ' non-empty tag goes through RaiseAction. Clearing the tag afterwards makes the action run
        ' once.
        If Len(TrayIcon.Tag) > 0 Then
            If UCase$(Strings.Left(CType(TrayIcon.Tag, String), 5)) = "DIAL(" Then
                UCClientUi.gDevice.MakeCall(Mid$(CType(TrayIcon.Tag, String), 6), "")
            Else
                RaiseAction(CType(TrayIcon.Tag, String), New dbPacket)
            End If
        End If
        TrayIcon.Tag = ""

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ modInterface.TrayIcon_BalloonTipClicked")
        Resume Next
    End Sub

    Private Sub TrayIcon_BalloonTipClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.BalloonTipClosed

        On Error GoTo HandleError

        ' Tags starting with "#" come from ShowHint. Closing such a balloon stores 1 under
        ' User\Hint\<name>, which ShowHint checks before showing that hint again. The added space
        ' gives the Left test a character when the tag is empty.
        If Strings.Left(TrayIcon.Tag & " ", 1) = "#" Then
            If Len(TrayIcon.Tag) > 0 Then Common.SaveSetting("User\Hint\" & Mid$(CType(TrayIcon.Tag, String), 2), "1")
        End If

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ modInterface.TrayIcon_BalloonTipClosed")
        Resume Next
    End Sub

#Region " Device Updates "

    Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent

        On Error GoTo HandleError

        ' UpdatePreview, RemovePreview, ShowTrayIcon, SetUserState and RaiseAction each queue
        ' themselves onto the UI thread when needed, so this handler can call them directly.
        Select Case UCase$(Packet.Value("Event"))
            Case "CONNECTIONUPDATE"
                ' Previews also need the User\Interface\Preview setting not to be false; it
                ' defaults to "1" when unset.
                If PreviewCalls = False OrElse Common.IsFalse(Common.GetSetting("User\Interface\Preview", "1")) Then Exit Sub
                UpdatePreview(Packet.Id, "CONNECTION", Packet)

            Case "CONNECTIONREMOVE"
                ' RecentCheck rejects a missing packet itself; the contact cache is given both
                ' parties of the ended call.
                RecentCheck(Packet)
                If Packet IsNot Nothing Then
                    ContactCacheUpdate(Packet.SubPacket("Call\CallerContact"))
                    ContactCacheUpdate(Packet.SubPacket("Call\CalledContact"))
                End If
                RemovePreview(Packet.Id)

            Case "STATEUPDATE"
                If m_TrayActive Then ShowTrayIcon()
                Select Case m_Device.State
                    ' Sound is muted while the phone is off hook or ringing and restored on hook;
                    ' other states keep the current mute.
                    Case "OFFHOOK", "RINGING"
                        MuteSound(True)
                    Case "ONHOOK"
                        MuteSound(False)
                End Select

            Case "ACCOUNTUPDATE"
                ' If no availability menu was built there is nothing to check; only a non-empty
                ' state that differs from the last one is applied.
                If tsmAway Is Nothing Then
                ElseIf Len(Packet.Value("UserState")) > 0 AndAlso m_UserState <> Packet.Value("UserState") Then
                    SetUserState(Packet.Value("UserState"))
                End If
                If m_TrayActive Then ShowTrayIcon()

            Case "MESSAGEUPDATE"
                ' Messages on a thread that is already open are dropped. Ids are stored as their
                ' last 36 characters and searched with a comma on each side, so one id does not
                ' match inside another.
                If InStr(UCClientUi.m_ActiveThreads, "," & Strings.Right(Packet.Value("ThreadMessageId"), 36) & ",", CompareMethod.Text) > 0 Then Exit Sub
                If PreviewMessages Then
                    UpdatePreview(Packet.Id, "MESSAGE", Packet)
                Else
                    ' The thread is the new chat's from here on: a reply on the message's heels opens no second one.
                    If Len(Packet.Value("ThreadMessageId")) > 0 Then UCClientUi.m_ActiveThreads &= Strings.Right(Packet.Value("ThreadMessageId"), 36) & ","
                    RaiseAction("NewMessage", Packet)
                End If

            Case "MESSAGEREMOVE"
                RemovePreview(Packet.Id)

        End Select

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.m_Device_DeviceEvent")
        Resume Next
    End Sub

    Public Delegate Sub Delegate_SetUserState(ByVal sUserState As String)
    ''' <summary>
    ''' Needs the availability items to exist: Initialize builds them before calling this, and
    ''' ACCOUNTUPDATE tests tsmAway first. States are compared case-sensitively in upper case. With
    ''' the three-item menu, Available is checked whenever neither Busy nor Away is, so "UNKNOWN"
    ''' shows Available. With the five-item menu, an unmatched state checks None.
    ''' </summary>
    Public Sub SetUserState(ByVal sUserState As String)

        On Error GoTo HandleError

        If Me.ParentForm IsNot Nothing Then
            If Me.ParentForm.InvokeRequired Then
                Me.ParentForm.BeginInvoke(New Delegate_SetUserState(AddressOf SetUserState), New Object() {sUserState})
                Exit Sub
            End If
        End If

        m_UserState = sUserState
        tsmBusy.CheckState = CType(IIf(m_UserState = "BUSY", CheckState.Checked, CheckState.Unchecked), CheckState)
        tsmAway.CheckState = CType(IIf(m_UserState = "AWAY", CheckState.Checked, CheckState.Unchecked), CheckState)
        If m_ProfileEx Then
            tsmAvail.CheckState = CType(IIf(m_UserState = "AVAILABLE", CheckState.Checked, CheckState.Unchecked), CheckState)
            tsmUnavail.CheckState = CType(IIf(m_UserState = "UNAVAILABLE", CheckState.Checked, CheckState.Unchecked), CheckState)
            tsmNone.CheckState = CType(IIf(tsmBusy.CheckState = CheckState.Checked Or tsmAway.CheckState = CheckState.Checked Or _
                                       tsmUnavail.CheckState = CheckState.Checked Or tsmAvail.CheckState = CheckState.Checked, CheckState.Unchecked, CheckState.Checked), CheckState)
        Else
            tsmAvail.CheckState = CType(IIf(tsmBusy.CheckState = CheckState.Checked Or tsmAway.CheckState = CheckState.Checked, CheckState.Unchecked, CheckState.Checked), CheckState)
        End If


        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.SetUserState")
        Resume Next
    End Sub
#End Region

    Private Sub RecentCheck(ByVal xConnPacket As dbPacket)

        On Error GoTo HandleError

        Dim xContact As dbPacket = Nothing
        Dim sTel As String
        Dim xNewRecent As New dbPacket("Recent")
        Dim iCount As Integer = 0

        ' Only valid connection packets are recorded, and only when the direction starts with I
        ' (the caller is kept) or O (the called party is kept).
        If xConnPacket Is Nothing OrElse Not xConnPacket.Valid Then Exit Sub

        Select Case Strings.Left(CType(xConnPacket.Value("Direction"), String), 1)
            Case "I"
                xContact = xConnPacket.SubPacket("Call\CallerContact")
            Case "O"
                xContact = xConnPacket.SubPacket("Call\CalledContact")
            Case Else
                Exit Sub
        End Select

        If xContact Is Nothing OrElse Not xContact.Valid Then Exit Sub
        sTel = CType(xContact.Value("Tel"), String)

        ' With trunk display on, the number is kept in two forms. Tel "5551234" and trunk "9" give
        ' DialTel "95551234", which the Recent menu dials, and Tel "5551234 [9]" for display.
        If Common.IsTrue(libBranding.GetBrandingInteger("ShowTrunk", 0)) AndAlso Len(xConnPacket.Value("Call\Trunk")) Then
            xContact.Value("DialTel") = xConnPacket.Value("Call\Trunk") & sTel
            xContact.Value("Tel") = sTel & " [" & xConnPacket.Value("Call\Trunk") & "]"
        End If

        ' Nothing is stored unless a RECENT menu item set the file path.
        If Len(m_RecentFile) > 0 Then
            xContact.Value("Direction") = Strings.Left(CType(xConnPacket.Value("Direction"), String), 1)
            xContact.Value("Start") = Now
            ' The new call goes first, then older entries with a different Tel, up to m_MaxRecents
            ' in all. With 10 stored and a repeat caller, the old entry for that caller is dropped
            ' and the other 9 stay. With a new number, the oldest entry falls off.
            xNewRecent.Append(xContact.Clone(""))
            iCount += 1
            If m_xRecent IsNot Nothing Then 'Could just add this entry to the m_xRecent packet but this handles any change in packet format
                Dim xEntry As dbPacket
                For Each xEntry In m_xRecent.SubPackets
                    If xEntry.Value("Tel") <> sTel Then
                        xNewRecent.Append(xEntry)
                        iCount += 1
                    End If
                    If iCount >= m_MaxRecents Then Exit For
                Next
            End If
            m_xRecent = xNewRecent
            ' The whole list is rewritten to the file after each ended call.
            My.Computer.FileSystem.WriteAllText(m_RecentFile, m_xRecent.OuterXml, False)
        End If

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.RecentCheck")
        Resume Next
    End Sub

    Public Sub ClearRecent()
        On Error GoTo HandleError

        ' Writes an empty list over the file; m_RecentFile must already have been set by a RECENT
        ' item.
        m_xRecent = New dbPacket("Recent")
        My.Computer.FileSystem.WriteAllText(m_RecentFile, m_xRecent.OuterXml, False)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.RecentClear")
        Resume Next
    End Sub

    ''' <summary>
    ''' SystemEvents are static, so the handlers are removed here; otherwise they would keep this
    ''' control reachable and still run after disposal.
    ''' </summary>
    Private Sub TrayMenu_Disposed() Handles Me.Disposed
        On Error GoTo HandleError

        If m_TrayActive Then
            TrayIcon.Visible = False
            MessageIcon.Visible = False
        End If
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ TrayMenu.UiSession_Disposed")
        Resume Next
    End Sub

#Region " Preview "

    Private Delegate Sub Delegate_UpdatePreview(ByVal sId As String, ByVal sEntityType As String, ByVal Packet As dbPacket)
    ''' <summary>
    ''' Finds the preview for sId, or one showing the same CallHash, and renders Packet into it. If
    ''' neither exists, it opens a new window stacked above the others at the bottom right of the
    ''' primary screen. It can be called from any thread.
    ''' </summary>
    Public Sub UpdatePreview(ByVal sId As String, ByVal sEntityType As String, ByVal Packet As dbPacket)
        On Error GoTo HandleError

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_UpdatePreview(AddressOf UpdatePreview), New Object() {sId, sEntityType, Packet})
            Exit Sub
        End If

        Dim Preview As frmPreview = Nothing
        Dim i, iSlot, iDiaSlot As Integer
        Dim sCallHash As String

        sCallHash = CStr(Packet.Value("CallHash"))

        If Packet Is Nothing Then Exit Sub

        ' One pass does three jobs. The first disposed slot is remembered for reuse and cleared, a
        ' Tag match ends the search, and a CallHash match (the last one found) is kept as a
        ' fallback.
        For i = 1 To UBound(Previews)
            If Previews(i) Is Nothing Then
                'no action
            ElseIf Previews(i).Disposing Then
                'no action
            ElseIf Previews(i).IsDisposed Then
                If iSlot = 0 Then iSlot = i
                Previews(i) = Nothing
            ElseIf Previews(i).Tag = sId Then
                Preview = Previews(i)
                Exit For
            ElseIf Len(sCallHash) > 0 AndAlso Previews(i).CallHash = sCallHash Then
                iDiaSlot = i
            End If
        Next

        If Preview Is Nothing AndAlso iDiaSlot > 0 Then Preview = Previews(iDiaSlot)

        If Preview Is Nothing Then
            Preview = New frmPreview
            Preview.SupportDtmf = SupportDtmf
            If iSlot > 0 Then
                i = iSlot
            Else
                ' The loop ran to its end on this path, so i is UBound + 1 and the array grows by
                ' one slot.
                ReDim Preserve Previews(i)
            End If
            ' iSlot and iDiaSlot now hold the Y and X of the new window. A working area with
            ' bottom 1040 and right 1920, and a window 300 wide and 120 high, gives Y 890 and X
            ' 1590. Each overlap with an existing preview moves Y up by 150 and restarts the
            ' check, until nothing overlaps or Y reaches 0.
            iSlot = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - Preview.Height - 30
            iDiaSlot = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - Preview.Width - 30
            Do While iSlot > 0
                For Each oForm As frmPreview In Previews
                    If oForm Is Nothing Then
                    ElseIf oForm.Disposing Then
                    ElseIf oForm Is Preview Then
                    ElseIf UCClientUi.CheckOverlap(New Rectangle(oForm.Left, oForm.Top, oForm.Width, oForm.Height), _
                            New Rectangle(iDiaSlot, iSlot, Preview.Width, Preview.Height)) Then
                        iSlot -= Preview.Height + 30
                        ' Jumping to AreaTest skips Exit Do, so the Do loop retests the new
                        ' position against every window.
                        GoTo AreaTest
                    End If
                Next
                Exit Do
AreaTest:
            Loop
            Previews(i) = Preview
            Preview.Tag = sId
            Preview.CallHash = sCallHash
            Preview.oTrayMenu = Me
            Preview.Initialize(New Point(iDiaSlot, iSlot))
        End If

        Packet.Value("Preview") = "1"

        Preview.Render(sEntityType, Packet)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.UpdatePreview")
        Resume Next
    End Sub

    Private Delegate Sub Delegate_RemovePreview(ByVal sId As String)
    ''' <summary>
    ''' Closes every preview whose Tag equals sId and frees its slot; an empty id does nothing. The
    ''' lock on gTrayMenu, which New sets to this control, serialises this with other code that
    ''' locks the same object.
    ''' </summary>
    Public Sub RemovePreview(ByVal sId As String)
        On Error GoTo HandleError

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_RemovePreview(AddressOf RemovePreview), New Object() {sId})
            Exit Sub
        End If

        If Len(sId) = 0 Then Exit Sub

        Dim i As Integer
        SyncLock gTrayMenu
            For i = 1 To UBound(Previews)
                If Previews(i) Is Nothing Then
                    'no action
                ElseIf Previews(i).Disposing Then  'can fail on "ME" from asynchronous call
                    'no action
                ElseIf Previews(i).Tag = sId Then
                    Previews(i).ForceClose()
                    Previews(i) = Nothing
                End If
            Next
        End SyncLock

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.RemovePreview")
        Resume Next

    End Sub
#End Region

    ' Mono's drop-down takes Enter from the make-call box and closes as if an item was clicked,
    ' with no KeyPress: the box's Enter is then handled here.
    Private Sub mnuTray_Closing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs) Handles mnuTray.Closing
        If e.CloseReason <> ToolStripDropDownCloseReason.ItemClicked Then Exit Sub
        ' Only a focused box counts, so clicking an ordinary item does not trigger a dial.
        For Each oBox As ToolStripTextBox In mnuTray.Items.OfType(Of ToolStripTextBox)()
            If oBox.Focused Then mnuMakeCall_KeyPress(oBox, New KeyPressEventArgs(Chr(13)))
        Next
    End Sub

    ''' <summary>
    ''' Runs before each display, so recent calls, dial devices, softphone and forward state are
    ''' read fresh each time the menu opens.
    ''' </summary>
    Private Sub mnuTray_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuTray.Opening
        On Error GoTo HandleError

        Dim i As Integer
        Dim mnuSubItem As ToolStripItem
        Dim mnuItems As ToolStripItemCollection
        Dim xMenu As dbPacket
        Dim mnuItem As ToolStripItem
        Dim xItem As dbPacket
        Dim oDevice As Interfaces.IDeviceTelephony
        For Each mnuItem In mnuTray.Items
            xMenu = Nothing
            ' Each top-level item carries its subpacket from Initialize. A Policy value shows the
            ' item only when the session holds that policy, but the DIALDEVICE and SOFTPHONE cases
            ' below set Visible again and override it.
            xMenu = CType(mnuItem.Tag, dbPacket)
            If xMenu.HasValue("Policy") Then mnuItem.Visible = UCClientUi.gSession.HasPolicy(CType(xMenu.Value("Policy"), String))
            Select Case UCase$(xMenu.Value("Type"))
                Case "RECENT"
                    mnuItems = CType(mnuItem, ToolStripMenuItem).DropDownItems
                    mnuItems.Clear()
                    i = 0
                    For Each xItem In m_xRecent.SubPackets
                        ' The label is NiceTel (or Tel), two spaces, then DisplayName (or Name),
                        ' for example "5551234  Ann"; dialing uses DialTel when present and Tel
                        ' otherwise.
                        mnuSubItem = mnuItems.Add(xItem.Value("NiceTel", xItem.Value("Tel")) & "  " & xItem.Value("DisplayName", xItem.Value("Name")), Nothing, New System.EventHandler(AddressOf TrayItem_Click))
                        mnuSubItem.Tag = New dbPacket("Item", "Action=Dial(" & xItem.Value("DialTel", xItem.Value("Tel")) & ")")
                        i += 1
                        If i >= m_MaxRecents Then Exit For
                    Next
                    ' An empty list shows a "(No items)" entry with no handler and an empty tag.
                    If i = 0 Then
                        mnuSubItem = mnuItems.Add(UCClientUi.QT("(No items)", False, "", ""), Nothing, Nothing)
                        mnuSubItem.Tag = ""
                    End If

                Case "DIALDEVICE"
                    Dim sDialDeviceId As String
                    sDialDeviceId = CType(m_Device.GetProperty("DialDeviceId"), String)
                    mnuItems = CType(mnuItem, ToolStripMenuItem).DropDownItems
                    mnuItems.Clear()
                    i = 0
                    ' Adds one entry per telephony account and checks the current dial device; the
                    ' group appears only when there are two or more.
                    For Each oDevice In New AccountManagement("IDeviceTelephony")
                        mnuSubItem = mnuItems.Add(CType(oDevice.GetProperty("DisplayName"), String), Nothing, New System.EventHandler(AddressOf TrayItem_Click))
                        mnuSubItem.Tag = New dbPacket("Item", "Action=DialDevice(" & oDevice.Id & ")")
                        If oDevice.Id = sDialDeviceId Then CType(mnuSubItem, ToolStripMenuItem).Checked = True
                        i += 1
                    Next
                    mnuItem.Visible = i > 1

                Case "SOFTPHONE"
                    xMenu = CType(m_Device.GetProperty("Capabilities"), dbPacket)
                    mnuItem.Visible = Common.IsTrue(xMenu.Value("SoftPhone"))

                Case "FEATURE"
                    Dim xFeatures As dbPacket
                    xFeatures = CType(m_Device.GetProperty("Data"), dbPacket)
                    If xFeatures Is Nothing Then xFeatures = New dbPacket
                    Dim sForwardState As String = CType(xFeatures.Value("ForwardState", "OFF"), String)
                    Dim sDndState As String = CType(xFeatures.Value("DndState", "OFF"), String)
                    tsmForward.Visible = False
                    tsmDnd.Visible = False
                    tsmForwardOff.Visible = False
                    ' Forwarding takes precedence over Do Not Disturb when both are on. Only one
                    ' cancel item shows then, retagged for TrayForward_Click. With neither on, the
                    ' two set items show instead.
                    If Common.IsTrue(sForwardState) Then
                        tsmForwardOff.Visible = True
                        tsmForwardOff.Text = UCClientUi.QT("&Cancel Forward", False, "", "")
                        tsmForwardOff.Tag = "FORWARDOFF"
                    ElseIf Common.IsTrue(sDndState) Then
                        tsmForwardOff.Visible = True
                        tsmForwardOff.Text = UCClientUi.QT("&Cancel Do Not Disturb", False, "", "")
                        tsmForwardOff.Tag = "DNDOFF"
                    Else
                        tsmForward.Visible = True
                        tsmDnd.Visible = True
                    End If

            End Select
        Next

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ TrayMenu.mnuTray_Opening")
        Resume Next
    End Sub

    ''' <summary>
    ''' An empty hint name always shows the balloon. A named hint shows only while Common.IsFalse
    ''' holds for its User\Hint setting, and BalloonTipClosed stores 1 there. Returns True when a
    ''' balloon was shown; the balloon times out after 5000 ms.
    ''' </summary>
    Public Function ShowHint(ByVal sHint As String, ByVal sText As String) As Boolean
        On Error GoTo HandleError

        If Len(sHint) = 0 OrElse Common.IsFalse(Common.GetSetting("User\Hint\" & sHint, "")) Then
            TrayIcon.Tag = "#" & sHint
            TrayIcon.ShowBalloonTip(5000, m_Caption, sText, ToolTipIcon.Info)
            ShowHint = True
            Exit Function
        End If
        ShowHint = False

        Exit Function
HandleError:
        Common.DealError(Err.Description & " @ modInterface.TrayHint")
        Resume Next
    End Function

    ''' <summary>
    ''' The statics keep state across calls. bIsMuted stops a second mute from saving the silenced
    ''' volume over the real one. iVolume -2 marks that no volume has been saved, so unmuting before
    ''' any mute changes nothing. The method acts only while the SoundMute setting is not false.
    ''' </summary>
    Friend Sub MuteSound(ByVal bMute As Boolean)
        On Error GoTo HandleError

        Dim iOldVolume As Integer = 0

        Static iVolume As Integer = -2
        Static bIsMuted As Boolean = False

        If Common.IsFalse(Common.xCombinedSettings.Value("User\Interface\SoundMute")) Then Exit Sub

        If bIsMuted = bMute Then Exit Sub
        bIsMuted = bMute

        If bMute Then
            Win32.waveOutGetVolume(0, iOldVolume)
            ' A zero reading does not replace the saved volume.
            If iOldVolume Then iVolume = iOldVolume
            gfrmDial.SendMute()
            Dim Setting As Integer = 0
            Dim LeftAndRight As Integer = 0
            ' Volume 0 on device 0 silences both channels.
            Win32.waveOutSetVolume(Setting, LeftAndRight)
            ShowHint("MuteSound", UCClientUi.QT("The sound has been muted while the phone is in use. It will be restored when the phone is idle.", False, "", ""))
        Else
            Win32.waveOutGetVolume(0, iOldVolume)
            If iVolume <> -2 Then
                Win32.waveOutSetVolume(0, iVolume)
                gfrmDial.SendMute()
            End If
        End If

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ basInterface.MuteSound")
        Resume Next
    End Sub

    ''' <summary>
    ''' Handles the power-mode, display-settings and session-switch events subscribed in Initialize
    ''' by repainting each live preview.
    ''' </summary>
    Public Sub DisplaySessionOrPowerChanged(ByVal sender As Object, ByVal e As EventArgs)
        On Error GoTo HandleError

        Dim i As Integer
        For i = 1 To UBound(Previews)
            If Previews(i) Is Nothing Then
                'no action
            ElseIf Previews(i).Disposing Then
                'no action
            ElseIf Previews(i).IsDisposed Then
                'no action
            Else
                Previews(i).Refresh()
            End If
        Next
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  UCClientUI.DisplaySessionOrPowerChanged")
        Resume Next
    End Sub

    Private Sub TrayIcon_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TrayIcon.MouseMove
        On Error GoTo HandleError

        Static dLastMove As Date
        ' DateDiff counts second boundaries crossed, so moves within the same or the next second
        ' are dropped; the default Date in dLastMove lets the first move through.
        If DateDiff(DateInterval.Second, dLastMove, Now) <= 1 Then Exit Sub
        dLastMove = Now

        ' Sends no values, since the MOUSEMOVE case in RaiseAction needs none.
        RaiseAction("MouseMove", Nothing)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  UCClientUI.TrayIcon_MouseMove")
        Resume Next
    End Sub

    Private Sub m_Device_PendingEvent(ByVal Result As dbResult) Handles m_Device.PendingEvent
        On Error GoTo HandleError

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_PendingEvent(AddressOf m_Device_PendingEvent), New Object() {Result})
            Exit Sub
        End If

        ' Only finished failures matter. A WRONGSTATE failure with text shows a balloon with an
        ' empty hint name, which ShowHint always displays.
        If Result Is Nothing OrElse Result.Success OrElse Result.Pending Then Exit Sub

        If Result.ErrorCode = "WRONGSTATE" AndAlso Len(Result.ErrorText) > 0 Then
            ShowHint("", Result.ErrorText)
        End If

        Exit Sub
HandleError:
        Common.DealError(Err.Description & " @ UCClientUI.m_Device_PendingEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Clears the prompt for typing; both Enter and GotFocus are handled here.
    ''' </summary>
    Private Sub tsForwardDest_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardDest.Enter, tsForwardDest.GotFocus
        On Error GoTo HandleError

        With tsForwardDest
            .Text = ""
            SetForwardFont(FontStyle.Regular)
            .ForeColor = Color.Black
        End With
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.tsForwardDest_Enter")
        Resume Next
    End Sub

    Private Sub tsForwardDest_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tsForwardDest.KeyPress
        On Error GoTo HandleError

        ' Escape clears the text before the shared finish, so it cancels without setting
        ' forwarding; Enter submits the text.
        If e.KeyChar = ChrW(27) Then tsForwardDest.Text = ""
        If e.KeyChar = vbCr Or e.KeyChar = ChrW(27) Then tsForwardDest_LostFocus(Nothing, Nothing)

        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.tsForwardDest_KeyPress")
        Resume Next
    End Sub

    Private Sub tsForwardDest_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles tsForwardDest.LostFocus
        On Error GoTo HandleError

        ' An untouched prompt means nothing was entered. " 2001 " is trimmed and sets forwarding
        ' to "2001"; an empty result sets nothing. In both cases the prompt returns and the menu
        ' closes.
        If tsForwardDest.Text = UCClientUi.QT("(Enter destination)", False, "", "") Then Exit Sub
        tsForwardDest.Text = Trim$(tsForwardDest.Text)
        If Len(tsForwardDest.Text) > 0 Then
            CType(m_Device, IDeviceTelephony).Feature("Forward", tsForwardDest.Text)
        End If
        With tsForwardDest
            .Text = UCClientUi.QT("(Enter destination)", False, "", "")
            SetForwardFont(FontStyle.Italic)
            .ForeColor = Color.Gray
        End With
        mnuTray.Hide()
        Exit Sub
HandleError:
        Common.DealError(Err.Description & "  @  TrayMenu.tsForward_LostFocus")
        Resume Next
    End Sub

    ''' <summary>
    ''' The font this class last created for the forward box, kept so SetForwardFont can dispose of
    ''' it.
    ''' </summary>
    Private m_ForwardDestFont As Font

    ''' <summary>
    ''' The new font is assigned before the old one is disposed, so the box never holds a disposed
    ''' font. The box's first font was not created here and is left alone.
    ''' </summary>
    Private Sub SetForwardFont(ByVal Style As FontStyle)
        Dim oOldFont As Font = m_ForwardDestFont
        m_ForwardDestFont = New Font(tsForwardDest.Font, Style)
        tsForwardDest.Font = m_ForwardDestFont
        If oOldFont IsNot Nothing Then oOldFont.Dispose()
    End Sub

End Class
