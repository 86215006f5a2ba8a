' Provides the host's device, calendar, contacts, messaging and tasks interfaces, mostly by
' forwarding each call over .NET Remoting IPC to a separate server executable that works with the
' mail application. A few actions, such as showing a contact or creating an appointment, drive the
' application's COM automation object directly from this process. CheckClient guards the forwarded
' calls: it starts or reconnects to the server on demand through InitClient, serialized by a
' one-slot semaphore, and replays the stored configuration into a fresh server. Initialize sets
' gIs64 and m_Config, so calls made before it start the default server binary with an empty
' configuration. The Plumbing region keeps a table of call connections and raises DeviceEvent
' packets, each stamped with a wrapping event number and the account id.
Imports UCClient

Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceCalendar
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDeviceTasks

    Const PluginName As [String] = "Outlook"
    ''' <summary>
    ''' Fallback display name that GetProperty returns for NAME and DISPLAYNAME when the
    ''' configuration has no Name.
    ''' </summary>
    Const PluginDescription As [String] = "Microsoft Outlook"
    Dim Index As Integer
    ''' <summary>
    ''' One-slot semaphore that serializes creating and replacing m_DeviceSrv inside CheckClient;
    ''' every wait on it gives up after 1500 ms instead of blocking indefinitely.
    ''' </summary>
    Dim mrSync As New System.Threading.Semaphore(1, 1)
    Dim CacheState As String
    ''' <summary>
    ''' Server process started by InitClient, kept so that a later InitClient can reuse it while it
    ''' is still running instead of starting a second copy.
    ''' </summary>
    Dim m_Process As Process = Nothing
    ''' <summary>
    ''' Remoting proxy to the server's DeviceSrv; Nothing means there is no connection, and
    ''' CheckClient recreates it on demand.
    ''' </summary>
    Friend m_DeviceSrv As devOutlookSrv.DeviceSrv = Nothing
    ''' <summary>
    ''' Suffix appended to the server executable name: empty selects devOutlookSrv.exe and "64"
    ''' selects devOutlookSrv64.exe. Only Initialize sets it.
    ''' </summary>
    Friend gIs64 As String = ""
    ''' <summary>
    ''' Signature matching DoAction_Async, so that method can be passed as a callback taking a
    ''' single state object.
    ''' </summary>
    Public Delegate Sub Delegate_DoAction_Async(ByVal state As Object)

#Region " Errors "

    Public Function Install() As UCClient.dbResult
        ' Most methods here share one pattern: an error jumps to L0, is reported through
        ' Common.DealError with the method name, and Resume Next continues at the statement after
        ' the failing one.
        On Error GoTo L0

        Return New UCClient.dbResult("SUCCESS")

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.Install")
        Resume Next
    End Function
    Public Function Configure(ByVal rd As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Configure
        On Error GoTo L0

        Dim sPage As String = ""

        ' A missing packet gives an empty TempVars and an empty page name, which selects the
        ' configuration dialog below.
        If rd Is Nothing Then
            TempVars = New UCClient.dbPacket
        Else
            sPage = rd.Value("Page")
            TempVars = rd.Clone()
        End If
        ' Page is stored upper-cased, so "action" and "Action" both select the action dialog.
        TempVars.Value("Page") = UCase(sPage)

        If UCase(sPage) = "ACTION" Then
            Dim oForm As New frmAction()
            oForm.ShowDialog()
        Else
            Dim oForm As New frmConfig()
            oForm.ShowDialog()
        End If

        ' The result carries TempVars as it stands after the modal dialog closes.
        Return New UCClient.dbResult("SUCCESS", TempVars)
        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.Configure")
        Resume Next
    End Function
    Public Function Initialize(ByVal Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Initialize
        On Error GoTo L0

        ' If any of the three registry keys reports Bitness as x64 (compared case-insensitively),
        ' the 64-bit server binary is chosen; otherwise gIs64 keeps its current value.
        If UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\14.0\Outlook", "Bitness", "")) = "X64" Then
            gIs64 = "64"
        ElseIf UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\15.0\Outlook", "Bitness", "")) = "X64" Then
            gIs64 = "64"
        ElseIf UCase(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\16.0\Outlook", "Bitness", "")) = "X64" Then
            gIs64 = "64"
        End If
        ' The server must be reachable before the configuration is stored; on failure m_Config is
        ' left unchanged.
        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
        ' InitializeBase keeps the configuration locally so that CheckClient can replay it into a
        ' restarted server. The same XML then goes to the current server, and its answer is
        ' wrapped as the result.
        InitializeBase(Config)
        Return New UCClient.dbResult(m_DeviceSrv.Initialize(Config.OuterXml))
        Return New UCClient.dbResult("FAILURE")

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.Initialize")
        Resume Next
    End Function
    Public Function Unload() As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Unload
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        ' From here errors are ignored, so the two references below are dropped even if the
        ' server's Unload call fails; the process object is released without being stopped.
        On Error Resume Next

        m_DeviceSrv.Unload()
        m_Process = Nothing
        m_DeviceSrv = Nothing

        Return New UCClient.dbResult("SUCCESS")

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.Unload")
        Resume Next
    End Function

    Public Function Load() As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Load
        On Error GoTo L0

        ' Forwarded methods like this one share one shape: CheckClient runs first, FAILURE with
        ' NOSESSION is returned when the server cannot be reached, and otherwise the server's
        ' return value is wrapped in a dbResult.
        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.Load())

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.Load")
        Resume Next
    End Function
#End Region

#Region " Cache "

    Public Function CacheStart(ByVal sType As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.CacheStart
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.CacheStart(sType))

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.CacheStart")
        Resume Next
    End Function
    Public Function CacheStop() As UCClient.dbResult Implements UCClient.Interfaces.IDevice.CacheStop
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.CacheStop())

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.CacheStop")
        Resume Next
    End Function

    Public Function GetAppointments(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceCalendar.GetAppointments
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.GetAppointments(dFrom, dTo, iMaxRows))

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetAppointments")
        Resume Next
    End Function
    Public Function GetTasks(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTasks.GetTasks
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.GetTasks(dFrom, dTo, iMaxRows))

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetPresetTasks")
        Resume Next
    End Function

    Public Function GetThreads(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        ' A missing filter is sent as an empty string, so the server call can still be made.
        Return New UCClient.dbResult(m_DeviceSrv.GetThreads(If(Filter Is Nothing, "", Filter.OuterXml), iMaxRows, iPageNo))
        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetThreads")
        Resume Next
    End Function
    Public Function GetMessages(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.GetMessages(Filter.OuterXml, iMaxRows, iPageNo))

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetMessages")
        Resume Next
    End Function

    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.GetContactData
        On Error GoTo L0

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Return New UCClient.dbResult(m_DeviceSrv.GetContactData(sType, sContactId))

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetContactData")
        Resume Next
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.DoAction
        On Error GoTo L0

        ' NewMethod defaults to "1", so unless the configuration switches it off, actions are
        ' handled here and SUCCESS is returned at once. The older path below forwards everything
        ' to the server and answers PENDING.
        If IsTrue(m_Config.Value("NewMethod", "1")) Then
            Select Case UCase(sAction)
                ' The appointment date comes from the Date entry of xValues and defaults to now;
                ' the form is opened in this process through COM, not through the server.
                Case "CREATEAPPOINTMENT", "CREATE APPOINTMENT" : CreateAppointment(xValues.Value("Date", Now))
                ' Mail and new-contact actions go to the server and return its result; if the
                ' server is unreachable, the case falls through to the SUCCESS below.
                Case "CREATE MAIL MESSAGE", "NEW CONTACT", "NEWCONTACT" : If CheckClient() Then Return New UCClient.dbResult(m_DeviceSrv.DoAction(sAction, sContactId, If(xValues Is Nothing, Nothing, xValues.OuterXml)))
                ' Any other action is treated as opening the item whose entry id is sContactId.
                Case Else : ShowContact(sContactId)
            End Select
            Return New UCClient.dbResult("SUCCESS")
        End If

        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
        ' The two-argument server overload is used when there are no values to serialize.
        If xValues Is Nothing Then
            m_DeviceSrv.DoAction(sAction, sContactId)
        Else
            m_DeviceSrv.DoAction(sAction, sContactId, xValues.OuterXml)
        End If
        ' On this path the caller receives PENDING rather than the server's answer.
        Return New UCClient.dbResult("PENDING")

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.DoAction")
        Resume Next
    End Function

    ''' <summary>
    ''' Expects state to be indexable, holding the action, the contact id and the value packet at
    ''' positions 0 to 2. It calls m_DeviceSrv directly without CheckClient, so the proxy must
    ''' already exist.
    ''' </summary>
    Public Sub DoAction_Async(ByVal state As Object)
        On Error GoTo L0

        Dim sAction As String = state(0)
        Dim sContactId As String = state(1)
        Dim xValues As UCClient.dbPacket = state(2)

        If xValues Is Nothing Then
            m_DeviceSrv.DoAction(sAction, sContactId)
        Else
            m_DeviceSrv.DoAction(sAction, sContactId, xValues.OuterXml)
        End If
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ devOutlook.DoAction_Async")
        Resume Next
    End Sub

    ''' <summary>
    ''' Opens a mail-store item by its entry id in the mail application's own window, working
    ''' directly through the COM automation object from this process.
    ''' </summary>
    Private Sub ShowContact(ByVal sContactId As String)
        On Error GoTo L0

        Dim oItem As Object
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim oApp As Object = Nothing

        Dim oNamespace As Object = Nothing
        On Error Resume Next 'if Outlook in open
        ' GetObject attaches to an already running instance; its error is swallowed so that the
        ' next line can create a new instance instead.
        If oApp Is Nothing Then oApp = GetObject(, "Outlook.application")
        On Error GoTo L0 'if outlook is not open
        If oApp Is Nothing Then oApp = CreateObject("Outlook.application")
        oNamespace = oApp.GetNamespace("MAPI")

        ' The profile comes from the configuration; an empty value, or "(Default)" in any case,
        ' falls back to the DefaultProfile named in the current user's messaging profiles key.
        regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
        Dim sProfile As String = m_Config.Value("Profile", Nothing)
        If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
            If regKey IsNot Nothing Then
                sProfile = regKey.GetValue("DefaultProfile")
            End If
        End If
        regKey.Close()
        ' Logon arguments: the profile name, no password, no logon dialog, and a new session.
        oNamespace.Logon(sProfile, , False, True)

        oItem = oNamespace.GetItemFromID(sContactId)
        ' An unknown id leaves nothing to display, so the method returns quietly.
        If oItem Is Nothing Then Exit Sub

        oItem.Display()
        oItem = Nothing
        oNamespace = Nothing
        oApp = Nothing

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ devOutlook.ShowContact")
        Resume Next
    End Sub
    ''' <summary>
    ''' Opens a new, unsaved appointment form at dDate, using the same attach-or-create and profile
    ''' logon steps as ShowContact.
    ''' </summary>
    Private Sub CreateAppointment(ByVal dDate As Date)
        On Error GoTo L0

        Dim oItem As Object
        Dim regKey As Microsoft.Win32.RegistryKey

        Dim oApp As Object = Nothing
        Dim oNamespace As Object = Nothing
        On Error Resume Next 'if Outlook in open
        If oApp Is Nothing Then oApp = GetObject(, "Outlook.application")
        On Error GoTo L0 'if outlook is not open
        If oApp Is Nothing Then oApp = CreateObject("Outlook.application")
        oNamespace = oApp.GetNamespace("MAPI")

        regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
        Dim sProfile As String = m_Config.Value("Profile", Nothing)
        If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
            If regKey IsNot Nothing Then
                sProfile = regKey.GetValue("DefaultProfile")
            End If
        End If
        regKey.Close()
        oNamespace.Logon(sProfile, , False, True)

        ' The item is added as an IPM.Appointment to default folder 9 of the logged-on store.
        ' Start and end both equal dDate, giving a zero-length entry that the user adjusts in the
        ' displayed form.
        Dim oFolder As Object = oNamespace.getDefaultFolder(9)
        oItem = oFolder.Items.add("IPM.Appointment")
        oItem.Start = dDate
        oItem.End = dDate
        oItem.display()
        oItem = Nothing
        oFolder = Nothing
        oNamespace = Nothing
        oApp = Nothing

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ devOutlook.CreateAppointment")
        Resume Next
    End Sub

    Public Function CacheRecord() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.CacheRecord
        ' Unlike the other forwarded calls, this method has no local error handler, so a failing
        ' server call reaches the caller as an exception.
        If CheckClient() = False Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
        Return New UCClient.dbResult(m_DeviceSrv.CacheRecord())
    End Function
#End Region

#Region " Properties "

    Public Sub SetProperty(ByVal Prop As String, ByVal Value As Object) Implements UCClient.Interfaces.IDevice.SetProperty
        On Error GoTo L0

        ' Only TRANSLATION (in any case) is handled; other property names are ignored.
        If UCase(Prop) = "TRANSLATION" Then
            Translation = Value
        End If

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ devOutlook.SetProperty")
        Resume Next
    End Sub

    Public Function GetProperty(ByVal sProperty As String) As Object Implements UCClient.Interfaces.IDevice.GetProperty
        On Error GoTo L0

        ' Names are compared upper-cased; an unknown name reaches the end of the function and
        ' returns Nothing.
        Select Case UCase(sProperty)
            Case "ICON16" : Return My.Resources.Outlook16
            Case "ICON32" : Return My.Resources.Outlook32
            Case "ACTIONPICTURE" : Return "Outlook16"

            Case "CONFIGURATION"
                If m_Config Is Nothing Then Return New UCClient.dbPacket("Configuration")
                ' The current Id is written into m_Config before it is returned, so the packet
                ' reflects the id chosen by InitializeBase.
                m_Config.Value("Id") = m_Id
                Return m_Config

            Case "CONFIGURATIONCONTROLS"
                Dim xControls As New UCClient.dbPacket("ConfigurationControls")
                xControls.Value("Page1\Id") = "Configuration1"
                xControls.Value("Page1\Name") = "Configuration"
                Return xControls
            ' Both names return a new ConfigControl2 instance on every call.
            Case "CONFIGURATION1" : Return New ConfigControl2
            Case "CONFIGURATIONCONTROL" : Return New ConfigControl2

            Case "SETTINGS" : Return New UCClient.dbPacket("Settings")
            Case "LOCALINFORMATION" : Return New UCClient.dbPacket("LocalInformation")
            Case "FEATURES" : Return New UCClient.dbPacket("Features")
            Case "CAPABILITIES"
                ' Fixed capability list: Configuration, Cache, LocalInfo and Messages are Yes, and
                ' the other five are No.
                Dim xCaps As New UCClient.dbPacket("Capabilities")
                xCaps.Value("Configuration") = "Yes"
                xCaps.Value("Cache") = "Yes"
                xCaps.Value("LocalInfo") = "Yes"
                xCaps.Value("Extensions") = "No"
                xCaps.Value("Agents") = "No"
                xCaps.Value("Recording") = "No"
                xCaps.Value("Time") = "No"
                xCaps.Value("History") = "No"
                xCaps.Value("Messages") = "Yes"
                Return xCaps
            Case "PEERTYPES" : Return New UCClient.dbPacket("PeerTypes")

            Case "LOG"
                ' The log is kept by the server; its string form is parsed back into a packet
                ' here. This case uses m_DeviceSrv without calling CheckClient first.
                Return UCDatabase.StringToPacket(m_DeviceSrv.GetProperty(sProperty).ToString)

            Case "SHORTNAME" : Return "devOutlook.Device"
            Case "TYPE" : Return "Device"
            ' A configured Name takes precedence over PluginDescription.
            Case "NAME", "DISPLAYNAME" : Return m_Config.Value("Name", PluginDescription)
            Case "ERROR" : Return m_Error
            Case Else
        End Select

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.GetProperty: " & sProperty)
        Resume Next
    End Function

    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Delete
        ' Deleting, saving and marking as read are not supported; each answers FAILURE with
        ' COMMANDNOTSUPPORTED.
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function GetActions(ByVal oEntity As UCClient.dbPacket, ByVal sEntityType As String) As UCClient.dbPacket
        ' Returns an empty Actions packet for every entity.
        Return New UCClient.dbPacket("Actions")
    End Function

    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As System.Drawing.Image Implements UCClient.Interfaces.IDevice.GetPicture
        On Error GoTo L0

        ' The 16-pixel icon comes from resources without contacting the server, so it is available
        ' even while the server is down.
        Select Case UCase(sPicture)
            Case "ICON", "ICON16" : Return My.Resources.Outlook16
        End Select

        If CheckClient() = False Then Return Nothing

        ' Other pictures are supplied by the server as a file path. An empty path yields Nothing;
        ' otherwise the image is loaded from that file.
        Dim sFile As String = m_DeviceSrv.GetPicture(sPicture, sState)
        GetPicture = Nothing
        If Len(sFile) > 0 Then Return Image.FromFile(sFile)

        Exit Function
L0:
        Common.DealError(Err.Description & "  @  devOutlook.GetPicture")
        Resume Next
    End Function
    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.Save
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function Search(ByVal sType As String, ByVal Filter As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.Search
        On Error GoTo L0

        ' When the server is unreachable, this returns Nothing rather than a FAILURE result; the
        ' server's answer is a string that is parsed into a packet.
        If CheckClient() = False Then Return Nothing
        Return New UCClient.dbResult(UCDatabase.StringToPacket(m_DeviceSrv.Search(sType, Filter.OuterXml)))

        Exit Function
L0:
        Common.DealError(Err.Description & "  @  devOutlook.Search")
        Resume Next
    End Function

#End Region

#Region " Capabilities "

    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As UCClient.Interfaces.ValidationResult Implements UCClient.Interfaces.IDeviceMessaging.ValidateDestination, UCClient.Interfaces.IDeviceContacts.ValidateDestination
        On Error GoTo L0

        ' The checks run in order: sending mail switched off in the configuration, then a space
        ' inside the trimmed address, then the presence of @. Example: " a@b " is valid, while "a
        ' b@c" and "abc" are invalid.
        If IsFalse(m_Config.Value("SendEmail")) Then Return Interfaces.ValidationResult.vrNoCapability
        If InStr(Trim(sDestination), " ") > 0 Then Return Interfaces.ValidationResult.vrInvalid
        If InStr(Trim(sDestination), "@") > 0 Then Return Interfaces.ValidationResult.vrValid

        Return Interfaces.ValidationResult.vrInvalid

        Exit Function
L0:
        Common.DealError(Err.Description & "  @  devOutlook.ValidateDestination")
        Resume Next
    End Function

    Public Function SendMessage(ByVal Destination As String, ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SendMessage
        On Error GoTo L0

        ' Errors here bypass DealError: the message is kept in m_Error, where GetProperty("ERROR")
        ' can read it, and is written to the log.
        If CheckClient() = False Then Return Nothing
        Return New UCClient.dbResult(m_DeviceSrv.SendMessage(Destination, Packet.OuterXml))

        Exit Function
L0:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error)
        Resume Next
    End Function

    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SetRead
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

#End Region

#Region " Other "

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.DoAction
        ' Convenience overloads that supply no values, the first page, or an empty picture state.
        Return DoAction(sAction, sContactId, Nothing)
    End Function
    Public Function GetMessages(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
        Return GetMessages(Filter, iMaxRows, 1)
    End Function
    Public Function GetPicture(ByVal sPicture As String) As System.Drawing.Image Implements UCClient.Interfaces.IDevice.GetPicture
        Return GetPicture(sPicture, "")
    End Function
    Public Function GetThreads(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
        Return GetThreads(Filter, iMaxRows, 1)
    End Function


#End Region

    ''' <summary>
    ''' Returns True only when m_DeviceSrv answers IsReady. The first block creates the proxy if
    ''' none exists; the second block rebuilds it when an existing proxy stops answering.
    ''' </summary>
    Public Function CheckClient() As Boolean
        On Error GoTo L0

        ' Waits at most 1500 ms for the lock. On timeout with no proxy the call fails; on timeout
        ' with an existing proxy it goes on to test that proxy without holding the lock.
        If mrSync.WaitOne(1500) Then
            If m_DeviceSrv Is Nothing Then
                If InitClient() = False Then
                    ' Every path that acquired the semaphore releases it before leaving; a missed
                    ' release would make later waits time out.
                    mrSync.Release()
                    Return False
                End If
            End If
            mrSync.Release()
        Else
            If m_DeviceSrv Is Nothing Then Return False
        End If

        On Error Resume Next

        ' IsReady is a remote call; if the connection is broken it raises an error, which is
        ' ignored here and leaves CheckClient False.
        CheckClient = m_DeviceSrv.IsReady()

        On Error GoTo L0
        If CheckClient = False Then
            ' The proxy is checked again under the lock because another caller may already have
            ' replaced it while this one waited.
            If mrSync.WaitOne(1500) = False Then Return False
            On Error Resume Next
            If m_DeviceSrv IsNot Nothing Then CheckClient = m_DeviceSrv.IsReady()
            On Error GoTo L0
            If CheckClient = False Then
                ' The stale proxy is discarded and a new connection is made; a freshly connected
                ' server receives the stored configuration and is loaded, repeating what
                ' Initialize and Load did for the old one.
                m_DeviceSrv = Nothing
                If InitClient() = False Then
                    mrSync.Release()
                    Return False
                End If

                CheckClient = m_DeviceSrv.IsReady()
                If CheckClient Then
                    m_DeviceSrv.Initialize(m_Config.OuterXml)
                    m_DeviceSrv.Load()
                End If
            End If
            mrSync.Release()
        End If

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.CheckClient")
        Resume Next
    End Function

    ''' <summary>
    ''' Connects to the server for the current Windows session, starting the server executable when
    ''' needed. Returns whether the resulting proxy answers IsReady within the polling window.
    ''' </summary>
    Public Function InitClient() As Boolean
        On Error GoTo L0

        Dim oChannel As System.Runtime.Remoting.Channels.Ipc.IpcChannel
        Dim iLoop As Integer

        ' Registration of the IPC channel and the two client-activated types happens only while
        ' DeviceSrv is not yet registered, so later calls skip it.
        If System.Runtime.Remoting.RemotingConfiguration.IsRemotelyActivatedClientType(GetType(devOutlookSrv.DeviceSrv)) Is Nothing Then

            oChannel = New System.Runtime.Remoting.Channels.Ipc.IpcChannel
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(oChannel, False)
            System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceSrv), "ipc://OutlookSrv-" & Diagnostics.Process.GetCurrentProcess().SessionId)
            System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceConfig), "ipc://OutlookSrv-" & Diagnostics.Process.GetCurrentProcess().SessionId)
        End If

        'Try to connect to channel
        On Error Resume Next
        ' The first attempt assumes a server is already listening; any failure, including IsReady
        ' returning False, leaves m_DeviceSrv as Nothing.
        m_DeviceSrv = New devOutlookSrv.DeviceSrv
        If m_DeviceSrv IsNot Nothing Then InitClient = m_DeviceSrv.IsReady
        If InitClient = False Then m_DeviceSrv = Nothing
        On Error GoTo L0

        If m_DeviceSrv Is Nothing Then
            ' A remembered process that has exited is forgotten so that a new one gets started;
            ' one that is still running is reused.
            If m_Process IsNot Nothing AndAlso m_Process.HasExited Then m_Process = Nothing
            If m_Process Is Nothing Then
                ' The server binary sits beside this assembly, is chosen by gIs64, and receives
                ' this process's command-line arguments. The 2-second sleep and WaitForInputIdle
                ' give it time to start before the proxy is created.
                m_Process = Process.Start(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Device).Assembly.Location), "devOutlookSrv" & gIs64 & ".exe"), Command())
                System.Threading.Thread.Sleep(2000)
            End If
            m_Process.WaitForInputIdle(4000)
            m_DeviceSrv = New devOutlookSrv.DeviceSrv
        End If
        ' Polls IsReady up to five times, one second apart, so a slow server adds up to about five
        ' seconds beyond the waits above.
        For iLoop = 1 To 5
            On Error Resume Next
            InitClient = m_DeviceSrv.IsReady()
            On Error GoTo 0
            If InitClient Then Exit For
            System.Threading.Thread.Sleep(1000)
        Next

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.InitClient")
        Resume Next
    End Function
    ''' <summary>
    ''' Connects by another route: it reuses any running process named devOutlookSrv or starts the
    ''' one in the application directory, registers a well-known client type at the session's
    ''' OutlookSrv.rem endpoint, then polls IsReady as InitClient does.
    ''' </summary>
    Public Function delete_InitClient2() As Boolean
        On Error GoTo L0

        Dim iLoop As Integer
        Dim oProcesses As Process() = Process.GetProcessesByName("devOutlookSrv")
        If oProcesses.Length > 0 Then
            m_Process = oProcesses(0)
        Else
            m_Process = Process.Start(My.Application.Info.DirectoryPath & "\devOutlookSrv.exe")

        End If

        If System.Runtime.Remoting.RemotingConfiguration.IsWellKnownClientType(GetType(devOutlookSrv.DeviceSrv)) Is Nothing Then
            System.Runtime.Remoting.RemotingConfiguration.RegisterWellKnownClientType(GetType(devOutlookSrv.DeviceSrv), "ipc://OutlookSrv-" & Diagnostics.Process.GetCurrentProcess().SessionId & "/OutlookSrv.rem")
        End If

        'Try to connect to channel
        m_DeviceSrv = New devOutlookSrv.DeviceSrv
        m_Process.WaitForInputIdle(2000)
        For iLoop = 1 To 5
            On Error Resume Next
            delete_InitClient2 = m_DeviceSrv.IsReady()
            On Error GoTo 0
            If delete_InitClient2 Then Exit For
            System.Threading.Thread.Sleep(1000)
        Next

        Exit Function
L0:
        Common.DealError(Err.Description & " @ devOutlook.InitClient")
        Resume Next
    End Function

#Region " Plumbing "

#Region " Events "

    Public Property State() As String Implements Interfaces.IDevice.State
        Get
            ' Reading State may start or reconnect the server; MISSING means the server could not
            ' be reached. Assignments are ignored.
            If CheckClient() = False Then Return "MISSING"
            Return CStr(m_DeviceSrv.GetProperty("State"))
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' DeviceEvent and PendingEvent are both raised under syncDeviceEvent, so their handlers never
    ''' run concurrently for one instance.
    ''' </summary>
    Public Event DeviceEvent(ByVal xPacket As dbPacket) Implements Interfaces.IDevice.DeviceEvent
    Public Event PendingEvent(ByVal oResult As UCClient.dbResult) Implements Interfaces.IDevice.PendingEvent
#End Region

#Region " Plumbing "
    ''' <summary>
    ''' Set by InitializeBase from the configuration or a new GUID, and stamped as AccountId on each
    ''' event packet that lacks one.
    ''' </summary>
    Protected m_Id As String = ""
    Public Property Id() As String Implements UCClient.Interfaces.IDevice.Id
        Get
            Return m_Id
        End Get
        Set(ByVal Value As String)
            m_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Last state published by PostStateEvent, kept upper-cased so that repeating the same state is
    ''' suppressed.
    ''' </summary>
    Protected m_State As String = "MISSING"
    Protected m_UserState As String = "UNKNOWN"
    Protected m_Error As String
    ''' <summary>
    ''' Current configuration; InitializeBase replaces it, and CheckClient replays it into a
    ''' restarted server.
    ''' </summary>
    Protected m_Config As New UCClient.dbPacket("Configuration")
    Protected m_Ready As Boolean = False
    Protected m_ConfigChanged As Boolean = False
    ''' <summary>
    ''' In-memory log rows appended by AppendLog and never trimmed here.
    ''' </summary>
    Protected m_Log As New UCClient.dbPacket("Log")
    ''' <summary>
    ''' AddCallActions reads this to drop unsupported actions; a missing entry falls back to the
    ''' default each check supplies.
    ''' </summary>
    Protected m_Capabilities As New UCClient.dbPacket("Capabilities")
    Protected m_Location As New UCClient.dbPacket("Location")
    ''' <summary>
    ''' Sequence number for outgoing events, cycling through 1 to 100000.
    ''' </summary>
    Private EventNo As Integer = 0
    Private m_Disabled As Boolean = False
    Public Property Disabled() As Boolean Implements UCClient.Interfaces.IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(ByVal Value As Boolean)
            m_Disabled = Value
        End Set
    End Property
    ''' <summary>
    ''' When False, an ONHOOK state clears every connection from the table.
    ''' </summary>
    Private m_MultiDev As Boolean = False
    ''' <summary>
    ''' These connection ids are recomputed by SetActiveConnection after each connection event.
    ''' </summary>
    Private m_ActiveConnectionId As String = ""
    Private m_RingingConnectionId As String = ""
    Private m_HeldConnectionId As String = ""
    Private m_ConnectedConnectionId As String = ""
    Public ReadOnly Property ActiveConnectionId() As String
        Get
            Return m_ActiveConnectionId
        End Get
    End Property
    Public ReadOnly Property RingingConnectionId() As String
        Get
            Return m_RingingConnectionId
        End Get
    End Property
    Public ReadOnly Property HeldConnectionId() As String
        Get
            Return m_HeldConnectionId
        End Get
    End Property
    Public ReadOnly Property ConnectedConnectionId() As String
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property
    Private m_LastMeetingId As String = ""
    Private m_Meeting As New UCClient.dbPacket
    ''' <summary>
    ''' Connection table: PostConnectionEvent never fills slot 0, slots 1 and up hold connections,
    ''' and a slot whose Connection has an empty Id is free for reuse.
    ''' </summary>
    Private Connections(0) As Connection
    Private syncDeviceEvent As New Object

    Public Function GetConnection(ByVal ConnectionId As String) As Connection
        Return GetConnection(ConnectionId, "")
    End Function
    ''' <summary>
    ''' A ConnectionId of "*" or empty asks for the first connection whose state appears in the
    ''' comma-separated State list, or any connection when State is empty; both ByRef arguments
    ''' receive the matched id and state. Example: State "RINGING,HELD" matches a HELD connection
    ''' because "HELD," occurs in "RINGING,HELD,".
    ''' </summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
        On Error GoTo L0

        If ConnectionId = "*" Then ConnectionId = ""

        SyncLock Connections.SyncRoot
            Dim oConnection As Connection
            For Each oConnection In Connections
                If oConnection IsNot Nothing AndAlso Len(oConnection.Id) > 0 Then
                    If oConnection.Id = ConnectionId Then
                        ConnectionId = oConnection.Id
                        State = oConnection.Value("State")
                        ' The caller receives a new Connection built from a clone that has an
                        ' Actions subpacket added.
                        Dim xConn As UCClient.dbPacket = oConnection.Clone()
                        AddCallActions(xConn)
                        Return New Connection(xConn)
                    ElseIf Len(ConnectionId) = 0 AndAlso (InStr(State & ",", oConnection.Value("State") & ",", CompareMethod.Text) Or Len(State) = 0) Then
                        ConnectionId = oConnection.Id
                        State = oConnection.Value("State")
                        Dim xConn As UCClient.dbPacket = oConnection.Clone()
                        AddCallActions(xConn)
                        Return New Connection(xConn)
                    End If
                End If
            Next
        End SyncLock
        Return Nothing

        Exit Function
L0:
        Common.DealError(Err.Description & " @ GetConnection")
        Resume Next
    End Function
    ''' <summary>
    ''' Stores the configuration unless it equals the current one. A missing or invalid packet is
    ''' replaced by an empty Configuration packet, and the Id comes from the packet or a new GUID.
    ''' </summary>
    Friend Function InitializeBase(ByVal Config As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo L0

        If m_Config IsNot Nothing AndAlso m_Config.Equals(Config) Then Return New UCClient.dbResult("SUCCESS")
        m_Config = Config
        m_ConfigChanged = True
        If m_Config Is Nothing OrElse m_Config.Valid = False Then m_Config = New UCClient.dbPacket("Configuration")
        m_Id = m_Config.Value("Id", GetGuid())
        AppendLog("Initializing")

        Return New UCClient.dbResult("SUCCESS")

        Exit Function
L0:
        Common.DealError(Err.Description & " @ InitializeBase")
        Resume Next
    End Function
    ''' <summary>
    ''' iIndex is 1-based and counts only occupied slots, matching ConnectionIndex; an index out of
    ''' range gives Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Integer) As Connection
        On Error GoTo L0

        Dim oConnection As Connection
        Dim iCount As Integer = 0
        For Each oConnection In Connections
            If oConnection IsNot Nothing AndAlso Len(oConnection.Id) > 0 Then
                iCount += 1
                If iCount = iIndex Then
                    Dim xConn As UCClient.dbPacket = oConnection.Clone()
                    AddCallActions(xConn)
                    Return New Connection(xConn)
                End If
            End If
        Next
        Return Nothing

        Exit Function
L0:
        Common.DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
    End Function
    Public ReadOnly Property ConnectionsCount() As Integer
        Get
            On Error GoTo L0

            Dim oConnection As Connection
            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot
                For Each oConnection In Connections
                    If oConnection IsNot Nothing AndAlso Len(oConnection.Id) > 0 Then iCount += 1
                Next
            End SyncLock
            Return iCount

            Exit Property
L0:
            Common.DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
        End Get
    End Property
    ''' <summary>
    ''' Default property giving the 1-based position of sId among the occupied slots; an unknown id
    ''' returns Nothing, which converts to 0.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer
        Get
            On Error GoTo L0

            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot
                Dim oConnection As Connection
                For Each oConnection In Connections
                    If oConnection IsNot Nothing Then
                        If Len(oConnection.Id) > 0 Then
                            iCount += 1
                            If oConnection.Id = sId Then Return iCount
                        End If
                    End If
                Next
            End SyncLock
            Return Nothing

            Exit Property
L0:
            Common.DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
        End Get
    End Property
    ''' <summary>
    ''' Wraps sEvent as a private event: Event is set to "Private" and the actual name goes under
    ''' Private\Event.
    ''' </summary>
    Private Sub PostPrivateEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        On Error GoTo L0

        If Vars Is Nothing Then Vars = New UCClient.dbPacket("Packet")
        ' EventNo wraps after 100000: 99999 becomes 100000, and the next event gets 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "Private"
        Vars.Value("Private\Event") = sEvent
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Generic event whose Event field carries sEvent directly; Vars may be Nothing for an event
    ''' without data.
    ''' </summary>
    Friend Sub PostEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        On Error GoTo L0

        If Vars Is Nothing Then Vars = New UCClient.dbPacket()
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Logs the error and raises an ERROR event whose Text is the message after QT.
    ''' </summary>
    Friend Sub PostEventError(ByVal sError As String)
        On Error GoTo L0

        Dim oEvent As New UCClient.dbPacket()

        sError = QT(sError)
        AppendLog(QT("Error:") & " " & sError)

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        oEvent.Value("EventNo") = EventNo
        oEvent.Value("Event") = "ERROR"
        oEvent.Value("Text") = sError
        If Len(oEvent.Value("AccountId")) = 0 Then oEvent.Value("AccountId") = m_Id
        RaiseDeviceEvent(oEvent)

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostEventError")
        Resume Next
    End Sub
    Private Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sUserState As String = "")
        On Error GoTo L0

        ' A state equal to the stored one after upper-casing raises nothing, which filters out
        ' repeated updates.
        If m_State = UCase(sDeviceState) Then Exit Sub

        Dim Vars As New UCClient.dbPacket("Packet")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "STATEUPDATE"

        m_State = UCase(sDeviceState)
        Vars.Value("State") = m_State
        ' UserState is overwritten on every change and becomes empty when none is passed.
        m_UserState = UCase(sUserState)
        Vars.Value("UserState") = m_UserState
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        'Remove all the Connections if device is Onhook
        If sDeviceState = "ONHOOK" AndAlso m_MultiDev = False AndAlso UBound(Connections) > 0 Then
            SyncLock Connections.SyncRoot
                Dim oConnection As Connection
                For Each oConnection In Connections
                    ' Each connection reporting Valid() is announced with CONNECTIONREMOVE,
                    ' carrying its stored fields, before the table is reset.
                    If oConnection IsNot Nothing AndAlso oConnection.Valid() Then
                        Dim xPacket As dbPacket = oConnection.Clone()
                        xPacket.Value("AccountId") = m_Id
                        xPacket.Value("Event") = "CONNECTIONREMOVE"
                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        xPacket.Value("EventNo") = EventNo
                        RaiseDeviceEvent(xPacket)
                    End If
                Next
                ' The table shrinks back to slot 0 alone, so numbering restarts from slot 1.
                ReDim Preserve Connections(0)
            End SyncLock
        End If
        ' STATEUPDATE is raised after any removals, so listeners see the calls disappear before
        ' the new state arrives.
        RaiseDeviceEvent(Vars)

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostStateEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Merges an update for one connection into the table and republishes the merged connection.
    ''' CLEARED removes it, a state starting with "_" becomes a private event that leaves the stored
    ''' state untouched, and any other state produces CONNECTIONUPDATE.
    ''' </summary>
    Private Sub PostConnectionEvent(ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        On Error GoTo L0

        Dim bCallerChanged As Boolean
        Dim bCalledChanged As Boolean

        ' An empty id cannot be matched to a slot, so the update is ignored.
        If Len(ConnId) = 0 Then Exit Sub
        If Vars Is Nothing Then Vars = New UCClient.dbPacket()

        If UCase(sState) = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = sState
            sState = ""
        Else
            Vars.Value("Event") = "CONNECTIONUPDATE"
            Vars.Value("State") = sState
        End If

        ' A bare Number moves to Call\CallerTel for Ringing or Queued states and to Call\CalledTel
        ' otherwise; e.g. Number 100 with state Connected becomes Call\CalledTel 100, and Number
        ' is then blanked.
        Dim sNumber As String = Vars.Value("Number")
        If Len(sNumber) > 0 Then
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sNumber
            Else
                Vars.Value("Call\CalledTel") = sNumber
            End If
            Vars.Value("Number") = ""
        End If

        Dim i As Integer
        SyncLock Connections.SyncRoot

            If Len(ConnId) > 0 Then
                Dim iNewIndex As Integer = 0
                ' Scans slots 1 and up for the id while remembering the first free slot; i ends
                ' past UBound when the id is absent.
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then Exit For
                    If iNewIndex = 0 AndAlso Len(Connections(i).Id) = 0 Then iNewIndex = i
                Next
                If i > UBound(Connections) Then
                    ' Clearing a connection that is not in the table is dropped without an event.
                    If UCase(sState) = "CLEARED" Then Exit Sub
                    If iNewIndex > 0 Then
                        i = iNewIndex
                    Else
                        ' With no free slot, the table grows by one and the new connection goes at
                        ' the end.
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If
                    Connections(i).Value("Id") = ConnId
                    Connections(i).Value("_LocalStart") = Now
                    ' Direction is inferred from the first state seen: DIALTONE, DIALING or
                    ' RINGBACK mean O, RINGING means I, and any other state leaves it unset.
                    If Connections(i).HasValue("Direction") = False Then
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK" : Connections(i).Value("Direction") = "O" 'Outbound
                            Case "RINGING" : Connections(i).Value("Direction") = "I" 'Inbound
                        End Select
                    End If
                End If
            End If

            If Vars.Value("Event") = "CONNECTIONUPDATE" Then

                ' The stored caller contact is replaced only when the telephone, foreign id or
                ' name differs, or Refresh is set; otherwise control skips to the called side. The
                ' defaults "#" and "@@@" make a value missing on one side compare unequal to a
                ' present one: a new Tel 200 with no stored Tel compares 200 with "#" and counts
                ' as a change.
                sNumber = Vars.Value("Call\CallerContact\Tel")
                If Len(sNumber) > 0 AndAlso Connections(i).Value("Call\CallerContact\Tel", "#") <> sNumber Then
                ElseIf Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") Then
                ElseIf Vars.Value("Call\CallerContact\Name", "@@@") <> Connections(i).Value("Call\CallerContact\Name", "@@@") Then
                ElseIf IsTrue(Vars.Value("Refresh")) Then
                Else
                    GoTo L1
                End If
                Connections(i).SubPacket("Call").Remove("CallerContact")
                Select Case Vars.Value("Call\CallerContact\ClassType").ToString()
                    Case "CI", "CU"
                    Case Else : bCallerChanged = True
                End Select

L1:
                ' The called side follows the same rule, but only when the update carries a called
                ' telephone number.
                sNumber = Vars.Value("Call\CalledContact\Tel")
                If Len(sNumber) > 0 Then
                    If Connections(i).Value("Call\CalledContact\Tel", "#") <> sNumber Then
                    ElseIf Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") Then
                    ElseIf Vars.Value("Call\CalledContact\Name", "@@@") <> Connections(i).Value("Call\CalledContact\Name", "@@@") Then
                    ElseIf IsTrue(Vars.Value("Refresh")) Then
                    Else
                        GoTo L2
                    End If
                    Connections(i).SubPacket("Call").Remove("CalledContact")
                    Select Case Vars.Value("Call\CalledContact\ClassType").ToString()
                        Case "CI", "CU"
                        Case Else : bCalledChanged = True
                    End Select
                End If

            End If

L2:
            ' When the stored contact has an Icon, the incoming DisplayName is blanked; a missing
            ' DisplayTel defaults to the Tel value.
            If Connections(i).HasValue("Call\CallerContact\Icon") Then Vars.Value("Call\CallerContact\DisplayName") = ""
            If Connections(i).HasValue("Call\CalledContact\Icon") Then Vars.Value("Call\CalledContact\DisplayName") = ""
            If Vars.HasValue("Call\CallerContact\DisplayTel") = False Then Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            If Vars.HasValue("Call\CalledContact\DisplayTel") = False Then Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")

            ' Vars is then rebuilt from the merged connection, so the event carries every stored
            ' field, not only those present in the update.
            Connections(i).Merge(Vars)
            Vars = Connections(i).Clone()
            ' A private update has an empty sState, so the event reports the stored state instead
            ' of changing it.
            If Len(sState) Then
                Connections(i).Value("State") = sState
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If
            Vars.Value("ConnectionId") = ConnId
            ' A cleared slot is replaced by an empty Connection, which frees it for reuse by the
            ' scan above.
            If UCase(sState) = "CLEARED" Then
                Connections(i) = New Connection
            End If
        End SyncLock
        ' The active, ringing, held and connected ids are recomputed before the actions are built,
        ' because AddCallActions reads them.
        SetActiveConnection()
        AddCallActions(Vars)
        ' Reset=1 marks the clearing of a call that leaves no active connection.
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then Vars.Value("Reset") = "1"

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub
    Private Sub RaiseDeviceEvent(ByVal Vars As UCClient.dbPacket)
        On Error GoTo L0

        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the Actions subpacket for a connection from its state. Each entry is either "Text" or
    ''' "Text,Code"; plain text becomes a code named by the text with spaces removed. Example for id
    ''' c1 in CONNECTED: "Hold" gives Hold(,ConnectionId=c1), and "Consult,MakeCall(Consult)" gives
    ''' text Consult with code MakeCall(Consult,ConnectionId=c1).
    ''' </summary>
    Private Sub AddCallActions(ByRef xPacket As UCClient.dbPacket)
        On Error GoTo L0

        Dim sCommands As String
        Dim sEntry As String
        Dim sCode As String
        Dim oSubPacket As UCClient.dbPacket
        Dim oActPacket As New UCClient.dbPacket("Actions")
        Dim sId As String = xPacket.Id
        Dim sState As String = UCase(xPacket.Value("State"))
        Dim sDirection As String = ""
        If xPacket.HasValue("Direction") = False Then
            Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK" : xPacket.Value("Direction") = "O" 'Outbound
                Case "RINGING" : xPacket.Value("Direction") = "I" 'Inbound
            End Select
        End If

        Select Case sState
            Case "DIALBACK"
                sCommands = "Answer;Hangup"
            Case "COMPLETED"
                sCommands = "Edit call"
            Case "CONFERENCED", "CONNECTED"
                sCommands = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Feature,MakeCall(Feature);SendDigits"
            Case "DIALTONE"
                sCommands = "Make call;Hangup"
            Case "DISCONNECTED"
                sCommands = "Hangup"
            Case "HELD"
                sCommands = "Unhold;Make call"
            Case "RINGING"
                sCommands = "Answer;Deflect,MakeCall(Deflect);"
                ' When the Answer capability is off, an incoming call offers only Deflect.
                If IsFalse(m_Capabilities.Value("Answer", "1")) Then
                    sCommands = "Deflect,MakeCall(Deflect);"
                End If
            Case "HELDXFER"
                sCommands = "Cancel;Make call"
            Case Else
                sCommands = "Hangup"
        End Select

        ' While a call is held, a dialing or ringback connection offers Cancel and Complete, a
        ' connected non-inbound one also offers Conference, and every action code carries
        ' HeldConnectionId.
        If Len(m_HeldConnectionId) > 0 Then
            Select Case sState
                Case "CONNECTED"
                    If xPacket.Value("Direction") <> "I" Then sCommands = "Cancel;Complete;Conference;"
                Case "DIALING", "RINGBACK" : sCommands = "Cancel;Complete;"
            End Select
            sDirection = ",HeldConnectionId=" & m_HeldConnectionId
        End If

        'Remove unsupported features from the actions
        If IsFalse(m_Capabilities.Value("CallFeature", "No")) Then
            ' Each capability that is switched off removes its command text; the defaults make
            ' CallFeature off unless enabled, and the other capabilities on unless disabled.
            sCommands = Replace(sCommands, "Feature,MakeCall(Feature);", "")
        End If
        If IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then
            sCommands = Replace(sCommands, "Transfer,MakeCall(Transfer);", "")
        End If
        If IsFalse(m_Capabilities.Value("Conference", "Yes")) Then
            sCommands = Replace(sCommands, "Conference;", "")
        End If
        If IsFalse(m_Capabilities.Value("SendDTMF", "Yes")) Then
            sCommands = Replace(sCommands, "SendDigits", "")
        End If
        If IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then
            sCommands = Replace(sCommands, "Deflect,MakeCall(Deflect);", "")
        End If
        For Each sEntry In sCommands.Split(";")
            ' Empty entries come from trailing semicolons and removed commands, and are skipped.
            If Len(sEntry) = 0 Then Continue For
            oSubPacket = New UCClient.dbPacket("Action")
            If InStr(sEntry, ",") > 0 Then
                sCode = Mid(sEntry, InStr(sEntry, ",") + 1)
                sEntry = Left(sEntry, InStr(sEntry, ",") - 1)
                ' The connection id, plus the held id if there is one, is inserted before the
                ' closing parenthesis of the supplied code.
                sCode = Replace(sCode, ")", ",ConnectionId=" & sId & sDirection & ")")
            Else
                sCode = Replace(sEntry, " ", "") & "(,ConnectionId=" & sId & sDirection & ")" 'Make sure the Id spaces are removed
            End If
            oSubPacket.Value("Text") = sEntry
            oSubPacket.Value("Picture") = Common.Proper(sEntry) & "16"
            oSubPacket.Value("Action") = sCode
            oActPacket.Append(oSubPacket)
        Next
        ' HangupConnectionId is the connected call when there is one; otherwise it is the active
        ' call, or empty when the active call is the ringing one. Example: with only b ringing and
        ' active, it is empty; with a connected, it is a.
        oActPacket.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId = m_ActiveConnectionId, "", m_ActiveConnectionId))
        oActPacket.Value("HoldConnectionId") = m_ConnectedConnectionId
        oActPacket.Value("UnholdConnectionId") = m_HeldConnectionId
        oActPacket.Value("AnswerConnectionId") = m_RingingConnectionId
        xPacket.SubPacket("Actions") = oActPacket

        Exit Sub
L0:
        Common.DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next
    End Sub
    ''' <summary>
    ''' Completes a request answered earlier with PENDING: the result receives the pending id, an
    ''' empty RequestId and the account id, and is raised under the same lock as DeviceEvent.
    ''' </summary>
    Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As UCClient.dbResult = Nothing)
        On Error GoTo L0

        If Result Is Nothing Then Result = New UCClient.dbResult
        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""
        If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ PostPendingEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Derives the id fields from the table. The last CONNECTED and last RINGING connections found
    ''' are kept, HELDXFER overrides HELD, and the first connection in any other state is the
    ''' fallback. The active id prefers ringing, then connected, then that fallback, then held; e.g.
    ''' a CONNECTED and b RINGING give active b and connected a.
    ''' </summary>
    Private Sub SetActiveConnection()
        On Error GoTo L0

        Dim Hold As String = ""
        Dim Ringing As String = ""
        Dim NewActive As String = ""
        Dim Connected As String = ""
        SyncLock Connections.SyncRoot
            For Each oConnection As Connection In Connections
                If oConnection Is Nothing Then Continue For
                Select Case oConnection.State
                    Case "CONNECTED" : Connected = oConnection.Id
                    Case "RINGING" : Ringing = oConnection.Id
                    Case "HELDXFER" : Hold = oConnection.Id
                    Case "HELD" : If Len(Hold) = 0 Then Hold = oConnection.Id
                    Case Else : If Len(NewActive) = 0 Then NewActive = oConnection.Id
                End Select
            Next
        End SyncLock

        If Len(Connected) > 0 Then NewActive = Connected
        If Len(Ringing) > 0 Then NewActive = Ringing
        m_RingingConnectionId = Ringing
        m_HeldConnectionId = Hold
        m_ConnectedConnectionId = Connected
        m_ActiveConnectionId = NewActive
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId

        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next
    End Sub
    ''' <summary>
    ''' Appends a row stamped with the time to tenths of a second to m_Log and echoes the text to
    ''' the diagnostics output.
    ''' </summary>
    Protected Sub AppendLog(ByVal sText As String)
        On Error GoTo L0

        Dim oRow As New UCClient.dbPacket("Row")
        oRow.Value("Time") = Format(Now, "HH:mm:ss.f")
        oRow.Value("Data") = sText
        DiagnosticsOutput("Log: " & sText)
        m_Log.Append(oRow)
        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
    End Sub

    ''' <summary>
    ''' Keeps digits, * and #. With AllowSpace, any of . ( ) + is also kept when the next non-blank
    ''' character is a digit, and a run of spaces collapses to one, never at the start. Example: "+1
    ''' (55)" gives "+1 (55" with AllowSpace and "155" without.
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        On Error GoTo L0

        DigitsOnly = ""
        While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then
                DigitsOnly = DigitsOnly & Left(Txt, 1)
            ElseIf AllowSpace And InStr(".()+", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then
                DigitsOnly = DigitsOnly & Left(Txt, 1)
            End If
            If AllowSpace And Left(Txt, 1) = " " And Right(" " & DigitsOnly, 1) <> " " Then
                DigitsOnly = DigitsOnly & " "
            End If
            Txt = Mid(Txt, 2)
        End While

        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Device.DigitsOnly")
        Resume Next
    End Function
    ''' <summary>
    ''' The name comes from ContactName, then Contact, then Name, and the company from CompanyName,
    ''' then Company. Example: Ann and Acme give "Ann, Acme"; a company alone gives the company;
    ''' neither gives an empty string.
    ''' </summary>
    Private Function GetDisplayName(ByVal Contact As UCClient.dbPacket) As String
        On Error GoTo L0

        Dim sName As String = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        Dim sCompany As String = Contact.Value("CompanyName", Contact.Value("Company"))
        If Len(sName) > 0 And Len(sCompany) > 0 Then Return sName & ", " & sCompany
        If Len(sName) > 0 Then Return sName
        Return sCompany

        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Device.GetDisplayName")
        Resume Next
    End Function
    ''' <summary>
    ''' Reads a field from the first stored connection with this id; an unknown id returns Nothing.
    ''' </summary>
    Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String
        On Error GoTo L0

        SyncLock Connections.SyncRoot
            For Each Item As Connection In Connections
                If Item IsNot Nothing AndAlso Item.Id = ConnId Then
                    Return Item.Value(sValueName)
                End If
            Next
        End SyncLock
        Exit Function
L0:
        Common.DealError(Err.Description & " @ GetConnectionValue")
        Resume Next
    End Function
    ''' <summary>
    ''' Writes into the stored connection itself, unlike GetConnection, whose result is built from a
    ''' clone; an unknown id changes nothing.
    ''' </summary>
    Public Sub SetConnectionValue(ByVal ConnId As String, ByVal sValueName As String, ByVal sValue As String)
        On Error GoTo L0

        SyncLock Connections.SyncRoot
            For Each Item As Connection In Connections
                If Item IsNot Nothing AndAlso Item.Id = ConnId Then
                    Item.Value(sValueName) = sValue
                    Exit For
                End If
            Next
        End SyncLock
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ SetConnectionValue")
        Resume Next
    End Sub
#End Region

#End Region
End Class
