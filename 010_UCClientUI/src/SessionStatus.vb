Imports UCClient.Interfaces

''' <summary>The user's own status: the device's name, the user's availability and the phone's
''' state, drawn again whenever the device reports a change.</summary>
Public Class SessionStatus
    Inherits UserControl

    Protected WithEvents m_Device As IDevice

    Private ReadOnly lblName As New Label With {.Name = "lblName", .Location = New Point(6, 6), .AutoSize = True, .BackColor = Color.Transparent, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Private ReadOnly lblState As New Label With {.Name = "lblState", .Location = New Point(6, 26), .AutoSize = True, .BackColor = Color.Transparent}

    Private Delegate Sub Delegate_Redraw()

    Public Sub New()
        Controls.AddRange(New Control() {lblName, lblState})
    End Sub

    Public Sub Initialize(ByVal oDevice As IDevice)
        On Error GoTo ErrorHandler

        m_Device = oDevice
        Redraw()

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  SessionStatus.Initialize")
        Resume Next
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo ErrorHandler

        Select Case UCase(Packet.Value("Event"))
            Case "STATEUPDATE", "ACCOUNTUPDATE", "READY"
                Redraw()
        End Select

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  SessionStatus.m_Device_DeviceEvent")
        Resume Next
    End Sub

    Private Sub Redraw()
        On Error GoTo ErrorHandler
        If InvokeRequired Then
            BeginInvoke(New Delegate_Redraw(AddressOf Redraw))
            Exit Sub
        End If
        If m_Device Is Nothing Then Exit Sub

        lblName.Text = m_Device.GetProperty("DisplayName")
        lblState.Text = QT(Proper(m_Device.GetProperty("UserState"), False)) & "  -  " & QT(Proper(m_Device.State, False))

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  SessionStatus.Redraw")
        Resume Next
    End Sub
End Class
