Imports UCClient.Interfaces

''' <summary>Message threads. (Issue 7 completes it.)</summary>
Public Class MessageHistory
    Inherits UserControl

    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    Public Sub Initialize(ByVal oDevice As IDevice)
    End Sub
End Class
