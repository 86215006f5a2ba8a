''' <summary>A preview of a call or a message beside the tray: who and what, with the call's
''' actions as buttons (they go to the tray menu) or, for a message, a click that opens it.</summary>
Public Class frmPreview
    Inherits Form

    Public SupportDtmf As Boolean = False
    Public CallHash As String = ""
    Public oTrayMenu As TrayMenu = Nothing

    Private ReadOnly lblTitle As New Label With {.Dock = DockStyle.Top, .Height = 20, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Private ReadOnly lblText As New Label With {.Dock = DockStyle.Top, .Height = 36}
    Private ReadOnly pnlActions As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 30}
    Private m_Packet As dbPacket
    Private m_EntityType As String = ""
    Private m_Closing As Boolean

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(260, 90)
        Controls.Add(pnlActions)
        Controls.Add(lblText)
        Controls.Add(lblTitle)
        AddHandler lblText.Click, AddressOf Message_Click
        AddHandler lblTitle.Click, AddressOf Message_Click
    End Sub

    Public Sub Initialize(ByVal oLocation As Point)
        Location = oLocation
        Show()
    End Sub

    ''' <summary>Shows the call (CONNECTION) or message (MESSAGE) of the packet.</summary>
    Public Sub Render(ByVal sEntityType As String, ByVal Packet As dbPacket)
        m_EntityType = UCase(sEntityType)
        m_Packet = Packet
        pnlActions.Controls.Clear()
        If m_EntityType = "MESSAGE" Then
            Text = UCClientUi.QT("Message")
            lblTitle.Text = CStr(Packet.Value("CreateUser\Name", Packet.Value("ReplyName")))
            lblText.Text = CStr(Packet.Value("Body"))
            Return
        End If
        Dim sParty As String = If(CallItem.IsOutbound(Packet), "CalledContact", "CallerContact")
        Text = UCClientUi.QT(Proper(CStr(Packet.Value("State")), False))
        lblTitle.Text = CStr(Packet.Value("Call\" & sParty & "\Name", Packet.Value("Call\" & sParty & "\DisplayTel")))
        lblText.Text = CStr(Packet.Value("Call\" & sParty & "\DisplayTel", Packet.Value("Call\" & sParty & "\Tel")))
        For Each xAction As dbPacket In Packet.SubPacket("Actions").SubPackets("Action")
            If Not SupportDtmf AndAlso UCase(CStr(xAction.Value("Action"))).StartsWith("SENDDIGITS") Then Continue For
            Dim btnAction As New Button With {.Text = UCClientUi.QT(CStr(xAction.Value("Text"))), .Tag = xAction.Value("Action"), .AutoSize = True}
            AddHandler btnAction.Click, Sub(s, e) If oTrayMenu IsNot Nothing Then oTrayMenu.RaiseAction(CStr(CType(s, Button).Tag), m_Packet)
            pnlActions.Controls.Add(btnAction)
        Next
    End Sub

    Private Sub Message_Click(ByVal sender As Object, ByVal e As EventArgs)
        If m_EntityType <> "MESSAGE" OrElse oTrayMenu Is Nothing Then Return
        oTrayMenu.RaiseAction("NewMessage", m_Packet)
        ForceClose()
    End Sub

    ''' <summary>Closes the preview for good.</summary>
    Public Sub ForceClose()
        m_Closing = True
        Close()
    End Sub
End Class
