' Lets the user enter a server address and an extension, loads them from and saves them to a
' dbPacket, and can find a server over UDP. A click sends a FindServer probe, a thread-pool worker
' then waits up to five seconds for one reply, and the address of the host that replied is passed
' back to the UI thread to fill the server box.
Imports System
Imports UCClient
Imports System.Security
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Public Class ConfigControl

    ''' <summary>
    ''' Must be set before SetValues runs, because SetValues uses it to translate the label
    ''' captions.
    ''' </summary>
    Friend m_Device As Device = Nothing

    ''' <summary>
    ''' Holds the packet last passed to SetValues or last built by GetValues.
    ''' </summary>
    Private m_Config As New UCClient.dbPacket

    Private udp As UdpClient

    Private Sub setServerDetect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles setServerDetect.Click
        ' The GoTo EndSub skips the handler on the normal path; on an error, DealError reports it
        ' with its location and Resume Next carries on after the failing statement.
        On Error GoTo ERR_Renamed
        GoTo EndSub
ERR_Renamed:
        Call DealError(Err.Description & " @ frmConfig.setServerDetect_Click")
        Resume Next
EndSub:

        ' A new client is made for each click and is closed by Udp_Async.
        udp = New UdpClient

        Dim encoder As New System.Text.UnicodeEncoding
        ' UnicodeEncoding produces UTF-16 little-endian bytes, so the receiving side must read
        ' that encoding.
        Dim msg As [Byte]() = encoder.GetBytes("<packet><command>FindServer</command></packet>")

        ' The target address comes from the setting Machine\DiscoveryAddress, which defaults to
        ' loopback; the port is fixed at 21059.
        udp.Send(msg, msg.Length, GetSetting("Machine\DiscoveryAddress", "127.0.0.1"), 21059)

        ' The reply is awaited off the UI thread so the form stays responsive during the wait.
        ThreadPool.QueueUserWorkItem(AddressOf Udp_Async, udp)

    End Sub

    Public Sub Udp_Async(ByVal state As Object)
        On Error GoTo ERR_Renamed
        GoTo EndSub
ERR_Renamed:
        Call DealError(Err.Description & " @ frmConfig.Udp_Async")
        Resume Next
EndSub:

        Dim msg As [Byte]()
        Dim ip As System.Net.IPEndPoint = Nothing
        Dim client As UdpClient = CType(state, UdpClient)
        ' Poll takes microseconds, so 5,000,000 gives a five-second timeout.
        If Not client.Client.Poll(5000000, SelectMode.SelectRead) Then
            client.Close()
            Exit Sub
        End If
        ' Receive fills ip with the sender's endpoint, and only that address is used.
        msg = client.Receive(ip)
        client.Close()

        ' BeginInvoke moves the update onto the thread that owns the controls and returns without
        ' waiting.
        Me.BeginInvoke(New Udp_Set_Delegate(AddressOf Udp_Set), ip.Address.ToString())

    End Sub

    Public Delegate Sub Udp_Set_Delegate(ByVal sAddress As String)
    Public Sub Udp_Set(ByVal sAddress As String)
        On Error GoTo ERR_Renamed
        GoTo EndSub
ERR_Renamed:
        Call DealError(Err.Description & " @ frmConfig.Udp_Set")
        Resume Next
EndSub:

        setServer.Text = sAddress

    End Sub


    Public Function GetValues() As UCClient.dbPacket
        On Error GoTo ERR_Renamed
        GoTo EndSub
ERR_Renamed:
        Call DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
        Resume Next
EndSub:

        ' A fresh packet is built on each call, so keys from the packet given to SetValues are not
        ' carried into the result.
        m_Config = New UCClient.dbPacket
        m_Config.Value("Server", True) = Trim(setServer.Text)
        m_Config.Value("Device", True) = Trim(setDeviceAddress.Text)

        Return m_Config

    End Function

    Public Sub SetValues(ByVal _Config As UCClient.dbPacket)
        On Error GoTo ERR_Renamed
        GoTo EndSub
ERR_Renamed:
        Call DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
        Resume Next
EndSub:

        SLabel.Text = m_Device.QT("Ser&ver:", True, "", "")
        ELabel.Text = m_Device.QT("E&xtension:", True, "", "")

        m_Config = _Config
        ' A missing packet becomes an empty one, so the reads below still have a target.
        If m_Config Is Nothing Then m_Config = New UCClient.dbPacket

        setServer.Text = m_Config.Value("Server", Nothing)
        setDeviceAddress.Text = m_Config.Value("Device", Nothing)

    End Sub

End Class
