''' <summary>Adds a text box of an application to dial from: the rule is made as frmDialRec makes
''' it; the result holds it under Add and turns dialing from applications on (Modify).</summary>
Public Class frmDialDetect
    Inherits frmDialRec

    Public Function AttemptConfigure(ByVal sTitle As String, ByVal xConfig As dbPacket) As dbResult
        Dim oResult As dbResult = AttemptConfigureDial(IIf(Len(sTitle) > 0, sTitle, QT("Add")), New dbPacket("Textbox"))
        If Not oResult.Success Then Return oResult
        oResult.Packet.Value("Result") = ""
        Dim xDetected As New dbPacket("Detected")
        xDetected.SubPacket("Add\Textbox1", True) = oResult.Packet
        xDetected.Value("Modify\ApplicationOn") = "1"
        Return New dbResult("SUCCESS", xDetected)
    End Function
End Class
