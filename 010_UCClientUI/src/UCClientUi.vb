Imports System.IO
Imports System.Threading
Imports UCClient.Interfaces

''' <summary>The UI module: the session, the devices the settings name and their aggregate, the
''' translation, branded forms, event applications and the helpers the windows share.</summary>
Public Module UCClientUi

    Public gSession As Session = Nothing
    Public gDevice As Device = Nothing
    Public gDeviceMode As String = "MACHINE"
    Public gAddressBooks As dbPacket = New dbPacket("AddressBooks")
    Public gTrayMenu As TrayMenu = Nothing
    Public gTranslate As New Translation()
    Public gAccounts As New AccountManagement("IDevice")
    Public gxAddins As dbPacket = Nothing
    Public gfrmDial As Object = Nothing
    Public m_ActiveThreads As String = ","
    Public Touch As Boolean = False
    Public ReadOnly RingTimer As New RingClock()

    Public Delegate Sub Delegate_PendingEvent(ByVal Result As dbResult)

    Public Enum SoundType
        Ringing
        Message
    End Enum

    Private m_Settings As dbPacket = New dbPacket("Configuration")
    Private ReadOnly m_Players As New Dictionary(Of SoundType, Media.SoundPlayer)

    ''' <summary>The main device: every loaded account as one.</summary>
    Public ReadOnly Property Device() As Device
        Get
            Return gDevice
        End Get
    End Property

#Region " Start "
    ''' <summary>Loads branding and the translation, connects the session to Machine\Server and
    ''' loads each device configured under &lt;DeviceMode&gt;\Devices. With a tray still to be set up (the
    ''' program's start), the devices load once its window is up and the form being made is done: their
    ''' first events (an unread message) then reach the tray, which opens their windows on its thread.</summary>
    Public Sub Initialize(ByVal sAppName As String, ByVal sMode As String, ByVal xSettings As dbPacket, ByVal bReload As Boolean)
        On Error GoTo Error_Handler
        If gAppName = "" Then gAppName = sAppName
        If gAppDisplayName = "" Then gAppDisplayName = sAppName
        LoadBranding()
        gTranslate = New Translation(sAppName, CStr(xSettings.Value("User\Language")))
        If gDevice Is Nothing Then gDevice = New Device()
        If gTrayMenu IsNot Nothing AndAlso Not gTrayMenu.IsHandleCreated Then
            LoadDevicesWhenTrayIsUp(xSettings, sMode)
            Exit Sub
        End If
        LoadDevices(xSettings, sMode)
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.Initialize")
        Resume Next
    End Sub

    ''' <summary>Applies new settings: the devices are loaded again.</summary>
    Public Sub Reinitialize(ByVal xConfig As dbPacket)
        On Error GoTo Error_Handler
        For Each oDevice As IDevice In gAccounts.ToList()
            oDevice.Unload()
            gDevice.RemoveAccount(oDevice)
            AccountManagementGlobal.Unregister(oDevice)
        Next
        If gSession IsNot Nothing Then gSession.Close()
        gSession = Nothing
        LoadDevices(xConfig, Common.GetSetting("Machine\Mode", "CRM"))
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.Reinitialize")
        Resume Next
    End Sub

    Private Sub LoadDevicesWhenTrayIsUp(ByVal xSettings As dbPacket, ByVal sMode As String)
        Dim oUp As EventHandler = Nothing
        oUp = Sub()
                  RemoveHandler gTrayMenu.HandleCreated, oUp
                  gTrayMenu.BeginInvoke(Sub() LoadDevices(xSettings, sMode))
              End Sub
        AddHandler gTrayMenu.HandleCreated, oUp
    End Sub

    Private Sub LoadDevices(ByVal xSettings As dbPacket, ByVal sMode As String)
        On Error GoTo Error_Handler
        m_Settings = xSettings
        gDeviceMode = UCase(CStr(xSettings.Value("Machine\DeviceMode", "MACHINE")))
        Dim sServer As String = CStr(xSettings.Value("Machine\Server"))
        If gSession Is Nothing Then gSession = New Session()
        If sServer <> "" AndAlso Not gSession.Connected Then
            Dim bSimple As Boolean = UCase(CStr(xSettings.Value("Machine\UserMode"))) = "SIMPLE"
            Dim Result As dbResult = gSession.AutoConnect(sServer, sAppNameOf(), If(bSimple, CStr(xSettings.Value("User\Username")), ""), If(bSimple, CStr(xSettings.Value("User\Password")), ""), sMode)
            If Not Result.Success Then DealError(Result.ErrorCode & " " & Result.ErrorText & "  @  UCClientUi.LoadDevices " & sServer)
        End If

        For Each xDevice As dbPacket In xSettings.SubPacket(gDeviceMode & "\Devices").SubPackets
            If IsTrue(xDevice.Value("Disabled")) Then Continue For
            Dim sType As String = CStr(xDevice.Value("ShortName"))
            Dim sFile As String = CStr(xDevice.Value("Filename", Split(sType, ".")(0) & ".dll"))
            Dim oDevice As IDevice = CType(CreateNetObjectFrom(Path.Combine(Path.GetDirectoryName(GetType(TrayMenu).Assembly.Location), sFile), sType), IDevice)
            If oDevice Is Nothing Then
                DealError("No device " & sType & " in " & sFile & "  @  UCClientUi.LoadDevices")
                Continue For
            End If
            oDevice.SetProperty("Translation", gTranslate)
            oDevice.SetProperty("Branding", libBranding.Branding)
            If gSession.Connected Then oDevice.SetProperty("Session", gSession)
            Dim xConfig As dbPacket = xDevice.Clone("Configuration")
            If xConfig.Value("Id") = "" Then xConfig.Value("Id") = xDevice.Name
            If xConfig.Value("Server") = "" Then xConfig.Value("Server") = sServer
            ' each device is registered by its id: the add-ins take theirs from here
            oDevice.Id = CStr(xConfig.Value("Id"))
            oDevice.Initialize(xConfig)
            AccountManagementGlobal.Register(oDevice)
            gDevice.AddAccount(oDevice)
            Dim Result As dbResult = oDevice.Load()
            If Not Result.Success Then DealError(sType & ": " & Result.ErrorCode & " " & Result.ErrorText & "  @  UCClientUi.LoadDevices")
        Next
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.LoadDevices")
        Resume Next
    End Sub

    Private Function sAppNameOf() As String
        Return If(gAppName = "", "UCClient", gAppName)
    End Function

    ''' <summary>Opens the settings dialog on the calling thread; its result carries User and Machine.</summary>
    Public Function Configure(ByVal sPage As String, ByVal xConfig As dbPacket) As dbResult
        Using oForm As New frmConfig()
            Return oForm.AttemptConfigure(sPage, xConfig)
        End Using
    End Function
#End Region

#Region " Translation "
    Public Function Translate(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        Return gTranslate.Translate(sText, bAccelerator, sP1, sP2)
    End Function

    ''' <summary>Translates a form or control and lays it out right to left where the language is.</summary>
    Public Sub Translate(ByVal oControl As Control)
        gTranslate.TranslateComponent(oControl)
        oControl.RightToLeft = gTranslate.RightToLeft
    End Sub

    Public Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        Return gTranslate.Translate(sText, bAccelerator, sP1, sP2)
    End Function
#End Region

#Region " Actions "
    ''' <summary>The value of Name= in "Action(Name=Value,Other=...)"; "" when absent.</summary>
    Public Function GetParam(ByVal sCommand As String, ByVal sName As String) As String
        Dim i As Integer = InStr(1, sCommand, sName & "=", CompareMethod.Text)
        While i > 1 AndAlso Not "(,;".Contains(Mid(sCommand, i - 1, 1))
            i = InStr(i + 1, sCommand, sName & "=", CompareMethod.Text)
        End While
        If i = 0 Then Return ""
        Dim sValue As String = Mid(sCommand, i + Len(sName) + 1)
        Dim iEnd As Integer = sValue.IndexOfAny(New Char() {","c, ")"c})
        Return If(iEnd < 0, sValue, sValue.Substring(0, iEnd))
    End Function

    ''' <summary>Sets the user's availability on every device: a full name (Available, Busy, Away,
    ''' Unavailable, None) or its first four letters.</summary>
    Public Sub SetUserState(ByVal sState As String)
        On Error GoTo Error_Handler
        Dim sFull As String = ""
        For Each sName As String In New String() {"AVAILABLE", "BUSY", "AWAY", "UNAVAILABLE", "NONE"}
            If Len(sState) >= 4 AndAlso sName.StartsWith(UCase(sState)) Then sFull = sName
        Next
        If sFull = "" Then Exit Sub
        If gDevice IsNot Nothing Then gDevice.SetProperty("UserState", If(sFull = "NONE", "", Proper(sFull)))
        If gTrayMenu IsNot Nothing Then gTrayMenu.SetUserState(sFull)
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.SetUserState")
        Resume Next
    End Sub

    ''' <summary>Runs an event application: when its Condition (Path=Value pairs, all to match) holds
    ''' for the call, its Application starts with Parameters in which %Path% stands for the call's value.</summary>
    Public Sub DoAppAction(ByVal sAction As String, ByVal xApplication As dbPacket, ByVal xConnection As dbPacket)
        Try
            If xConnection Is Nothing Then xConnection = New dbPacket()
            For Each xCondition As dbPacket In New dbPacket("Condition", CStr(xApplication.Value("Condition"))).SubPackets
                If Not String.Equals(CStr(xConnection.Value(xCondition.Name)), xCondition.InnerText, StringComparison.OrdinalIgnoreCase) Then Return
            Next
            Dim xCall As dbPacket = xConnection
            Dim sParameters As String = Text.RegularExpressions.Regex.Replace(CStr(xApplication.Value("Parameters")), "%([^%]+)%", Function(m) CStr(xCall.Value(m.Groups(1).Value)))
            Process.Start(New ProcessStartInfo(CStr(xApplication.Value("Application")), sParameters) With {.UseShellExecute = False})
        Catch ex As Exception
            DealError(ex.Message & "  @  UCClientUi.DoAppAction " & sAction)
        End Try
    End Sub
#End Region

#Region " Forms, pictures and sounds "
    ''' <summary>Shows a form with the branding picture as its face.</summary>
    Public Sub ShowBrandedForm(ByVal oForm As Form, ByVal oImage As Image, ByVal bTopMost As Boolean)
        On Error GoTo Error_Handler
        If oImage IsNot Nothing Then
            oForm.BackgroundImage = oImage
            oForm.BackgroundImageLayout = ImageLayout.Stretch
        End If
        oForm.TopMost = bTopMost
        oForm.Show()
        oForm.BringToFront()
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.ShowBrandedForm")
        Resume Next
    End Sub

    Public Sub HideBrandedForm(ByVal oForm As Form)
        On Error Resume Next
        oForm.Hide()
    End Sub

    Public Function CheckOverlap(ByVal a As Rectangle, ByVal b As Rectangle) As Boolean
        Return a.IntersectsWith(b)
    End Function

    ''' <summary>The picture of an entity's state: "&lt;Folder&gt;&lt;State&gt;&lt;Size&gt;" (size 16 unless 32),
    ''' else the folder's own picture.</summary>
    Public Function EntityPicture(ByVal sFolder As String, ByVal sState As String, Optional ByVal iSize As Integer = 16) As Image
        Dim sSize As String = If(iSize = 32, "32", "16")
        Return If(Resources.GetPicture(sFolder & Replace(sState, " ", "") & sSize), If(Resources.GetPicture(sFolder & sSize), My.Resources.Blank1))
    End Function

    ''' <summary>Plays a WAV file on the player of that sound type; sErr tells why it couldn't.</summary>
    Public Sub PlaySound(ByVal eType As SoundType, ByVal sFile As String, ByRef sErr As String)
        sErr = ""
        Try
            If sFile = "" Then Return
            If Not m_Players.ContainsKey(eType) Then m_Players(eType) = New Media.SoundPlayer()
            m_Players(eType).SoundLocation = sFile
            m_Players(eType).Load()
            m_Players(eType).Play()
        Catch ex As Exception
            sErr = ex.Message
        End Try
    End Sub
#End Region

#Region " Contact cache "
    Private Function ContactCacheFile() As String
        Return Path.Combine(SettingsFolder(), "ContactCache.xml")
    End Function

    ''' <summary>Keeps a call's contact (by its number) with the time it was last seen.</summary>
    Public Sub ContactCacheUpdate(ByVal xContact As dbPacket)
        On Error GoTo Error_Handler
        If xContact Is Nothing OrElse Not xContact.Valid() OrElse DigitsOnly(CStr(xContact.Value("Tel"))) = "" Then Exit Sub
        SyncLock m_Players
            Dim xCache As dbPacket = If(StringToPacket(If(File.Exists(ContactCacheFile()), File.ReadAllText(ContactCacheFile()), "")), New dbPacket("ContactCache"))
            Dim sKey As String = "T" & DigitsOnly(CStr(xContact.Value("Tel")))
            xCache.SubPacket(sKey, True) = xContact
            xCache.Value(sKey & "\LastSeen") = Now.ToString("s")
            Directory.CreateDirectory(SettingsFolder())
            File.WriteAllText(ContactCacheFile(), xCache.OuterXml)
        End SyncLock
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.ContactCacheUpdate")
        Resume Next
    End Sub

    ''' <summary>Drops the cached contacts last seen since the date.</summary>
    Public Sub ContactCacheClear(ByVal sDate As String)
        On Error GoTo Error_Handler
        SyncLock m_Players
            If Not File.Exists(ContactCacheFile()) Then Exit Sub
            Dim xCache As dbPacket = StringToPacket(File.ReadAllText(ContactCacheFile()))
            If xCache Is Nothing Then Exit Sub
            For Each xContact As dbPacket In xCache.SubPackets
                If CDate(xContact.Value("LastSeen", Date.MinValue)) < CDate(sDate) Then Continue For
                xContact.RemoveFromParent()
            Next
            File.WriteAllText(ContactCacheFile(), xCache.OuterXml)
        End SyncLock
        Exit Sub
Error_Handler:
        DealError(Err.Description & "  @  UCClientUi.ContactCacheClear")
        Resume Next
    End Sub
#End Region

End Module

Public Delegate Sub RingTimerTick(ByVal Quarter As Integer)

''' <summary>A tick every quarter second, counting 0 to 3, for the blinking of ringing calls.</summary>
Public Class RingClock
    Private ReadOnly m_Handlers As New List(Of RingTimerTick)
    Private m_Timer As Threading.Timer
    Private m_Quarter As Integer

    Public Sub AttachEvent(ByVal oHandler As RingTimerTick)
        SyncLock m_Handlers
            If Not m_Handlers.Contains(oHandler) Then m_Handlers.Add(oHandler)
            If m_Timer Is Nothing Then m_Timer = New Threading.Timer(AddressOf Tick, Nothing, 250, 250)
        End SyncLock
    End Sub

    Private Sub Tick(ByVal oState As Object)
        m_Quarter = (m_Quarter + 1) Mod 4
        Dim oHandlers As RingTimerTick()
        SyncLock m_Handlers
            oHandlers = m_Handlers.ToArray()
        End SyncLock
        For Each oHandler As RingTimerTick In oHandlers
            If TypeOf oHandler.Target Is Control AndAlso CType(oHandler.Target, Control).IsDisposed Then
                SyncLock m_Handlers
                    m_Handlers.Remove(oHandler)
                End SyncLock
                Continue For
            End If
            Try
                oHandler(m_Quarter)
            Catch ex As Exception
                DealError(ex.Message & "  @  RingClock.Tick")
            End Try
        Next
    End Sub
End Class
