Imports UCClient.Interfaces

''' <summary>Message threads, newest first, and the messages of the thread selected. A thread opened
''' (double-click or Enter) comes out as DoAction("Open", its latest message).</summary>
Public Class MessageHistory
    Inherits UserControl

    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    Private WithEvents m_Device As IDevice
    Private WithEvents lvThreads As New ListView With {.Dock = DockStyle.Top, .Height = 200, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
    Private ReadOnly txtMessages As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}

    Public Sub New()
        For Each sColumn As String In New String() {"From", "Message", "Sent"}
            lvThreads.Columns.Add(sColumn, If(sColumn = "Message", 260, 120))
        Next
        Controls.Add(txtMessages)
        Controls.Add(New Splitter With {.Dock = DockStyle.Top})
        Controls.Add(lvThreads)
        AddHandler lvThreads.DoubleClick, Sub() OpenThread()
        AddHandler lvThreads.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then OpenThread()
    End Sub

    Public Sub Initialize(ByVal oDevice As IDevice)
        m_Device = oDevice
        ShowThreads()
    End Sub

    Private Sub ShowThreads()
        On Error GoTo Error_Handler
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ShowThreads))
            Exit Sub
        End If
        Dim Result As dbResult = CType(m_Device, IDeviceMessaging).GetThreads(Nothing, -50)
        lvThreads.BeginUpdate()
        lvThreads.Items.Clear()
        txtMessages.Clear()
        For Each xMessage As dbPacket In Result.Entities
            Dim oItem As New ListViewItem(New String() {xMessage.Value("CreateUser\Name", xMessage.Value("ReplyName")), xMessage.Value("Body"), NiceDateTime(xMessage.Value("Sent"))}) With {.Tag = xMessage}
            If IsTrue(xMessage.Value("Unread")) Then oItem.Font = New Font(lvThreads.Font, FontStyle.Bold)
            lvThreads.Items.Add(oItem)
        Next
        lvThreads.EndUpdate()
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  MessageHistory.ShowThreads")
        Resume Next
    End Sub

    Private Sub lvThreads_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvThreads.SelectedIndexChanged
        On Error GoTo Error_Handler
        txtMessages.Clear()
        If lvThreads.SelectedItems.Count = 0 Then Exit Sub
        Dim xThread As dbPacket = lvThreads.SelectedItems(0).Tag
        Dim Result As dbResult = CType(m_Device, IDeviceMessaging).GetMessages(New dbFilter("ThreadMessageId", xThread.Value("ThreadMessageId")), 50)
        For Each xMessage As dbPacket In Result.Entities
            txtMessages.AppendText(NiceDateTime(xMessage.Value("Sent")) & "  " & xMessage.Value("CreateUser\Name", xMessage.Value("ReplyName")) & ": " & xMessage.Value("Body") & vbCrLf)
        Next
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  MessageHistory.SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub OpenThread()
        If lvThreads.SelectedItems.Count = 0 Then Exit Sub
        RaiseEvent DoAction("Open", lvThreads.SelectedItems(0).Tag)
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal xPacket As dbPacket) Handles m_Device.DeviceEvent
        Select Case UCase(xPacket.Value("Event"))
            Case "MESSAGEUPDATE", "MESSAGEREMOVE"
                ShowThreads()
        End Select
    End Sub

    Private Sub MessageHistory_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        m_Device = Nothing
    End Sub
End Class
