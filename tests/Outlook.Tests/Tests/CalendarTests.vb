''' <summary>Appointments with the presence the current one gives, and tasks.</summary>
Public Class CalendarTests
    <Fact()>
    Public Sub Appointments_PresenceFromCurrent_Tasks()
        Using d As New OutlookDevice()
            Dim Result As dbResult = CType(d.Device, IDeviceCalendar).GetAppointments(Today, Today.AddDays(14), 10)
            Assert.True(Result.Success, Result.ErrorCode)
            Assert.Equal("Meeting", CStr(Result.Value("Profile")))
            Assert.Equal("Project review at Room 2", CStr(Result.Value("AbsenceText")))
            Assert.Equal("0000000000000000000000000000000000000011", CStr(Result.Value("AppointmentId")))
            Dim oSubjects As New List(Of String)
            For Each xAppt As dbPacket In Result.Packet.SubPacket("Entities").SubPackets
                oSubjects.Add(CStr(xAppt.Value("Subject")))
            Next
            Assert.Contains("Project review", oSubjects)
            Assert.Contains("Holiday", oSubjects)

            ' The appointment over, the user is available.
            Result = CType(d.Device, IDeviceCalendar).GetAppointments(Today.AddDays(20), Today.AddDays(30), 10)
            Assert.Equal("Available", CStr(Result.Value("Profile")))

            Result = CType(d.Device, IDeviceTasks).GetTasks(Today, Today.AddDays(14), 10)
            Assert.True(Result.Success, Result.ErrorCode)
            Assert.Equal("Call Carol back", CStr(Result.FirstEntity.Value("Subject")))
            Assert.Equal(1, Result.Packet.SubPacket("Entities").Count)
        End Using
    End Sub
End Class
