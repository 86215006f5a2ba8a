''' <summary>The rules the jobs rest on: the digits of a number, and which connection an id or a
''' state names.</summary>
Public Class RuleTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    ''' <summary>The device's own DigitsOnly, which MakeCall, Pickup and the transfers use.</summary>
    <Fact()>
    Public Sub DigitsOnly_DigitsStarHash_WithSpacesAndSignsBeforeDigits()
        Dim oDevice As IDevice = UCDevice.Create()
        Dim oMethod As Reflection.MethodInfo = oDevice.GetType().GetMethod("DigitsOnly", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Const sNumber As String = "Tel: +44 (0)1632 960-123 *2#"
        Assert.Equal("4401632960123*2#", CStr(oMethod.Invoke(oDevice, {sNumber, False})))
        Assert.Equal("+44 (0)1632 960123 *2#", CStr(oMethod.Invoke(oDevice, {sNumber, True})))
        Assert.Equal("+44 (0)1632 960123 *2#", DigitsOnly(sNumber, True))
    End Sub

    <Fact()>
    Public Sub ConnectionMatching_StarIsTheFirst_StateFindsItsConnection()
        Using a As New UCDevice(m_Server.Server, "201")
            Dim sOut As String = CStr(a.Tel.MakeCall("0123456789").Value("NewConnectionId"))
            a.WaitState(sOut, "CONNECTED")
            Dim sIn As String = a.RingFrom("01632960123")
            a.WaitState(sIn, "RINGING")

            Assert.Equal(sOut, a.Tel.GetConnection("*").Id)
            Assert.Equal(sIn, a.Tel.GetConnection(sIn).Id)
            Assert.Equal(sIn, a.Tel.GetConnectionId("RINGING"))
            Assert.Equal(sOut, a.Tel.GetConnectionId("HELD,CONNECTED"))
            Assert.Equal("", a.Tel.GetConnectionId("HELD"))
        End Using
    End Sub
End Class
