' Hosts the server process: Main creates the log form, Init publishes DeviceSrv and DeviceConfig
' over an IPC remoting channel, and Application.Run keeps the process running until Quit
' unregisters the channel and ends it.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Serialization.Formatters

Public Delegate Sub Delegate_Monitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
Public Delegate Sub Delegate_Event(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
Public Delegate Sub Delegate_Response(ByVal sRequestId As String, ByVal Result As dbResult)

Module OutlookSrv

    Enum ValidationResult
        Invalid     =  0
        Unlikely    =  2
        Possible    =  4
        Likely      =  6
        VeryLikely  =  8
        Definite    = 10
    End Enum

    Enum RegWow64Options
        None = 0
        ''' <summary>
        ''' Registry access flags that select the 64-bit or 32-bit registry view.
        ''' </summary>
        KEY_WOW64_64KEY = &H100
        KEY_WOW64_32KEY = &H200
    End Enum

    Private mQuit As Threading.ManualResetEvent = New Threading.ManualResetEvent(False)

    Friend gfrmMain As frmMain
    Private gSrvChannel As IpcServerChannel

    Public bDebug As Boolean
    Sub Main()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.Main")
        Resume Next
L1:
        gfrmMain = New frmMain()
        ' "-debug" anywhere in the command line, in any case, shows the log at the top right of
        ' the primary screen; otherwise the form is never shown and is parked off-screen at 1x1.
        If InStr(Command(), "-debug", CompareMethod.Text) > 0 Then
            gfrmMain.Location = New Point(Screen.PrimaryScreen.WorkingArea().Right - gfrmMain.Width, 0)
            gfrmMain.Show()
            bDebug = True
        Else
            gfrmMain.Location = New Point(-60000, -60000)
            gfrmMain.Size = New Drawing.Size(1, 1)
        End If

        Init()

        Application.Run()
    End Sub

    Friend Sub Init()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.Init")
        Resume Next
L1:
        gfrmMain.LogAdd("Initializing: OutlookSrv-" & Process.GetCurrentProcess.SessionId)

        ' The port name carries the Windows session id, for example OutlookSrv-1, so each user
        ' session gets its own server.
        gSrvChannel = New IpcServerChannel("OutlookSrv-" & Process.GetCurrentProcess.SessionId)

        ChannelServices.RegisterChannel(gSrvChannel, False)

        ' Client-activated: each client activation creates its own instance in this process.
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceSrv))
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceConfig))

        gfrmMain.LogAdd("Initialized: " & gSrvChannel.GetChannelUri)
    End Sub

    Friend Sub Quit()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlookSrv.Quit")
        Resume Next
L1:
        ChannelServices.UnregisterChannel(gSrvChannel)


        gfrmMain.LogAdd("Quit")
        mQuit.Set()
        End
    End Sub
End Module
