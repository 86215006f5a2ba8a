Imports UCClient.Interfaces

''' <summary>A chat thread. (Issue 7 completes it.)</summary>
Public Class Chat
    Inherits UserControl

    Public Structure MessageDestination
        Public Address As String
        Public Name As String
    End Structure

    Public Event DestinationChanged(ByVal sDestination As String, ByVal Destinations() As MessageDestination)
    Public Event EscapePressed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event MessageReceived(ByVal sId As String, ByVal xMessage As dbPacket)
    Public SendOnCtrlEnter As Boolean = True

    Public Sub Initialize(ByVal oDevice As IDevice, ByVal xMessage As dbPacket)
    End Sub
End Class
