Imports UCClient.Interfaces

''' <summary>The user's own status. (Issue 7 completes it.)</summary>
Public Class SessionStatus
    Inherits UserControl

    Protected m_Device As IDevice

    Public Sub Initialize(ByVal oDevice As IDevice)
        m_Device = oDevice
    End Sub
End Class
