''' <summary>Adds an application whose window pauses the recording: the rule is made as frmDialRec
''' makes it; the result holds it under Add.</summary>
Public Class frmRecDetect
    Inherits frmDialRec

    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Dim oResult As dbResult = AttemptConfigureRecording(IIf(Len(sTitle) > 0, sTitle, QT("Add")), New dbPacket("Application"))
        If Not oResult.Success Then Return oResult
        oResult.Packet.Value("Result") = ""
        Dim xDetected As New dbPacket("Detected")
        xDetected.SubPacket("Add\Application1", True) = oResult.Packet
        Return New dbResult("SUCCESS", xDetected)
    End Function
End Class
