''' <summary>Load: the device starts the server program, which logs on to the profile and finds its folders;
''' unload ends the server.</summary>
Public Class LoadTests
    <Fact()>
    Public Sub Load_StartsServer_Loaded_UnloadEndsServer()
        Using d As New OutlookDevice()
            Assert.True(d.LoadResult.Success, d.LoadResult.ErrorCode & " " & d.LoadResult.ErrorText)
            Assert.Equal(1, OutlookDevice.Servers())
            Assert.Equal("LOADED", d.Device.State)
            Assert.Equal("OUTLOOK", d.Device.Id)
            Dim sLog As String = CType(d.Device.GetProperty("Log"), dbPacket).OuterXml
            Assert.Contains("Contacts:  Active", sLog)
            Assert.Contains("Ready", sLog)
            d.Device.Unload()
            Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Servers() = 0), "the server did not end")
        End Using
    End Sub
End Class
