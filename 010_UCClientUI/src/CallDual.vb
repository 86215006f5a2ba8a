' Shows one side of a two-call transfer view. The prime instance follows the original call with
' Hangup and Hold buttons, and the other follows the consult call with Cancel and Complete. Device
' events update the current and held-for-transfer connection ids under a lock, then ShowConn
' redraws CallItem1 on the UI thread and sets the buttons. Activate and ContactChange are raised
' only when their values change. No device event arrives until Initialize assigns m_Device.
' Routines with an error handler report to Common.DealError and resume at the next statement.
Imports UCClient
Imports UCClient.Interfaces

Public Class CallDual

	Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)
	Public Event ConnectionClick(ByVal sConnectionId As String, ByVal xConnection As dbPacket)
	Public Event Activate(ByVal bActivate As Boolean)
	Public Event ContactChange(ByVal xContact As dbPacket)

	Public Delegate Sub Delegate_ShowConn()
	Public Delegate Sub Delegate_ShowNone()

	''' <summary>
	''' Declared WithEvents, so assigning it in Initialize hooks DeviceEvent to
	''' m_Device_DeviceEvent.
	''' </summary>
	Private WithEvents m_Device As IDeviceTelephony = Nothing
	Private m_CurrState As String = ""
	''' <summary>
	''' Sets the button meanings, the side of the caption the icon sits on, and how update events
	''' choose the shown connection.
	''' </summary>
	Private m_Prime As Boolean = True
	''' <summary>
	''' The connection shown in CallItem1. An empty id means ShowConn falls through to ShowNone.
	''' </summary>
	Private m_CurrConnId As String = ""
	''' <summary>
	''' Id of the connection last reported in HELDXFER state, or empty.
	''' </summary>
	Private m_XferConnId As String = ""
	Private m_ActiveConnId As String = ""
	''' <summary>
	''' Last values raised, kept so that repeats are suppressed.
	''' </summary>
	Private m_Activated As Boolean = False
	Private m_LastContact As dbPacket = Nothing
    ''' <summary>
    ''' Panel under the mouse, which calBack_Paint draws with the darker border.
    ''' </summary>
    Private m_MouseOver As Panel = Nothing

	Public Sub New()
		InitializeComponent()
		UCClientUI.Translate(Me)
	End Sub

	Public Sub Initialize(ByVal Device As IDeviceTelephony, ByVal bPrime As Boolean)
		On Error GoTo ErrorHandler

		m_Device = Device
		m_Prime = bPrime

		lblShadow.Image = libBranding.GetBrandingImage("PanelBack")
		If bPrime Then
			Pic.Image = My.Resources.DualLeft
			calAction1.Text = UCClientUI.QT("Hangup", False, "", "")
			calAction1.Image = My.Resources.Hangup16
			calAction2.Text = UCClientUI.QT("Hold", False, "", "")
			calAction2.Image = My.Resources.Hold16
		Else
			Pic.Image = My.Resources.DualRight
			calAction1.Text = UCClientUI.QT("Cancel", False, "", "")
			calAction1.Image = My.Resources.Hangup16
			calAction2.Text = UCClientUI.QT("Complete", False, "", "")
			calAction2.Image = My.Resources.Hold16
		End If

		' Lays out again with the new m_Prime so that Pic lands on the correct side of the
		' caption.
		CallDual_Resize(Nothing, Nothing)

		ShowConn()

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.Initialize")
		Resume Next
	End Sub

	Sub ShowConn()
		On Error GoTo ErrorHandler
		' BeginInvoke queues the call on the UI thread and returns at once, so the rerun reads
		' m_CurrConnId as it is then, not as it was when queued.
		If InvokeRequired Then
			If Not m_Prime And Len(m_CurrConnId) > 0 Then
				m_Prime = m_Prime
			End If
            BeginInvoke(New Delegate_ShowConn(AddressOf ShowConn))
            Exit Sub
        End If

		If Len(m_CurrConnId) = 0 Then
			ShowNone()
			Exit Sub
		End If
		Dim xConnection As dbPacket = Nothing
		xConnection = m_Device.GetConnection(m_CurrConnId)
		' The device no longer knows this id, so it is forgotten and the display cleared.
		If xConnection Is Nothing Then
			m_CurrConnId = ""
			m_CurrState = ""
			ShowNone()
			Exit Sub
		End If

		m_CurrState = xConnection.Value("State", Nothing)
		CallItem1.Redraw(xConnection)
		CallItem1.Visible = True
		CallItem1.BringToFront()
		calAction1.Enabled = True
		' Hold only makes sense on a CONNECTED call. Complete on the consult side stays enabled.
		If m_Prime Then
			calAction2.Enabled = m_CurrState = "CONNECTED"
		Else
			calAction2.Enabled = True
		End If
		RaiseActivate(True)
		RaiseContact(CallItem1.Contact)
		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.ShowConn")
		Resume Next
    End Sub

	Sub ShowNone()
		On Error GoTo ErrorHandler
		If InvokeRequired Then
			BeginInvoke(New Delegate_ShowNone(AddressOf ShowNone))
			Exit Sub
		End If

		CallItem1.Visible = False
		calAction1.Enabled = False
		calAction2.Enabled = False
		RaiseActivate(False)
		RaiseContact(Nothing)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  basInterface.ShowNone")
		Resume Next
	End Sub

	Private Sub m_Device_DeviceEvent(ByVal Packet As UCClient.dbPacket) Handles m_Device.DeviceEvent
		On Error GoTo ErrorHandler

		If Packet Is Nothing Then Exit Sub
		Dim State As String = Packet.Value("State", Nothing)
		Dim ConnId As String = Packet.Id

		' Serializes device events so both id fields change together before ShowConn reads them.
		' Exit Sub inside the block still releases the lock.
		SyncLock mrEvent

			Select Case UCase(Packet.Value("Event", Nothing))

				' After a removal, control reaches the ShowConn call below Select.
				Case "CONNECTIONREMOVE"
					If m_XferConnId = ConnId Then m_XferConnId = ""
					If m_CurrConnId = ConnId Then m_CurrConnId = ""
					' The consult side shows its call only beside a held one, as an update sets it.
					If Not m_Prime And Len(m_XferConnId) = 0 Then m_CurrConnId = ""

				Case "CONNECTIONUPDATE"
					' A held or ringing connection is dropped from both slots and the display is
					' refreshed at once.
					If State = "HELD" Or State = "RINGING" Then
						If m_XferConnId = ConnId Then m_XferConnId = ""
						If m_CurrConnId = ConnId Then m_CurrConnId = ""
						ShowConn()
						Exit Sub
					End If

					If State = "HELDXFER" Then
						m_XferConnId = Packet.Id
					ElseIf m_XferConnId = ConnId Then
						m_XferConnId = ""
					End If

					' Example on the prime side: A goes HELDXFER, giving xfer = A, and since xfer
					' equals ConnId, curr = A. Then B goes CONNECTED, and xfer A differs from B,
					' so curr stays A and the prime side keeps showing the held call.
					If m_Prime Then
						If ((State = "DISCONNECTED") And Len(m_CurrConnId) > 0) Then
							' Exit Select still reaches ShowConn below.
							Exit Select	'ignore disconnect events in treatment
						End If
						m_CurrConnId = CStr(IIf(Len(m_XferConnId) > 0 And m_XferConnId <> ConnId, m_CurrConnId, ConnId))
					Else
						' Example on the consult side: A goes HELDXFER, so curr = "". B goes
						' CONNECTED while xfer = A, so curr = B. Once no HELDXFER connection
						' exists, curr is empty again.
						m_CurrConnId = CStr(IIf(Len(m_XferConnId) > 0 And m_XferConnId <> ConnId, ConnId, ""))
					End If

				Case Else
					' Other events change nothing and skip the redraw.
					Exit Sub

			End Select

			ShowConn()

		End SyncLock

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.m_Device_DeviceEvent")
		Resume Next
	End Sub

	Private Sub calAction_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		On Error GoTo ErrorHandler

		ConnectionCommand(sender.tag)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.calAction_Click")
		Resume Next
	End Sub


	''' <summary>
	''' Takes a command such as "Hangup(ConnectionId=7)". The text before the first "(" picks the
	''' action (here "Hangup"), and the ConnectionId parameter picks the target.
	''' </summary>
	Public Sub ConnectionCommand(ByVal sCommand As String)
		On Error GoTo ErrorHandler
		Dim sConnectionId As String
		Dim sCommand2 As String = ""
		Dim sEvent As String
		Dim sXferConnId As String

		If Len(sCommand) = 0 Then Exit Sub
		If m_Device Is Nothing Then Exit Sub

		'parse the connectionid from the command
		sEvent = sCommand
		sConnectionId = GetParam(sCommand, "ConnectionId")
		' Keeps the value up to its first comma, so "7,x" becomes "7". The appended comma makes
		' InStr find the end when no comma is present.
		sConnectionId = Strings.Left(sConnectionId, InStr(sConnectionId & ",", ",") - 1)

		' test for makecall(consult or transfer or deflect
		If UCase(Strings.Left(sEvent, 16)) = "MAKECALL(CONSULT" Then
			sEvent = "Consult"
		End If
		If UCase(Strings.Left(sEvent, 17)) = "MAKECALL(TRANSFER" Then
			sEvent = "Transfer"
		End If
		If UCase(Strings.Left(sEvent, 16)) = "MAKECALL(DEFLECT" Then
			sEvent = "Deflect"
		End If

		sCommand2 = Mid(sEvent, InStr(sEvent & "(", "(") + 1)
		sCommand2 = Strings.Left(sCommand2, InStr(sCommand2 & ",", ",") - 1)

		'Strip off the extra UC for this
		sEvent = Strings.Left(sEvent, InStr(sEvent & "(", "(") - 1)

		' Used only by Complete, Cancel and Conference, where it is passed as the first argument.
		sXferConnId = GetParam(sCommand, "HeldConnectionId")


		' Matching is case-insensitive. Unmatched names do nothing.
		Select Case UCase(sEvent)
			Case "ANSWER"
				m_Device.Answer(sConnectionId)

			Case "HANGUP"
				m_Device.Hangup(sConnectionId)

			Case "HOLD"
				m_Device.Hold(sConnectionId)

			Case "UNHOLD"
				m_Device.Unhold(sConnectionId)

			Case "COMPLETE"
				m_Device.TransferComplete(sXferConnId, sConnectionId)

			Case "CANCEL"
				m_Device.TransferCancel(sXferConnId, sConnectionId)

			Case "CONFERENCE"
				m_Device.ConferenceComplete(sXferConnId, sConnectionId)

			Case Else
				sEvent = sEvent

		End Select

		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.ConnectionCommand")
		Resume Next
	End Sub

	Private Sub calContact_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		On Error GoTo ErrorHandler

		ConnectionCommand("Contact")

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.calContact_Click")
		Resume Next
	End Sub

	Private Sub conAction_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		On Error GoTo ErrorHandler

		' The control named conActionCall only refreshes the display. Other controls send their
		' Tag as a command.
		Select Case UCase(sender.name)
			Case "CONACTIONCALL"
				ShowConn()
				Exit Sub
			Case Else
				ConnectionCommand(sender.tag)
		End Select
		Exit Sub

ErrorHandler:
		Common.DealError(Err.Description & " @ CallDual.conAction_Click")
		Resume Next
	End Sub

	Public Sub Translate()
		On Error GoTo ErrorHandler

		UCClientUI.Translate(Me)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.Translate")
		Resume Next

	End Sub

	Private Sub CallDual_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
		On Error GoTo ErrorHandler

		' Splits the width into two halves with a gap. A width of 200 gives calBack1 a width of
		' 99, and calBack2 a width of 99 starting at 101.
		calBack1.Width = Me.Width / 2 - 1

		calBack2.Width = calBack1.Width
		calBack2.Left = Me.Width - calBack2.Width

		Caption.Left = Back.Width / 2 - Caption.Width / 2
		' On the prime side the icon sits left of the centred caption, on the other side to its
		' right.
		Pic.Left = IIf(m_Prime, Caption.Left - Pic.Width, Caption.Right)

		Back.Invalidate()
		CallPanel1.Invalidate()

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.Resize")
		Resume Next
	End Sub

	''' <summary>
	''' Acts on the shown connection through gDevice. The consult side cancels only while a
	''' held-for-transfer connection is known.
	''' </summary>
	Private Sub calAction1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles calAction1.Click
		On Error GoTo ErrorHandler

		If Len(m_CurrConnId) = 0 Then Exit Sub
		If m_Prime Then
			gDevice.Hangup(m_CurrConnId)
		Else
			If Len(m_XferConnId) > 0 Then gDevice.TransferCancel(m_XferConnId, m_CurrConnId)
		End If

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.calAction1_Click")
		Resume Next
	End Sub

	''' <summary>
	''' The prime side holds the shown call. The consult side completes the transfer from the held
	''' connection to the shown one.
	''' </summary>
	Private Sub calAction2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles calAction2.Click
		On Error GoTo ErrorHandler

		If Len(m_CurrConnId) = 0 Then Exit Sub
		If m_Prime Then
			gDevice.Hold(m_CurrConnId)
		Else
			If Len(m_XferConnId) > 0 Then gDevice.TransferComplete(m_XferConnId, m_CurrConnId)
		End If

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.calAction2_Click")
		Resume Next
	End Sub

	Private Sub CallItem1_ConnectionClick(ByVal sConnectionId As String, ByVal xConnection As dbPacket) Handles CallItem1.ConnectionClick
		On Error GoTo ErrorHandler

		RaiseEvent ConnectionClick(sConnectionId, xConnection)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.CallItem1_ConnectionClick")
		Resume Next
	End Sub

	''' <summary>
	''' Raises only on a change, so repeated ShowConn calls with the same state stay silent.
	''' </summary>
	Public Sub RaiseActivate(ByVal bActive As Boolean)
		On Error GoTo ErrorHandler

		If m_Activated = bActive Then Exit Sub
		m_Activated = bActive
		RaiseEvent Activate(m_Activated)

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.RaiseActivate")
		Resume Next
	End Sub

	''' <summary>
	''' Raises on a Nothing-to-packet or packet-to-Nothing change, or when the XML differs. For
	''' example, the same contact redrawn twice raises once.
	''' </summary>
	Public Sub RaiseContact(ByVal xContact As dbPacket)
		On Error GoTo ErrorHandler

		If m_LastContact Is Nothing And Not xContact Is Nothing Then
			RaiseEvent ContactChange(xContact)
		ElseIf Not m_LastContact Is Nothing And xContact Is Nothing Then
			RaiseEvent ContactChange(xContact)
		Else
			' When both are Nothing there is nothing to report, and the method returns before
			' storing.
			If m_LastContact Is Nothing Then Exit Sub
			If xContact.OuterXml <> m_LastContact.OuterXml Then
				RaiseEvent ContactChange(xContact)
			End If
		End If

		m_LastContact = xContact

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.RaiseContact")
		Resume Next
	End Sub

	Public ReadOnly Property Activated() As Boolean
		Get
			Return m_Activated
		End Get
	End Property

	''' <summary>
	''' These properties forward to CallItem1, so they reflect whatever it last drew.
	''' </summary>
	Public ReadOnly Property CurrentConnection() As dbPacket
		Get
			Return CallItem1.Connection
		End Get
	End Property

	Public ReadOnly Property CurrentContact() As dbPacket
		Get
			Return CallItem1.Contact
		End Get
	End Property

	Public ReadOnly Property CurrentLocal() As dbPacket
		Get
			Return CallItem1.Local
		End Get
	End Property

	Public ReadOnly Property CallId() As String
		Get
			Return CallItem1.CallId
		End Get
	End Property

	Public ReadOnly Property Packet() As dbPacket
		Get
			Return CallItem1.Packet
		End Get
	End Property

	Private Sub calBack_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Back.Paint, calBack1.Paint, calBack2.Paint, CallPanel1.Paint
		On Error GoTo ErrorHandler

		With e.Graphics
			' The rectangle is one pixel smaller than the control so the border falls inside the
			' paintable area.
			.DrawRectangle(IIf(sender Is m_MouseOver, Pens.CornflowerBlue, Pens.LightBlue), New Rectangle(0, 0, sender.Width - 1, sender.Height - 1))
		End With

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.calBack_Paint")
		Resume Next
	End Sub

	Private Sub Back_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles calAction1.MouseEnter, calAction2.MouseEnter
		On Error GoTo ErrorHandler

		' The button's parent panel becomes the hovered one. Clearing its image and invalidating
		' lets the paint handler show the darker border.
		m_MouseOver = sender.parent
		sender.parent.BackgroundImage = Nothing
		sender.parent.Invalidate()

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.Back_MouseEnter")
		Resume Next
	End Sub

	Private Sub Back_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles calAction1.MouseLeave, calAction2.MouseLeave
		On Error GoTo ErrorHandler

		m_MouseOver = Nothing
		' Restores the panel's normal image. With m_MouseOver cleared, the light border returns.
		sender.parent.BackgroundImage = My.Resources.PresenceOps
		sender.parent.Invalidate()

		Exit Sub
ErrorHandler:
		Common.DealError(Err.Description & "  @  CallDual.Back_MouseLeave")
		Resume Next
	End Sub

	''' <summary>
	''' Lock object for m_Device_DeviceEvent, one per control.
	''' </summary>
	Private mrEvent As New Object
End Class
