''' <summary>Validating a destination: against the server's users and devices, or by its style alone.</summary>
Public Class DestinationTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub ValidateDestination_LooksUpUsersAndDevices()
        Using a As New UCDevice(m_Server.Server, "201")
            Assert.Equal(ValidationResult.vrEntity, a.Contacts.ValidateDestination("202", False))
            Assert.Equal(ValidationResult.vrEntity, a.Contacts.ValidateDestination("bob", False))
            Assert.Equal(ValidationResult.vrNoEntry, a.Contacts.ValidateDestination("999", False))
            Assert.Equal(ValidationResult.vrNoEntry, a.Contacts.ValidateDestination("", False))
        End Using
    End Sub

    <Fact()>
    Public Sub ValidateDestination_StyleRules()
        Dim oDevice As IDeviceContacts = CType(UCDevice.Create(), IDeviceContacts)
        Assert.Equal(ValidationResult.vrNoEntry, oDevice.ValidateDestination("", True))
        Assert.Equal(ValidationResult.vrNonEntity, oDevice.ValidateDestination("bob@example.com", True))
        Assert.Equal(ValidationResult.vrExtension, oDevice.ValidateDestination("202", True))
        Assert.Equal(ValidationResult.vrTelephone, oDevice.ValidateDestination("01632960123", True))
        Assert.Equal(ValidationResult.vrTelephone, oDevice.ValidateDestination("+44 1632 960123", True))
    End Sub
End Class
