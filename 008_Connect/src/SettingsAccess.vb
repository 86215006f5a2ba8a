''' <summary>The core's settings functions under the names Connect calls them by: without this
''' module VB's own GetSetting and SaveSetting (Interaction) would stand as near as the core's.</summary>
Module SettingsAccess
    Public Function GetSetting(ByVal sPath As String, Optional ByVal sDefault As String = "") As String
        Return UCClient.Common.GetSetting(sPath, sDefault)
    End Function

    Public Sub SaveSetting(ByVal sPath As String, ByVal sValue As String)
        UCClient.Common.SaveSetting(sPath, sValue)
    End Sub
End Module
