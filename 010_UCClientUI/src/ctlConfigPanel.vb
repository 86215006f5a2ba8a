''' <summary>A panel with a heading that expands and collapses. (Issue 8 completes it.)</summary>
Public Class ctlConfigPanel
    Inherits Panel

    Public Event ExpandCollapse()
    Public ReadOnly Property Expanded As Boolean = False

    Public Sub Initialize(ByVal sTitle As String, ByVal bExpanded As Boolean)
    End Sub

    Public Sub Expand()
    End Sub

    Public Sub SetConfigControl(ByVal sTitle As String, ByVal oControl As Control, ByVal xData As dbPacket)
    End Sub
End Class
