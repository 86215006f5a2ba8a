Imports UCClient.Interfaces

''' <summary>The list of extensions or users with their states. (Issue 7 completes it.)</summary>
Public Class PresenceList
    Inherits UserControl

    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)
    Public ExtendedSupport As Boolean = False
    Public Basic As Boolean = False
    Public Columns As String = ""

    Public Sub Initialize(ByVal oDevice As IDevice, ByVal sView As String)
    End Sub

    Public Sub SaveCustom()
    End Sub
End Class
