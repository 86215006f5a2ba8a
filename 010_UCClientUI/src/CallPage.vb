Imports UCClient.Interfaces

''' <summary>The phone window's page of calls: the number typed on the phone, the call it shows with
''' that call's actions, the list of the device's calls, and during a consult the two-call transfer
''' panel (CallDual: the held call beside the consult call). A command that still needs a number
''' (make call, consult, transfer, deflect, send digits) is raised as DoAction("Command,ConnectionId=..)")
''' for the window to ask for it.</summary>
Public Class CallPage
    Inherits UserControl

    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    Private WithEvents m_Device As IDeviceTelephony = Nothing
    Private m_ConnId As String = ""

    Private ReadOnly lblDial As New Label With {.Name = "lblDial", .Location = New Point(8, 6), .Size = New Size(434, 26), .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(SystemFonts.DefaultFont.FontFamily, 12, FontStyle.Bold)}
    Private ReadOnly pnlCall As New Panel With {.Name = "pnlCall", .Location = New Point(0, 36), .Size = New Size(450, 184)}
    Private ReadOnly CallItem1 As New CallItem With {.Name = "CallItem1", .Location = New Point(8, 2), .Size = New Size(236, 76), .BackColor = Color.White, .Visible = False}
    Private WithEvents lstCalls As New ListView With {.Name = "lstCalls", .Location = New Point(252, 2), .Size = New Size(190, 108), .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False, .HeaderStyle = ColumnHeaderStyle.Nonclickable}
    Private ReadOnly pnlActions As New FlowLayoutPanel With {.Name = "pnlActions", .Location = New Point(8, 114), .Size = New Size(434, 68)}
    Private ReadOnly pnlDual As New Panel With {.Name = "pnlDual", .Location = New Point(0, 36), .Size = New Size(450, 184)}
    Private ReadOnly dualHeld As New CallDual With {.Name = "dualHeld", .Location = New Point(0, 0), .Size = New Size(225, 184)}
    Private WithEvents dualConsult As New CallDual With {.Name = "dualConsult", .Location = New Point(225, 0), .Size = New Size(225, 184)}

    Private Delegate Sub Delegate_ShowCalls()

    Public Sub New()
        Size = New Size(450, 220)
        lstCalls.Columns.Add("Call", 108)
        lstCalls.Columns.Add("State", 78)
        pnlCall.Controls.AddRange(New Control() {CallItem1, lstCalls, pnlActions})
        pnlDual.Controls.AddRange(New Control() {dualHeld, dualConsult})
        Controls.AddRange(New Control() {lblDial, pnlCall, pnlDual})
    End Sub

    Public Sub Initialize(ByVal oDevice As IDeviceTelephony)
        On Error GoTo ErrorHandler

        m_Device = oDevice
        dualHeld.Initialize(oDevice, True)
        dualConsult.Initialize(oDevice, False)
        RingTimer.AttachEvent(AddressOf RingTimer_Tick)
        ShowCalls()

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.Initialize")
        Resume Next
    End Sub

    ''' <summary>A key typed on the phone: during a call a digit goes out as DTMF, else it is added to
    ''' the number, which Enter dials, Backspace shortens and Escape clears.</summary>
    Public Sub KeyPressed(ByVal e As KeyPressEventArgs)
        On Error GoTo ErrorHandler

        If m_Device Is Nothing Then Exit Sub
        Select Case e.KeyChar
            Case "0"c To "9"c, "*"c, "#"c, "+"c
                If Len(m_Device.ConnectedConnectionId) > 0 And e.KeyChar <> "+"c Then
                    m_Device.SendDTMF(m_Device.ConnectedConnectionId, e.KeyChar)
                Else
                    lblDial.Text &= e.KeyChar
                End If
            Case ChrW(Keys.Back)
                If Len(lblDial.Text) > 0 Then lblDial.Text = Strings.Left(lblDial.Text, Len(lblDial.Text) - 1)
            Case ChrW(Keys.Escape)
                lblDial.Text = ""
            Case ChrW(Keys.Return)
                If Len(lblDial.Text) = 0 Then Exit Sub
                m_Device.MakeCall(lblDial.Text)
                lblDial.Text = ""
            Case Else
                Exit Sub
        End Select
        e.Handled = True

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.KeyPressed")
        Resume Next
    End Sub

    ''' <summary>Runs "Command(First,ConnectionId=..,HeldConnectionId=..,Destination=..)" on the call
    ''' (the page's call when no ConnectionId is given). MakeCall(Consult|Transfer|Deflect,..) stand
    ''' for those commands; the number is Destination= or the first value.</summary>
    Public Function ConnectionCommand(ByVal sCommand As String) As dbResult
        On Error GoTo ErrorHandler
        Dim sEvent, sFirst, sConnectionId, sHeldId, sNumber As String

        If Len(sCommand) = 0 Or m_Device Is Nothing Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        sEvent = Strings.Left(sCommand, InStr(sCommand & "(", "(") - 1)
        sFirst = Mid(sCommand, InStr(sCommand & "(", "(") + 1)
        sFirst = Replace(Strings.Left(sFirst, InStr(sFirst & ",", ",") - 1), ")", "")
        If UCase(sEvent) = "MAKECALL" Then
            Select Case UCase(sFirst)
                Case "CONSULT", "TRANSFER", "DEFLECT", "FEATURE" : sEvent = sFirst
            End Select
        End If
        sConnectionId = GetParam(sCommand, "ConnectionId")
        If Len(sConnectionId) = 0 Then sConnectionId = IIf(Len(m_ConnId) > 0, m_ConnId, "*")
        sHeldId = GetParam(sCommand, "HeldConnectionId")
        sNumber = GetParam(sCommand, "Destination")
        If Len(sNumber) = 0 Then sNumber = DigitsOnly(sFirst, True)

        Select Case UCase(sEvent)
            Case "ANSWER" : Return m_Device.Answer(sConnectionId)
            Case "HANGUP" : Return m_Device.Hangup(sConnectionId)
            Case "HOLD" : Return m_Device.Hold(sConnectionId)
            Case "UNHOLD" : Return m_Device.Unhold(sConnectionId)
            Case "COMPLETE" : Return m_Device.TransferComplete(sHeldId, sConnectionId)
            Case "CANCEL" : Return m_Device.TransferCancel(sHeldId, sConnectionId)
            Case "CONFERENCE" : Return m_Device.ConferenceComplete(sHeldId, sConnectionId)
            Case "CONTACT" : Return ShowContact(sConnectionId)
            Case "MAKECALL", "CONSULT", "TRANSFER", "DEFLECT", "FEATURE", "SENDDIGITS"
                If Len(sNumber) = 0 Then
                    RaiseEvent DoAction(sEvent & ",ConnectionId=" & sConnectionId & ")", m_Device.GetConnection(sConnectionId))
                    Return New dbResult("PENDING")
                End If
                Select Case UCase(sEvent)
                    Case "CONSULT" : Return m_Device.SetupTransfer(sConnectionId, sNumber)
                    Case "TRANSFER" : Return m_Device.TransferBlind(sConnectionId, sNumber)
                    Case "DEFLECT" : Return m_Device.Deflect(sConnectionId, sNumber)
                    Case "SENDDIGITS" : Return m_Device.SendDTMF(sConnectionId, sNumber)
                    Case Else : Return m_Device.MakeCall(sNumber)
                End Select
        End Select
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.ConnectionCommand")
        Resume Next
    End Function

    ''' <summary>The contact found for the call's other party, else a new contact with its number.</summary>
    Private Function ShowContact(ByVal sConnectionId As String) As dbResult
        On Error GoTo ErrorHandler
        Dim xConnection As dbPacket = m_Device.GetConnection(sConnectionId)
        If xConnection Is Nothing OrElse Not xConnection.Valid Then Return New dbResult("FAILURE", "NOENTITY")
        Dim sParty As String = "Call\" & IIf(CallItem.IsOutbound(xConnection), "CalledContact", "CallerContact")
        Dim xContact As dbPacket = xConnection.SubPacket(sParty & "\Data\#1")
        If xContact.Valid Then Return m_Device.DoAction("ShowContact", Mid(xContact.Name, 7) & ":" & xContact.Id, xContact)
        Return m_Device.DoAction("CreateContact", "", xConnection.SubPacket(sParty))

ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.ShowContact")
        Resume Next
    End Function

    Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo ErrorHandler

        Select Case UCase(Packet.Value("Event"))
            Case "CONNECTIONUPDATE"
                ' A call that rings or is being dialled becomes the page's call.
                Select Case UCase(Packet.Value("State"))
                    Case "RINGING", "DIALTONE" : m_ConnId = Packet.Id
                End Select
                ShowCalls()
            Case "CONNECTIONREMOVE"
                ShowCalls()
        End Select

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.m_Device_DeviceEvent")
        Resume Next
    End Sub

    ''' <summary>Lists the device's calls and shows the page's call (the device's active call when the
    ''' page's is gone) with its actions.</summary>
    Private Sub ShowCalls()
        On Error GoTo ErrorHandler
        If InvokeRequired Then
            BeginInvoke(New Delegate_ShowCalls(AddressOf ShowCalls))
            Exit Sub
        End If
        If m_Device Is Nothing Then Exit Sub

        Dim xCalls As dbPacket = m_Device.GetProperty("Connections")
        Dim xCurrent As dbPacket = Nothing
        Dim sParty As String
        lstCalls.Items.Clear()
        If xCalls Is Nothing Then xCalls = New dbPacket("Connections")
        If Len(m_ConnId) > 0 Then xCurrent = FindCall(xCalls, m_ConnId)
        If xCurrent Is Nothing Then xCurrent = FindCall(xCalls, m_Device.ActiveConnectionId)
        If xCurrent Is Nothing Then xCurrent = FindCall(xCalls, "")
        m_ConnId = If(xCurrent Is Nothing, "", xCurrent.Id)
        For Each xCall As dbPacket In xCalls.SubPackets
            sParty = "Call\" & IIf(CallItem.IsOutbound(xCall), "CalledContact", "CallerContact")
            With lstCalls.Items.Add(CallItem.PartyName(xCall.SubPacket(sParty)))
                .SubItems.Add(QT(Proper(xCall.Value("State"), False)))
                .Tag = xCall.Id
                .Selected = xCall.Id = m_ConnId
            End With
        Next

        CallItem1.Visible = xCurrent IsNot Nothing
        CallItem1.Redraw(xCurrent)
        Do While pnlActions.Controls.Count > 0
            pnlActions.Controls(0).Dispose()
        Loop
        If xCurrent Is Nothing Then Exit Sub
        For Each xAction As dbPacket In xCurrent.SubPacket("Actions").SubPackets("Action")
            Dim lblAction As New Label With {.Name = "act" & Replace(xAction.Value("Text"), " ", ""), .Text = QT(xAction.Value("Text")), .Tag = xAction.Value("Action"), .Size = New Size(80, 26), .TextAlign = ContentAlignment.MiddleCenter, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.FromArgb(194, 224, 255), .Cursor = Cursors.Hand}
            AddHandler lblAction.Click, AddressOf Action_Click
            pnlActions.Controls.Add(lblAction)
        Next

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.ShowCalls")
        Resume Next
    End Sub

    ''' <summary>The call of that id among the calls; "" is the first.</summary>
    Private Function FindCall(ByVal xCalls As dbPacket, ByVal sId As String) As dbPacket
        For Each xCall As dbPacket In xCalls.SubPackets
            If xCall.Id = sId Or Len(sId) = 0 Then Return xCall
        Next
        Return Nothing
    End Function

    Private Sub Action_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler

        ConnectionCommand(sender.Tag)

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.Action_Click")
        Resume Next
    End Sub

    Private Sub lstCalls_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstCalls.SelectedIndexChanged
        On Error GoTo ErrorHandler

        If lstCalls.SelectedItems.Count = 0 Then Exit Sub
        If lstCalls.SelectedItems(0).Tag = m_ConnId Then Exit Sub
        m_ConnId = lstCalls.SelectedItems(0).Tag
        ShowCalls()

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.lstCalls_SelectedIndexChanged")
        Resume Next
    End Sub

    ''' <summary>The transfer panel covers the page while the consult call is there.</summary>
    Private Sub dualConsult_Activate(ByVal bActivate As Boolean) Handles dualConsult.Activate
        On Error GoTo ErrorHandler

        If bActivate Then pnlDual.BringToFront() Else pnlCall.BringToFront()

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.dualConsult_Activate")
        Resume Next
    End Sub

    ''' <summary>Once a second the call's duration is drawn again.</summary>
    Private Sub RingTimer_Tick(ByVal Quarter As Integer)
        On Error GoTo ErrorHandler

        If Quarter <> 0 Or IsDisposed Or Not IsHandleCreated Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New RingTimerTick(AddressOf RingTimer_Tick), Quarter)
            Exit Sub
        End If
        If CallItem1.Visible Then CallItem1.Redraw(CallItem1.Connection)

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  CallPage.RingTimer_Tick")
        Resume Next
    End Sub
End Class
