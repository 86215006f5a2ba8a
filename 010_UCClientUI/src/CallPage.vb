Imports UCClient.Interfaces

''' <summary>The phone window's page of calls. (Issue 6 completes it.)</summary>
Public Class CallPage
    Inherits UserControl

    Protected m_Device As IDeviceTelephony

    Public Sub New()
        Size = New Size(450, 220)
    End Sub

    Public Sub Initialize(ByVal oDevice As IDeviceTelephony)
        m_Device = oDevice
    End Sub

    Public Sub KeyPressed(ByVal e As KeyPressEventArgs)
    End Sub

    Public Function ConnectionCommand(ByVal sCommand As String) As dbResult
        Return New dbResult("FAILURE", "NOTIMPL")
    End Function
End Class
