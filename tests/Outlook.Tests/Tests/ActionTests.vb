''' <summary>The actions chosen in frmAction (Configure, page ACTION) and run through the program's device by
''' "deviceId:contactId": each opens the stand-in's window for the item.</summary>
Public Class ActionTests
    Const Carol As String = "0000000000000000000000000000000000000021"

    ''' <summary>Configure with the dialog answered: sAnswer goes into the named combo box, then OK.</summary>
    Public Shared Function Answer(ByVal oDevice As IDevice, ByVal xConfig As dbPacket, ByVal oAct As Action(Of Form)) As dbResult
        Dim oTimer As New Timer() With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.Modal Then
                                            oTimer.Stop()
                                            oAct(oForm)
                                            CType(oForm.Controls.Find(If(oForm.Name = "frmAction", "OK", "btnOK"), True)(0), Button).PerformClick()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        Return oDevice.Configure(xConfig)
    End Function

    Private Shared Function Choose(ByVal oDevice As IDevice, ByVal sAction As String) As String
        Dim Result As dbResult = Answer(oDevice, New dbPacket("Configuration", "Page=Action"), Sub(f) CType(f.Controls.Find("Action", True)(0), ComboBox).SelectedItem = sAction)
        Return CStr(Result.Value("Action"))
    End Function

    <Fact()>
    Public Sub Actions_ShowContact_NewMail_NewAppointment_NewContact()
        Using d As New OutlookDevice()
            Dim oAll As New UCClient.Device()
            oAll.AddAccount(d.Device)
            Dim xValues As New dbPacket("Values", "DisplayTel=0161 496 0555,StdTown=Manchester")
            xValues.Value("Date") = New Date(2027, 1, 5, 14, 0, 0)

            Assert.True(oAll.DoAction(Choose(d.Device, "Show Contact"), "OUTLOOK:" & Carol, xValues).Success)
            Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Shown().Contains("IPM.Contact " & Carol & " Contact: Carol Jones")))

            Assert.True(oAll.DoAction(Choose(d.Device, "Create mail message"), "OUTLOOK:" & Carol, xValues).Success)
            Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Shown().Contains("Display IPM.Note ")))

            Assert.True(oAll.DoAction(Choose(d.Device, "Create appointment"), "OUTLOOK:" & Carol, xValues).Success)
            Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Shown().Contains("Appointment:  2027-01-05T14:00:00")))

            Assert.True(oAll.DoAction(Choose(d.Device, "New contact"), "OUTLOOK:", xValues).Success)
            Assert.True(OutlookDevice.Wait(Function() OutlookDevice.Shown().Contains("Contact: 0161 496 0555")))
        End Using
    End Sub
End Class
