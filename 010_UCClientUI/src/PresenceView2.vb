' Declares a presence user control's menu controls and device references, all WithEvents so
' Handles clauses in this partial class can bind to their events.
Imports UCClient.Interfaces
Imports UCClient.Entities
Imports System.Runtime

Partial Public Class PresenceView2
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Public, so code outside the control can reach these menu controls directly.
    ''' </summary>
    Public WithEvents tsMenu As System.Windows.Forms.ToolStripDropDownButton
    Public WithEvents mnuHistory As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuSendMsg As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents m_Device As UCClient.Interfaces.IDevicePeers
    Private WithEvents m_Devices As UCClient.Entities


End Class
