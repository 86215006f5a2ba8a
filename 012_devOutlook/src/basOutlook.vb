''' <summary>
''' Holds a shared TempVars packet and an optional Translation that QT uses to translate text once
''' it is assigned.
''' </summary>
Module basOutlook
  Public TempVars As New UCClient.dbPacket

  Public Translation As UCClient.Translation = Nothing

  Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
    ' Until Translation is set, QT returns sText unchanged and ignores the accelerator flag and
    ' both parameters.
    If Translation Is Nothing Then
      Return sText
    Else
      Return Translation.Translate(sText, bAccelerator, sP1, sP2)
    End If
  End Function

End Module
