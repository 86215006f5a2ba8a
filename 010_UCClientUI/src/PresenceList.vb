Imports UCClient.Interfaces

''' <summary>The list of extensions or users with their live states: a PresenceView2 whose actions
''' come out as DoAction. The view (extensions, users or operator tiles) is chosen from the list's
''' menu and kept as User\Presence\View, which "LAST" stands for.</summary>
Public Class PresenceList
    Inherits UserControl

    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)
    Public ExtendedSupport As Boolean = False
    Public Basic As Boolean = False
    Public Columns As String = ""

    Private WithEvents m_View As New PresenceView2 With {.Dock = DockStyle.Fill, .ShowActions = True}
    Private m_Device As IDevice
    Private m_sView As String = "EXTENSION"

    ''' <summary>Shows the view: EXTENSION, USER, OPERATOR (extensions as tiles) or LAST.</summary>
    Public Sub Initialize(ByVal oDevice As IDevice, ByVal sView As String)
        On Error GoTo Error_Handler
        m_Device = oDevice
        If UCase(sView) = "LAST" Then sView = Common.GetSetting("User\Presence\View", "EXTENSION")
        m_sView = UCase(sView)
        If Not Controls.Contains(m_View) Then
            Controls.Add(m_View)
            m_View.ListView.FullRowSelect = True
            Dim mnuView As New ToolStripMenuItem(QT("&View"))
            For Each sItem As String In New String() {"EXTENSION", "USER", "OPERATOR"}
                If Basic And sItem = "OPERATOR" Then Continue For
                mnuView.DropDownItems.Add(QT(Proper(sItem, False)), Nothing, AddressOf mnuView_Click).Tag = sItem
            Next
            m_View.tsMenu.DropDownItems.Add(mnuView)
        End If
        m_View.ExtendedSupport = ExtendedSupport
        m_View.ListView.Items.Clear()
        If m_sView <> "OPERATOR" Then m_View.ChangeView(View.Details)
        m_View.Initialize(oDevice, If(m_sView = "OPERATOR", "EXTENSION", m_sView), Nothing, If(m_sView = "OPERATOR", "OPERATOR", "STATE"))
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  PresenceList.Initialize")
        Resume Next
    End Sub

    ''' <summary>Keeps the view shown as the one "LAST" opens.</summary>
    Public Sub SaveCustom()
        Common.SaveSetting("User\Presence\View", m_sView)
    End Sub

    Private Sub mnuView_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error GoTo Error_Handler
        Initialize(m_Device, CStr(CType(sender, ToolStripItem).Tag))
        SaveCustom()
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  PresenceList.mnuView_Click")
        Resume Next
    End Sub

    Private Sub m_View_DoAction(ByVal sAction As String, ByVal xValues As dbPacket) Handles m_View.DoAction
        RaiseEvent DoAction(sAction, xValues)
    End Sub
End Class
