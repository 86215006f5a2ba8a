''' <summary>A panel with a heading that expands and collapses: collapsed, the panel shrinks to its heading.
''' (Issue 8 completes SetConfigControl.)</summary>
Public Class ctlConfigPanel
    Inherits Panel

    Public Event ExpandCollapse()

    Private WithEvents lnkTitle As New LinkLabel With {.Location = New Point(4, 4), .AutoSize = True, .LinkBehavior = LinkBehavior.HoverUnderline}
    Private m_Expanded As Boolean = True
    Private m_Title As String = ""
    Private m_FullHeight As Integer

    Public ReadOnly Property Expanded As Boolean
        Get
            Return m_Expanded
        End Get
    End Property

    ''' <summary>Puts the heading on the panel, expanded or collapsed.</summary>
    Public Sub Initialize(ByVal sTitle As String, ByVal bExpanded As Boolean)
        m_Title = QT(sTitle)
        m_FullHeight = Height
        If Not Controls.Contains(lnkTitle) Then Controls.Add(lnkTitle)
        SetExpanded(bExpanded)
    End Sub

    Public Sub Expand()
        SetExpanded(True)
    End Sub

    Private Sub SetExpanded(ByVal bExpanded As Boolean)
        On Error GoTo Error_Handler
        m_Expanded = bExpanded
        lnkTitle.Text = If(bExpanded, "- ", "+ ") & m_Title
        Height = If(bExpanded, m_FullHeight, lnkTitle.Bottom + 4)
        RaiseEvent ExpandCollapse()
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  ctlConfigPanel.SetExpanded")
        Resume Next
    End Sub

    Private Sub lnkTitle_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkTitle.LinkClicked
        SetExpanded(Not m_Expanded)
    End Sub

    Public Sub SetConfigControl(ByVal sTitle As String, ByVal oControl As Control, ByVal xData As dbPacket)
    End Sub
End Class
