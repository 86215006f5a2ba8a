Imports UCClient.Interfaces

''' <summary>A chat thread: its messages, the destination (the other side of the message it opens
''' with, or typed in) and a box whose text is sent with Enter (Ctrl+Enter when SendOnCtrlEnter).
''' The thread stays in m_ActiveThreads (by its last 36 characters, as the tray looks it up) while the
''' chat is open, so the tray opens no other chat for it; Esc comes out as EscapePressed. A message of
''' the other side's that it shows unread, or that arrives, comes out as MessageReceived.</summary>
Public Class Chat
    Inherits UserControl

    Public Structure MessageDestination
        Public Address As String
        Public Name As String
    End Structure

    Public Event DestinationChanged(ByVal sDestination As String, ByVal Destinations() As MessageDestination)
    Public Event EscapePressed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event MessageReceived(ByVal sId As String, ByVal xMessage As dbPacket)
    Public SendOnCtrlEnter As Boolean = True

    Private WithEvents m_Device As IDevice
    Private WithEvents txtTo As New TextBox With {.Dock = DockStyle.Top}
    Private WithEvents txtHistory As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private WithEvents txtMessage As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True}
    Private WithEvents btnSend As New Button With {.Dock = DockStyle.Right, .Width = 70}
    Private m_ThreadId As String = ""
    Private ReadOnly m_SendLock As New Object
    Private m_PendingId As String = ""
    Private m_Name As String = ""

    Public Sub New()
        Dim pnlSend As New Panel With {.Dock = DockStyle.Bottom, .Height = 60}
        pnlSend.Controls.Add(txtMessage)
        pnlSend.Controls.Add(btnSend)
        Controls.Add(txtHistory)
        Controls.Add(pnlSend)
        Controls.Add(txtTo)
    End Sub

    ''' <summary>Opens the thread of the message (or a new one to its CreateUser\ShortName).</summary>
    Public Sub Initialize(ByVal oDevice As IDevice, ByVal xMessage As dbPacket)
        On Error GoTo Error_Handler
        m_Device = oDevice
        btnSend.Text = QT("&Send")
        m_Name = xMessage.Value("CreateUser\Name", xMessage.Value("ReplyName", xMessage.Value("Name")))
        txtTo.Text = xMessage.Value("CreateUser\ShortName", xMessage.Value("ReplyAddress"))
        SetThread(xMessage.Value("ThreadMessageId"))
        If m_ThreadId <> "" Then
            For Each xOld As dbPacket In CType(m_Device, IDeviceMessaging).GetMessages(New dbFilter("ThreadMessageId", m_ThreadId), 50).Entities
                ShowMessage(xOld)
                If IsTrue(xOld.Value("Unread")) AndAlso String.Compare(xOld.Value("CreateUser\ShortName", xOld.Value("ReplyAddress")), Trim(txtTo.Text), True) = 0 Then RaiseEvent MessageReceived(xOld.Id, xOld)
            Next
        ElseIf xMessage.HasValue("Body") Then
            ShowMessage(xMessage)
        End If
        txtMessage.Select()
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  Chat.Initialize")
        Resume Next
    End Sub

    Private Sub SetThread(ByVal sThreadId As String)
        If sThreadId = "" Or m_ThreadId <> "" Then Exit Sub
        m_ThreadId = sThreadId
        If InStr(m_ActiveThreads, "," & Strings.Right(m_ThreadId, 36) & ",", CompareMethod.Text) = 0 Then m_ActiveThreads &= Strings.Right(m_ThreadId, 36) & ","
    End Sub

    Private Sub ShowMessage(ByVal xMessage As dbPacket)
        txtHistory.AppendText(xMessage.Value("CreateUser\Name", xMessage.Value("ReplyName")) & ": " & xMessage.Value("Body") & vbCrLf)
    End Sub

    Private Sub Send()
        On Error GoTo Error_Handler
        If Trim(txtMessage.Text) = "" Then Exit Sub
        Dim xMessage As New dbPacket("Message")
        xMessage.Value("Text") = txtMessage.Text
        xMessage.Value("ThreadMessageId") = m_ThreadId
        Dim Result As dbResult
        SyncLock m_SendLock
            Result = CType(m_Device, IDeviceMessaging).SendMessage(Trim(txtTo.Text), xMessage)
            If Result.Pending Then m_PendingId = Result.Value("PendingId")
        End SyncLock
        If Result.Success Or Result.Pending Then
            txtHistory.AppendText(QT("Me") & ": " & txtMessage.Text & vbCrLf)
            txtMessage.Clear()
        Else
            txtHistory.AppendText(QT("Not sent: <1>", False, Result.ErrorCode & " " & Result.ErrorText) & vbCrLf)
        End If
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  Chat.Send")
        Resume Next
    End Sub

    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        Send()
    End Sub

    Private Sub Chat_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtMessage.KeyDown, txtTo.KeyDown, txtHistory.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            RaiseEvent EscapePressed(Me, EventArgs.Empty)
        ElseIf e.KeyCode = Keys.Enter And sender Is txtMessage And e.Control = SendOnCtrlEnter And Not e.Shift Then
            e.SuppressKeyPress = True
            Send()
        End If
    End Sub

    Private Sub txtTo_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtTo.TextChanged
        Dim oDestination As New MessageDestination With {.Address = Trim(txtTo.Text), .Name = m_Name}
        RaiseEvent DestinationChanged(If(m_Name = "", oDestination.Address, m_Name & " (" & oDestination.Address & ")"), New MessageDestination() {oDestination})
    End Sub

    ''' <summary>A new thread's id is the id of its first message, which the server's answer gives.
    ''' The server's answer can come before Send has kept its PendingId: the lock makes it wait.</summary>
    Private Sub m_Device_PendingEvent(ByVal Result As dbResult) Handles m_Device.PendingEvent
        SyncLock m_SendLock
            If m_PendingId <> "" And Result.Value("PendingId") = m_PendingId Then SetThread(Result.Value("Id"))
        End SyncLock
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal xPacket As dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo Error_Handler
        If UCase(xPacket.Value("Event")) <> "MESSAGEUPDATE" Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(Of dbPacket)(AddressOf m_Device_DeviceEvent), xPacket)
            Exit Sub
        End If
        If m_ThreadId = "" Then
            If String.Compare(xPacket.Value("CreateUser\ShortName", xPacket.Value("ReplyAddress")), Trim(txtTo.Text), True) <> 0 Then Exit Sub
            SetThread(xPacket.Value("ThreadMessageId"))
        ElseIf xPacket.Value("ThreadMessageId") <> m_ThreadId Then
            Exit Sub
        End If
        ShowMessage(xPacket)
        RaiseEvent MessageReceived(xPacket.Id, xPacket)
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  Chat.DeviceEvent")
        Resume Next
    End Sub

    Private Sub Chat_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        m_Device = Nothing
        If m_ThreadId <> "" Then m_ActiveThreads = Replace(m_ActiveThreads, "," & Strings.Right(m_ThreadId, 36) & ",", ",")
    End Sub
End Class
