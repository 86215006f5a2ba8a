' Shared state and helpers for the client: global forms, device and connection-export settings,
' image lookup, loading of DLLs from the program folder, the settings dialog and sound playback.
' Device events from the WithEvents `gDevice` go to `gDevice_DeviceEvent`. It hands connection
' changes to `EventAppAction` and `ConnApiUpdate`, then maps call states to user-configured
' actions run by `EventAction`. Each handler records per-connection flags in `gDevice`, so an
' action fires once per connection even when the same state is reported again. Work from other
' threads is marshalled onto the UI thread through `gfrmSplash`, which must exist before any event
' arrives.
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports UCClient
Imports UCClient.Interfaces

Module ClientApp

  Public gfrmPhone As frmPhone = New frmPhone()
  ''' <summary>
  ''' Declared WithEvents so `gDevice_DeviceEvent` is wired to whichever device is assigned here;
  ''' while it is Nothing no events are handled.
  ''' </summary>
  Public WithEvents gDevice As Device = Nothing
  Public gfrmSplash As frmSplash
  Public gDevMode As String = "User"
  Public gDemo As Boolean = False

  Public gConnApiDir As String = ""
  Public gConnApiFile As String = ""
  Public gConnApiMode As String = ""
  ''' <summary>
  ''' "*" selects the built-in tab-separated record in `ConnApiUpdate`. Any other value is a
  ''' template with %field% placeholders.
  ''' </summary>
  Public gConnApiFormat As String = "*"
  ''' <summary>
  ''' Either "*" for every state, or a comma list wrapped in commas such as ",RINGING,CONNECTED,",
  ''' because `ConnApiUpdate` searches for the state with commas on both sides.
  ''' </summary>
  Public gConnApiStates As String = ""
  Public gQuit As Boolean = False

  ''' <summary>
  ''' Separate players for ringing and messages, so loading one sound file does not replace the
  ''' other player's file.
  ''' </summary>
  Private sndRinging As New System.Media.SoundPlayer()
  Private sndMessage As New System.Media.SoundPlayer()

  ''' <summary>
  ''' Branding images take precedence; otherwise the name is looked up among the embedded resources.
  ''' An empty name yields Nothing.
  ''' </summary>
  Public Function GetPicture(ByVal sName As String) As Bitmap

    On Error GoTo DealError

    If 0 = Len(sName) Then Return Nothing

    Dim bm As Bitmap = libBranding.GetBrandingImage(sName)
    If bm IsNot Nothing Then
      Return bm
    End If

    Select Case UCase(sName)
      Case Else
        Return My.Resources.ResourceManager.GetObject(sName)
    End Select

    Exit Function

DealError:
    DealError(Err.Description & "  @  basClientApp.GetPicture")
    Resume Next

  End Function

  ''' <summary>
  ''' Resolves an assembly by its simple name, the text before the first comma, from the program
  ''' folder. For example "Foo, Culture=neutral" becomes "&lt;app dir&gt;\Foo.dll". Errors are
  ''' ignored, so a missing file returns Nothing and lets the runtime report the failure.
  ''' </summary>
  Public Function CurrentDomain_AssemblyResolve(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
    On Error Resume Next
    Dim loadName As String = Mid(args.Name, 1, InStr(args.Name & ",", ",", CompareMethod.Text) - 1)
    Dim path As String = My.Application.Info.DirectoryPath & "\" & loadName & ".dll"
    CurrentDomain_AssemblyResolve = System.Reflection.Assembly.LoadFile(path)
  End Function

  Public Sub DisplaySessionOrPowerChanged(ByVal sender As Object, ByVal e As EventArgs)
    On Error GoTo DealError

    Exit Sub

DealError:
    DealError(Err.Description & "  @  basClientApp.DisplaySessionOrPowerChanged")
    Resume Next
  End Sub

  Public Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String

    Return UCClientUI.UCClientUi.Translate(sText, bAccelerator, sP1, sP2)

  End Function

  ''' <summary>
  ''' Reports whether one named section differs, by comparing its XML in the combined settings with
  ''' the same section of `xConfig`.
  ''' </summary>
  Private Function x_SettingChanged(ByVal xConfig As dbPacket, ByVal sSetting As String) As Boolean

    On Error GoTo DealError

    If xCombinedSettings.SubPacket(sSetting, False).OuterXml <> xConfig.SubPacket(sSetting, False).OuterXml Then Return True
    Return False

DealError:
    DealError(Err.Description & "  @  basClientApp.SettingChanged")
    Resume Next
  End Function

  ''' <summary>
  ''' Has the shape of a thread-pool callback, so it runs off the UI thread; every UI step below
  ''' goes through `gfrmSplash.Invoke`.
  ''' </summary>
  Public Sub Async_Configure(ByVal state As Object)
    On Error GoTo DealError

    Dim xConfig As New dbPacket("Configuration")
    Dim bChangedConfig As Boolean = False
    ' Captured before the dialog runs so a language change can be detected afterwards.
    Dim sLanguage As String = UCase(xUserSettings.Value("Language"))

    xConfig.SubPacket("User", True) = xUserSettings
    xConfig.SubPacket("Machine", True) = xMachineSettings

    Dim xResults As dbResult = UCClientUI.UCClientUi.Configure("", xConfig)
    If xResults.Success Then
      xConfig = xResults.Packet
      xConfig.Value("Result") = ""

      ' Compared before the user and machine sections are stored back, so it reflects whether the
      ' dialog changed anything.
      If xConfig.OuterXml <> xCombinedSettings.OuterXml Then bChangedConfig = True

      xUserSettings = xConfig.SubPacket("User", True)
      xMachineSettings = xConfig.SubPacket("Machine", True)
      SaveSetting("User", "")
      SaveSetting("Machine", "")

      Dim key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
      If key Is Nothing Then
      Else
        If IsTrue(GetSetting("User\AutoStart", "")) Then
          ' The value under the Windows Run key starts the client at logon with the same
          ' command-line arguments. Trim drops the trailing space when there are none.
          key.SetValue("UC", Trim(Chr(34) & My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe" & Chr(34) & " " & Command()))
        Else
          ' Writing the value first guarantees it exists, because `RegistryKey.DeleteValue`
          ' without a flag throws when the value is missing.
          key.SetValue("UC", "")
          key.DeleteValue("UC")
        End If
        key.Close()
      End If

      If sLanguage <> UCase(xUserSettings.Value("Language")) Then
        Dim oTranslation As Translation = New Translation(gAppDisplayName, xUserSettings.Value("Language"))

        ' The notice is shown in both the old and the new language when the two translations
        ' differ, so the user can read it either way.
        If QT("Changing language requires an application restart. The application will now unload.") <> oTranslation.Translate("Changing language requires an application restart. The application will now unload.") Then
          MsgBox(QT("Changing language requires an application restart. The application will now unload.") & vbCrLf & vbCrLf & oTranslation.Translate("Changing language requires an application restart. The application will now unload."), MsgBoxStyle.Exclamation)
        Else
          MsgBox(QT("Changing language requires an application restart. The application will now unload."), MsgBoxStyle.Exclamation)
        End If

        ' The quit action runs on the UI thread, then End stops the process. The new language only
        ' takes effect after a restart.
        gfrmSplash.Invoke(Sub() basConnect.DoAction("Quit", Nothing))
        End
      End If

      If bChangedConfig = True Then
        ' Settings are reapplied only when the returned configuration differs from the combined
        ' settings.
        gfrmSplash.Invoke(Sub() gTrayMenu.TrayIcon.ShowBalloonTip(BalloonTimeOut, gAppDisplayName, QT("Applying new settings"), System.Windows.Forms.ToolTipIcon.Info))
        gfrmSplash.Invoke(New Action(Of dbPacket)(AddressOf UCClientUI.UCClientUi.Reinitialize), xConfig)
      End If
    End If

    Exit Sub

DealError:
    DealError(Err.Description & "  @  basClientApp.Async_Configure")
    Resume Next
  End Sub

  Enum SoundType
    Ringing = 1
    Message = 2
  End Enum

  Public Sub PlaySound(ByVal sType As SoundType, ByVal sFilename As String)
    ' The handler below has no Resume, so a failed load or play is logged and the sub ends without
    ' playing anything.
    On Error GoTo DealError

    If 0 = Len(sFilename) Then Exit Sub

    ' The file is loaded here, before Play: under Mono, Play loads it on a pool thread, where a file
    ' that can't be read ends the program instead of reaching this handler.
    Select Case sType
      Case SoundType.Ringing
        sndRinging.SoundLocation = sFilename
        sndRinging.Load()
        sndRinging.Play()

      Case SoundType.Message
        sndMessage.SoundLocation = sFilename
        sndMessage.Load()
        sndMessage.Play()

    End Select

    Exit Sub

DealError:
    DealError(Err.Description & "  @  basClientApp.PlaySound")
  End Sub

  Private Sub gDevice_DeviceEvent(ByVal Packet As UCClient.dbPacket) Handles gDevice.DeviceEvent
    On Error GoTo DealError

    Dim sAction As String
    Select Case UCase(Packet.Value("Event"))
      Case "CONNECTIONUPDATE"

        ' Application actions and the connection file are updated for every connection update,
        ' whatever the state.
        EventAppAction(Packet)
        ConnApiUpdate(Packet)

        Select Case UCase(Packet.Value("State"))
          Case "RINGING"
            ' A second incoming call while another connection is connected counts as waiting
            ' rather than ringing.
            If Len(gDevice.ConnectedConnectionId) > 0 Then
              sAction = "WAITING"
            Else
              sAction = "RINGING"
            End If
            GoTo DoEventAction
          Case "DIALTONE"
            sAction = "OUTBOUND"
            GoTo DoEventAction
          Case "CONNECTED"
            ' The answer action applies only to inbound calls, meaning a direction starting with
            ' "I".
            If Left(Packet.Value("Direction") & "x", 1) = "I" Then
              sAction = "ANSWER"
              GoTo DoEventAction
            End If
          Case Else
        End Select

      Case "CONNECTIONREMOVE"

        ' Elapsed seconds since the local start. A start of 10:00:00 removed at 10:01:30 gives 90.
        ' With no _LocalStart the default of Now gives 0.
        Packet.Value("DurationTotal") = DateDiff(DateInterval.Second, CDate(Packet.Value("_LocalStart", Now())), Now())
        EventAppAction(Packet)
        ConnApiUpdate(Packet)

      Case "MESSAGEUPDATE"
        Select Case UCase(Packet.Value("ClassType"))
          Case "MT"
          Case Else
        End Select
      Case "MESSAGEREMOVE"

      Case "PEERREQUEST"

        ' DefaultButton2 makes No the default, so pressing Enter declines the peer. Accepting also
        ' sends a peer request back to the sender.
        If MsgBox(Packet.Value("Message"), MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "From: " & Packet.Value("ReplyName")) = MsgBoxResult.Yes Then
          gDevice.AcceptPeer(Packet.Value("ReplyAddress"), True)
          gDevice.RequestPeer(Packet.Value("ReplyAddress"), "")
        Else
          gDevice.AcceptPeer(Packet.Value("ReplyAddress"), False)
        End If


    End Select

' Reached when no state action fired, or when that action had already fired for this connection.
CheckUpdatedDevice:
    If Len(Packet.Value("UpdatedDeviceId")) > 0 Then
      Dim xEventActions As UCClient.dbPacket
      ' Each child of EventAction names an action. The first one set to SHOWCONTACT whose device
      ' exists and is not the DEVUC.DEVICE type shows the contact, and the loop then stops.
      For Each xEventActions In Packet.SubPacket("EventAction", False).SubPackets

        sAction = xEventActions.Name

        Select Case UCase(GetSetting("User\Interface\" & sAction & "Action", ""))

          Case "SHOWCONTACT"
            Dim sAppDeviceId As String = Packet.Value("UpdatedDeviceId")
            If 0 = Len(sAppDeviceId) Then
              Continue For
            End If

            Dim oDevice As UCClient.Interfaces.IDevice = AccountManagementGlobal.GetDevice(sAppDeviceId)
            If oDevice Is Nothing Then
              Continue For
            End If

            If UCase(oDevice.GetProperty("ShortName")) = "DEVUC.DEVICE" Then
              Continue For
            End If

            EventAction(sAction, Packet.Id, Packet.Value("UpdatedDeviceId"))

            Exit For

        End Select
      Next
    End If
    Exit Sub

DoEventAction:
    ' The per-connection flag stops repeated updates with the same state from replaying the sound
    ' and action.
    If IsTrue(gDevice.GetConnectionValue(Packet.Id, "EventAction\" & sAction)) Then GoTo CheckUpdatedDevice
    gDevice.SetConnectionValue(Packet.Id, "EventAction\" & sAction, "1")
    EventAction(sAction, Packet.Id, "")
    Exit Sub

DealError:
    DealError(Err.Description & " @ basInterface.gDevice_DeviceEvent")
    Resume Next
  End Sub

  Public Sub EventAppAction(ByVal Packet As UCClient.dbPacket)
    On Error GoTo DealError

    ' With no applications configured, nothing below is needed.
    If GetSettingPacket("User\Events\Applications", False).Count = 0 Then
      Exit Sub
    End If

    Dim sAppAction As String
    Select Case UCase(Packet.Value("Event"))

      Case "CONNECTIONUPDATE"
        Select Case UCase(Packet.Value("State"))
          Case "RINGING"
            sAppAction = "RINGING"
          Case "CONNECTED"
            sAppAction = "CONNECTED"
          Case Else
            Exit Sub
        End Select

      Case "CONNECTIONREMOVE"

        ' Removals without a CallId start no completed or missed application.
        If 0 = Len(Packet.Value("CallId")) Then
          Exit Sub
        End If

        If IsTrue(Packet.Value("Call\Missed")) Then
          sAppAction = "MISSED"
        Else
          sAppAction = "COMPLETED"
        End If

      Case Else
        Exit Sub
    End Select

    ' Like the event actions, each application action runs at most once per connection.
    If IsTrue(gDevice.GetConnectionValue(Packet.Id, "AppAction\" & sAppAction)) Then Exit Sub

    Dim xApplication As dbPacket
    For Each xApplication In GetSettingPacket("User\Events\Applications", False).SubPackets
      ' Application Ids are compared case-insensitively, because both sides are uppercase.
      If sAppAction = UCase(xApplication.Id) Then
        UCClientUI.UCClientUi.DoAppAction(sAppAction, xApplication, Packet)
      End If
    Next

    gDevice.SetConnectionValue(Packet.Id, "AppAction\" & sAppAction, "1")

    Exit Sub

DealError:
    DealError(Err.Description & "  @  basClientApp.EventAppAction")
    Resume Next
  End Sub

  ''' <summary>
  ''' Rolling counter shared by all connections, used as the first column of the default record: 001
  ''' up to 999, then back to 001.
  ''' </summary>
  Private nConnApiIdx As Int32

  Public Sub ConnApiUpdate(ByVal Packet As UCClient.dbPacket)
    On Error GoTo DealError

    ' An empty mode turns connection-file export off.
    If 0 = Len(gConnApiMode) Then
      Exit Sub
    End If

    Dim sRecord As String = ""
    Dim sFilename As String
    If gConnApiFile = "*" Then
      ' "*" gives one file per connection, named after the connection Id with the mode as
      ' extension; otherwise every connection writes to the same file.
      sFilename = gConnApiDir & "Connection-" & Packet.Id & "." & gConnApiMode
    Else
      sFilename = gConnApiDir & gConnApiFile
    End If

    Select Case UCase(Packet.Value("Event"))
      Case "CONNECTIONREMOVE"
      Case Else
        GoTo CreateFileContents
    End Select

RemoveFile:
    If Exist(sFilename) Then
      Kill(sFilename)
    End If
    Exit Sub

CreateFileContents:
    If gConnApiStates <> "*" Then
      ' A state not in the list removes the file, so only calls in the chosen states leave a file
      ' on disk.
      If InStr(gConnApiStates, "," & Packet.Value("State") & ",", CompareMethod.Text) = 0 Then GoTo RemoveFile
    End If

    If gConnApiMode = "XML" Then
      sRecord = Packet.OuterXml
    ElseIf gConnApiFormat = "*" Then
      nConnApiIdx += 1
      If 999 < nConnApiIdx Then nConnApiIdx = 1

      sRecord = Right("000" & CStr(nConnApiIdx), 3) & vbTab _
      & Packet.Value("State") & vbTab _
      & Packet.Value("Contact\Tel") & vbTab _
      & Packet.Id & vbTab _
      & Packet.Value("Call\Direction") & vbTab _
      & Packet.Value("Call\CallerContact\Tel") & vbTab _
      & Packet.Value("Call\CalledContact\Tel")

    Else
      Dim sFormat As String = gConnApiFormat
      Dim sPacketName As String
      Dim sFieldName As String

      ' "Call\Contact\" in the template is an alias for the remote party: the caller for inbound
      ' calls or an empty direction, the called party otherwise.
      sPacketName = IIf(Left(Packet.Value("Call\Direction") & "I", 1) = "I", "CallerContact", "CalledContact")
      sFormat = Replace(sFormat, "Call\Contact\", "Call\" & sPacketName & "\")
      ' Text outside % pairs is copied as is, and text between them is read as a packet field. For
      ' example "Tel=%Call\Contact\Tel%" on an inbound call gives "Tel=" followed by the value of
      ' Call\CallerContact\Tel.
      Do While 0 <> Len(sFormat)
        sRecord &= Left(sFormat, InStr(sFormat & "%", "%") - 1)
        sFormat = Mid(sFormat, InStr(sFormat & "%", "%") + 1)
        sFieldName = Left(sFormat, InStr(sFormat & "%", "%") - 1)
        sRecord &= Packet.Value(sFieldName)
        sFormat = Mid(sFormat, InStr(sFormat & "%", "%") + 1)
      Loop

    End If

    ' The file is overwritten, not appended, so it always holds only the latest record for its
    ' connection or for the shared file.
    My.Computer.FileSystem.WriteAllText(sFilename, sRecord, False, System.Text.Encoding.ASCII)

    Exit Sub

DealError:
    DealError(Err.Description & "  @  basClientApp.ConnApiUpdate")
    Resume Next
  End Sub

  ''' <summary>
  ''' Branding can move the control even when it supplies no image. The x and y keys default to the
  ''' control's current position.
  ''' </summary>
  Public Sub BrandingSetPicture(ByVal sName As String, ByVal pControl As Control, Optional ByVal bAllowResizing As Boolean = True)
    On Error GoTo DealError

    Dim bmLogo As Bitmap = libBranding.GetBrandingImage(sName)
    If libBranding.Branding IsNot Nothing Then
      pControl.Location = New Point(libBranding.GetBrandingInteger(sName & "x", pControl.Left), libBranding.Branding.GetInteger(sName & "y", pControl.Top))
    End If

    If bmLogo Is Nothing Then Exit Sub

    If bAllowResizing Then
      ' When resizing is allowed, the control takes the image's size so the image is shown without
      ' scaling.
      pControl.Size = bmLogo.Size
    End If

    If TypeOf pControl Is Label Then
      CType(pControl, Label).Image = bmLogo
    ElseIf TypeOf pControl Is PictureBox Then
      CType(pControl, PictureBox).Image = bmLogo
    Else
      pControl.BackgroundImage = bmLogo
    End If

    Exit Sub

DealError:
    DealError(Err.Description & " @ basInterface.BrandingSetPicture")
    Resume Next
  End Sub

  ''' <summary>
  ''' Milliseconds passed to `ShowBalloonTip`.
  ''' </summary>
  Public Const BalloonTimeOut As Int32 = 5000
  Public Delegate Sub Delegate_EventAction(ByVal sAction As String, ByVal sConnId As String, ByVal sUpdDeviceId As String)
  ''' <summary>
  ''' Plays the action's configured sound and performs the user's chosen response for a named event
  ''' action, such as showing the phone window or the contact.
  ''' </summary>
  Public Sub EventAction(ByVal sAction As String, ByVal sConnId As String, ByVal sUpdDeviceId As String)
    On Error GoTo DealError

    ' Calls from other threads are queued onto the UI thread with BeginInvoke, and this call
    ' returns at once.
    If gfrmSplash.InvokeRequired Then
      gfrmSplash.BeginInvoke(New Delegate_EventAction(AddressOf EventAction), sAction, sConnId, sUpdDeviceId)
      Exit Sub
    End If

    Dim sSound As String = GetSetting("User\Interface\" & sAction & "Sound", "")
    PlaySound(SoundType.Message, sSound)

    Dim sEventAction As String = UCase(GetSetting("User\Interface\" & sAction & "Action", ""))
    Select Case sEventAction
      Case "SHOWPHONEWINDOW"
        ShowPhone()
      Case "SHOWCONTACT"
        Dim xConnection As dbPacket = gDevice.GetConnection(sConnId)
        If xConnection Is Nothing OrElse Not xConnection.Valid Then
          Exit Sub
        End If

        Dim xDeviceConnections As dbPacket
        ' Party 1 is the caller and party 2 the called contact; each valid contact entry is passed
        ' to the device to show.
        For nScenarioParty As Int32 = 1 To 2
          If Len(sUpdDeviceId) = 0 Then
            ' Without a device Id, the first data entry is used and the Id is taken from its name
            ' after six characters. "Device12" gives "12", so later passes look up "Device12"
            ' directly.
            xDeviceConnections = xConnection.SubPacket("Call\" & IIf(nScenarioParty = 1, "Caller", "Called") & "Contact\Data\#1")
            sUpdDeviceId = Mid(xDeviceConnections.Name, 7)
          Else
            xDeviceConnections = xConnection.SubPacket("Call\" & IIf(nScenarioParty = 1, "Caller", "Called") & "Contact\Data\Device" & sUpdDeviceId)
          End If

          If xDeviceConnections Is Nothing Or Not xDeviceConnections.Valid Then Continue For

          gDevice.DoAction("ShowContact", sUpdDeviceId & ":" & xDeviceConnections.Id, xDeviceConnections)

        Next
      Case Else
        Exit Sub
    End Select


    Exit Sub

DealError:
    DealError(Err.Description & " @ modInterface.EventAction")
    Resume Next
  End Sub

End Module
