''' <summary>Starts the stand-in UC server (stubs/UCServer) on a free loopback port for the session tests.</summary>
Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly m_Process As Process

    Public Sub New()
        Me.New(0)
    End Sub

    ''' <summary>A stand-in that answers FindServer on that UDP port (0: a free one).</summary>
    Friend Sub New(ByVal iUdpPort As Integer)
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Port = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Dim sRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
        Dim sServer As String = Path.Combine(sRoot, "stubs", "UCServer")
        m_Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --quiet --port {1} --udp {3} --data ""{2}""", Path.Combine(sServer, "bin", "UCServer.exe"), Port, Path.Combine(sServer, "data.xml"), iUdpPort)) With {.UseShellExecute = False})
        Dim dEnd As Date = Now.AddSeconds(20)
        Do
            Try
                Using oClient As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch
                If Now > dEnd Then Throw
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Process.HasExited Then m_Process.Kill()
    End Sub
End Class

