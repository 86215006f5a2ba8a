''' <summary>A panel under a heading that expands and collapses when the heading is clicked. An
''' add-in's page stands in it as its last control (SetConfigControl; frmConfig.GetCrmConfig reads
''' it there).</summary>
Public Class ctlConfigPanel
    Inherits Panel

    Public Event ExpandCollapse()

    Private m_Title As String = ""
    Private m_Expanded As Boolean = True
    Private m_FullHeight As Integer = 0
    Private ReadOnly lblTitle As New Label With {.Location = New Point(0, 0), .Height = 24, .TextAlign = ContentAlignment.MiddleLeft, .BackColor = SystemColors.ControlLight, .Cursor = Cursors.Hand}

    Public Sub New()
        lblTitle.Width = Width
        lblTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTitle.Font = New Font(lblTitle.Font, FontStyle.Bold)
        Controls.Add(lblTitle)
        AddHandler lblTitle.Click, Sub() SetExpanded(Not m_Expanded)
    End Sub

    Public ReadOnly Property Expanded As Boolean
        Get
            Return m_Expanded
        End Get
    End Property

    Public Sub Initialize(ByVal sTitle As String, ByVal bExpanded As Boolean)
        m_Title = QT(sTitle)
        If m_FullHeight = 0 Then m_FullHeight = Height
        SetExpanded(bExpanded)
    End Sub

    Public Sub Expand()
        SetExpanded(True)
    End Sub

    ''' <summary>Shows the control under the heading and hands it its settings (its SetValues).</summary>
    Public Sub SetConfigControl(ByVal sTitle As String, ByVal oControl As Control, ByVal xData As dbPacket)
        On Error GoTo sub_error
        oControl.Location = New Point(0, lblTitle.Height)
        oControl.Width = Width
        oControl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(oControl)
        CObj(oControl).SetValues(xData)
        Initialize(sTitle, True)
        Exit Sub
sub_error:
        DealError(Err.Description & " @ ctlConfigPanel.SetConfigControl")
        Resume Next
    End Sub

    ''' <summary>Expanded, the panel has its first height or reaches below its lowest control; collapsed,
    ''' only the heading shows.</summary>
    Private Sub SetExpanded(ByVal bExpanded As Boolean)
        m_Expanded = bExpanded
        lblTitle.Text = IIf(bExpanded, "- ", "+ ") & m_Title
        Dim iBottom As Integer = lblTitle.Height
        If bExpanded Then
            iBottom = Math.Max(iBottom, m_FullHeight)
            For Each oControl As Control In Controls
                iBottom = Math.Max(iBottom, oControl.Bottom + 4)
            Next
        End If
        Height = iBottom
        RaiseEvent ExpandCollapse()
    End Sub
End Class
