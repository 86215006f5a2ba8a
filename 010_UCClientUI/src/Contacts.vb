Imports UCClient.Interfaces

''' <summary>Address book search results. (Issue 7 completes it.)</summary>
Public Class Contacts
    Inherits UserControl

    Public ShowAdd As Boolean = True

    Public Sub Initialize(ByVal oDevice As IDevice, ByVal oFilter As dbPacket)
    End Sub
End Class
