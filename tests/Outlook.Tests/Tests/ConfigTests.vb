''' <summary>Configuration: the device's page (ConfigControl2) and frmConfig list the profiles, stores and folders
''' through the server's DeviceConfig; the choice comes back and the device loads the chosen folder.</summary>
Public Class ConfigTests
    Private Shared Function Items(ByVal oControl As Control, ByVal sCombo As String) As String
        Return String.Join("|", CType(oControl.Controls.Find(sCombo, True)(0), ComboBox).Items.Cast(Of Object).Select(Function(o) o.ToString()))
    End Function

    <Fact()>
    Public Sub ConfigControl_ListsProfilesStoresFolders_RoundTrip()
        Using d As New OutlookDevice()
            Dim xPages As dbPacket = d.Device.GetProperty("ConfigurationControls")
            Dim oPage As Object = d.Device.GetProperty(xPages.Value("Page1\Id"))
            Dim xConfig As New dbPacket("Configuration", "Profile=Outlook,Store=Personal Folders,ContactsFolder=Contacts\Suppliers,AppointmentsFolder=Calendar,ShowAppointments=1")
            oPage.SetValues(xConfig)
            Assert.Equal("(Default)|Outlook|Work", Items(oPage, "Profile"))
            Assert.Equal("(Default)|Personal Folders|Archive", Items(oPage, "Store"))
            Assert.Equal("(Default)|Contacts|Contacts\Suppliers", Items(oPage, "ContactsFolder"))
            Assert.Equal("(Default)|(None)|Calendar", Items(oPage, "AppointmentsFolder"))
            Dim xValues As dbPacket = oPage.GetValues()
            For Each sName As String In {"Profile", "Store", "ContactsFolder", "AppointmentsFolder"}
                Assert.Equal(CStr(xConfig.Value(sName)), CStr(xValues.Value(sName)))
            Next
            CType(oPage, Control).Dispose()
        End Using
    End Sub

    <Fact()>
    Public Sub FrmConfig_ChoiceSaved_DeviceLoadsChosenFolder()
        Using d As New OutlookDevice()
            Dim Result As dbResult = ActionTests.Answer(d.Device, New dbPacket("Configuration", "Profile=Outlook"),
                Sub(f)
                    CType(f.Controls.Find("Store", True)(0), ComboBox).SelectedIndex = 1
                    CType(f.Controls.Find("ContactsFolder", True)(0), ComboBox).SelectedIndex = 2
                End Sub)
            Assert.Equal("Outlook", CStr(Result.Value("Profile")))
            Assert.Equal("Personal Folders", CStr(Result.Value("Store")))
            Assert.Equal("Contacts\Suppliers", CStr(Result.Value("ContactsFolder")))

            Result.Packet.Value("Id") = "OUTLOOK"
            Assert.True(d.Device.Initialize(Result.Packet).Success)
            Assert.True(d.Device.Load().Success)
            Assert.Equal("Frank Green", CStr(d.Device.Search("CONTACT", New dbPacket("Filter", "Who=Green")).FirstEntity.Value("ContactName")))
            Assert.Equal("NOROWS", d.Device.Search("CONTACT", New dbPacket("Filter", "Who=Carol")).ErrorCode)
        End Using
    End Sub
End Class
