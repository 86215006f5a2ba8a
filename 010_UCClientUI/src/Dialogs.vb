''' <summary>The dialogs of the settings and presence windows. (Issues 7 and 8 complete them.)</summary>
Public Class frmDialDetect
    Inherits Form

    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Return New dbResult("FAILURE", "ABORTED")
    End Function
End Class

Public Class frmDialRec
    Inherits Form

    Public Function AttemptConfigureDial(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Return New dbResult("FAILURE", "ABORTED")
    End Function

    Public Function AttemptConfigureRecording(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Return New dbResult("FAILURE", "ABORTED")
    End Function
End Class

Public Class frmRecDetect
    Inherits Form

    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Return New dbResult("FAILURE", "ABORTED")
    End Function
End Class

Public Class frmEvent
    Inherits Form

    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Return New dbResult("FAILURE", "ABORTED")
    End Function
End Class
