Imports UCClient.Interfaces

''' <summary>The device's completed calls. (Issue 7 completes it.)</summary>
Public Class CallHistory
    Inherits UserControl

    Public ReadOnly Navigation As New Panel With {.Dock = DockStyle.Bottom, .Height = 26}
    Public Property Filter As dbFilter = New dbFilter()

    Public Sub Initialize(ByVal oDevice As IDeviceTelephony)
    End Sub

    Public Sub Initialize(ByVal sType As String, ByVal oFilter As dbFilter)
    End Sub
End Class
