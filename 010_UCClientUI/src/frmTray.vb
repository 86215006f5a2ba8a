''' <summary>The tray as a small window, for a desktop without a notification area (-NoTray): the
''' program's name and state, and the tray menu on a click.</summary>
Public Class frmTray
    Inherits Form

    Private ReadOnly lblState As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(22, 0, 0, 0)}
    Private ReadOnly picState As New PictureBox With {.Location = New Point(3, 8), .Size = New Size(16, 16)}
    Private m_TrayMenu As TrayMenu

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(200, 32)
        TopMost = True
        Controls.Add(picState)
        Controls.Add(lblState)
        AddHandler lblState.MouseUp, AddressOf State_MouseUp
        AddHandler picState.MouseUp, AddressOf State_MouseUp
    End Sub

    Public Sub Initialize(ByVal sCaption As String, ByVal oTrayMenu As TrayMenu)
        m_TrayMenu = oTrayMenu
        Text = sCaption
        Dim oArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        Location = New Point(oArea.Right - Width - 10, oArea.Bottom - Height - 10)
        Show()
    End Sub

    ''' <summary>Shows the state as the tray icon would: its picture and its name.</summary>
    Public Sub ShowState(ByVal sState As String)
        lblState.Text = UCClientUi.QT(Proper(sState, False))
        If m_TrayMenu IsNot Nothing AndAlso m_TrayMenu.TrayIcon.Icon IsNot Nothing Then picState.Image = m_TrayMenu.TrayIcon.Icon.ToBitmap()
    End Sub

    Private Sub State_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If m_TrayMenu IsNot Nothing Then m_TrayMenu.mnuTray.Show(Me, e.Location)
    End Sub
End Class
