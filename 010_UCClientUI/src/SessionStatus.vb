Imports UCClient.Interfaces

''' <summary>The user's own status: who is logged in on which extension, the telephone's state and
''' the availability, kept up to date from the device's events.</summary>
Public Class SessionStatus
    Inherits UserControl

    Protected WithEvents m_Device As IDevice
    Private ReadOnly picState As New PictureBox With {.Location = New Point(8, 8), .Size = New Size(32, 32), .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Transparent}
    Private ReadOnly lblName As New Label With {.Name = "lblName", .Location = New Point(46, 6), .AutoSize = True, .BackColor = Color.Transparent}
    Private ReadOnly lblState As New Label With {.Name = "lblState", .Location = New Point(46, 26), .AutoSize = True, .BackColor = Color.Transparent}

    Public Sub New()
        Controls.Add(picState)
        Controls.Add(lblName)
        Controls.Add(lblState)
    End Sub

    Public Sub Initialize(ByVal oDevice As IDevice)
        m_Device = oDevice
        Redraw()
    End Sub

    Private Sub Redraw()
        On Error GoTo Error_Handler
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf Redraw))
            Exit Sub
        End If
        If m_Device Is Nothing Then Exit Sub
        lblName.Font = New Font(Font, FontStyle.Bold)
        lblName.Text = CStr(m_Device.GetProperty("DisplayName"))
        Dim sUserState As String = CStr(m_Device.GetProperty("UserState"))
        lblState.Text = QT(Proper(sUserState, False)) & "  -  " & QT(Proper(m_Device.State, False))
        picState.Image = EntityPicture("Profile", sUserState, 32)
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  SessionStatus.Redraw")
        Resume Next
    End Sub

    Private Sub SessionStatus_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        m_Device = Nothing
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal xPacket As dbPacket) Handles m_Device.DeviceEvent
        Select Case UCase(xPacket.Value("Event"))
            Case "STATEUPDATE", "ACCOUNTUPDATE", "READY"
                Redraw()
        End Select
    End Sub
End Class
