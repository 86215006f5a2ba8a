''' <summary>The dialogs of the settings and presence windows. (Issues 7 and 8 complete them.)</summary>
Public Class frmEdit
    Inherits Form

    Public Sub ShowExtensionDialog(ByVal xPacket As dbPacket)
    End Sub

    Public Function ShowPVPageDialog(ByVal xPacket As dbPacket) As dbPacket
        Return xPacket
    End Function
End Class
