' Wraps a MAPI session, opened through the RDO interop library, and serves the contacts, calendar,
' tasks and messages of one mail profile to remote callers as dbPacket/dbResult XML. Initialize
' stores a configuration packet and picks the profile and store. Load then logs on and locates the
' four folders, either on the caller's thread or on a thread-pool thread through Load_Async, and
' sets m_Ready and m_State. Query and action methods first call TestSession, which reloads when
' the logon has dropped. They walk folder items, turn each item into a packet through GetContact,
' GetAppointment, GetTask or GetMessage, and release every COM object with ReleaseObject. Bulk
' contact export is a call sequence of CacheStart, then repeated CacheRecord, then CacheStop,
' which share CacheState and oCacheContacts.
Imports interop.outlookmodel
Imports System.Text
Public Class DeviceSrv : Inherits System.MarshalByRefObject
    Public Delegate Sub Delegate_DisplayContact(ByVal sId As String)
    ''' <summary>
    ''' Matches the three-argument DoAction, so that a SHOW CONTACT request arriving off the main
    ''' form's thread can be posted back to that thread with BeginInvoke.
    ''' </summary>
    Public Delegate Function Delegate_DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal Values As String) As Object
#Region "Local variables"
    Private Index As Integer
    ''' <summary>
    ''' Drives CacheRecord. CacheStart sets it to START, the first CacheRecord moves it to RUN,
    ''' CacheStop sets TERMINATE, and CacheRecord sets END once the items run out or a stop was
    ''' asked for.
    ''' </summary>
    Private CacheState As String
    ''' <summary>
    ''' Only CacheStop touches this field. The enumeration itself walks oCacheContacts.
    ''' </summary>
    Private objCache As RDOItems
    ''' <summary>
    ''' Taken from the configuration's Id value in Initialize. A fresh GUID is used when the
    ''' configuration has none.
    ''' </summary>
    Protected m_Id As String = ""
    ''' <summary>
    ''' Starts as MISSING. Load_Async sets it to LOADED or ERROR, and callers read it through
    ''' GetProperty("STATE") while a non-blocking load is pending.
    ''' </summary>
    Protected m_State As String = "MISSING"
    Protected m_UserState As String = "UNKNOWN"
    Protected m_Config As New dbPacket("Configuration")
    ''' <summary>
    ''' Becomes True only at the end of a Load_Async run that found a contacts folder. UnloadObjects
    ''' clears it. TestSession and Load both gate on it.
    ''' </summary>
    Protected m_Ready As Boolean = False
    ''' <summary>
    ''' Set by Initialize when a different configuration arrives, so that the next Load tears down
    ''' the old session and rebuilds it.
    ''' </summary>
    Protected m_ConfigChanged As Boolean = False
    ''' <summary>
    ''' Every AppendLog call adds a timestamped Row here. GetProperty("LOG") returns the whole
    ''' packet as XML.
    ''' </summary>
    Protected m_Log As New dbPacket("Log")
    Protected m_Capabilities As New dbPacket("Capabilities")
    Protected m_Location As New dbPacket("Location")
    Private EventNo As Integer = 0
    ''' <summary>
    ''' Filled by the error handlers of Load_Async and SendMessage. Because those handlers resume at
    ''' the next statement, the methods test this text afterwards to learn whether anything failed.
    ''' </summary>
    Private m_Error As String
    Private m_Disabled As Boolean = False
    Private m_LastMeetingId As String = ""
    Private m_Meeting As New dbPacket
    ''' <summary>
    ''' Released in UnloadObjects alongside the MAPI objects.
    ''' </summary>
    Private oOutlook As Object
    Private oMapiSess As RDOSession
    Private oFoldContacts As RDOFolder
    Private oFoldAppointments As RDOFolder
    Private oFoldTasks As RDOFolder
    Private oFoldMessages As RDOFolder
    ''' <summary>
    ''' The folder names below hold the configured folder paths, upper-cased. An empty string means
    ''' the profile's default folder of that kind, and "(NONE)" makes RecursiveFind return no
    ''' folder.
    ''' </summary>
    Private namContacts As String
    Private namAppointments As String
    Private namTasks As String
    Private namMessages As String
    Private oCacheContacts As RDOItems
    ''' <summary>
    ''' A one-entry cache shared by GetName and GetPicture. It is kept while consecutive calls use
    ''' the same EntryID and replaced when the id changes.
    ''' </summary>
    Private objLastContact As RDOContactItem
    ''' <summary>
    ''' Resolved in Initialize. An empty value or "(Default)" is replaced by the registry's default
    ''' profile name.
    ''' </summary>
    Private Profile As String
    ''' <summary>
    ''' The upper-cased store name that RecursiveFind limits its search to. Empty means every store
    ''' in the session is searched.
    ''' </summary>
    Private Store As String
    Public UniqueId As String = GetGuid(False)
    ''' <summary>
    ''' Comes from the AsynchPop configuration flag. When it is set, DoAction shows contacts on a
    ''' separate STA thread instead of the UI thread.
    ''' </summary>
    Private bAsynchPop As Boolean
    ''' <summary>
    ''' Shared by every instance in the process. New increments it, Unload decrements it, and the
    ''' Unload that brings it to zero or below calls OutlookSrv.Quit.
    ''' </summary>
    Private Shared gCount As Integer = 0
#End Region

    ''' <summary>
    ''' Sets up the error pattern used throughout the class. On Error GoTo L0 arms the handler and
    ''' GoTo L1 jumps past it. A runtime error reports through DealError, and Resume Next carries on
    ''' with the statement after the one that failed.
    ''' </summary>
    Public Sub New()
        On Error GoTo L0
        GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.New") : Resume Next

L1:     m_Log = New dbPacket("Log")
        gCount += 1

        AppendLog("Count+: " & gCount)

    End Sub
    ''' <summary>
    ''' Returning Nothing gives this remoted object an unlimited lease, so the remoting layer never
    ''' disconnects it for being idle.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object

        Return Nothing

    End Function
    ''' <summary>
    ''' Takes the configuration as a packet string. When m_Config.Equals reports that it matches the
    ''' current configuration, SUCCESS comes back at once and nothing is marked for reload.
    ''' </summary>
    Public Function Initialize(ByVal Config As String) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.Initialize") : Resume Next

L1:
        ' The key under which Windows keeps the MAPI profiles, opened read-only. Its
        ' DefaultProfile value is used when no profile is configured.
        Dim oRegProfile As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
        If m_Config IsNot Nothing AndAlso m_Config.Equals(Config) Then Return New dbResult("SUCCESS")

        ' A new configuration is stored before any check on it, and it is flagged as changed so
        ' the next Load rebuilds the session.
        m_Config = StringToPacket(Config)
        m_ConfigChanged = True

        ' An unparseable configuration is replaced by an empty Configuration packet, so every
        ' later Value lookup falls back to its default.
        If m_Config Is Nothing OrElse Not m_Config.Valid Then
            m_Config = New dbPacket("Configuration")
        End If

        m_Id = m_Config.Value("Id", GetGuid(False))
        bAsynchPop = IsTrue(m_Config.Value("AsynchPop"))
        AppendLog("Initializing")
        AppendLog("Asynch pop: " & bAsynchPop)

        Profile = m_Config.Value("Profile")
        ' An empty profile or "(Default)" in any case means the default profile. Without the
        ' registry key the call fails with NOTAVAILABLE, but m_Config has already been replaced
        ' and m_ConfigChanged is already True.
        If Len(Profile) = 0 OrElse UCase(Profile) = "(DEFAULT)" Then
            If oRegProfile Is Nothing Then
                Return New dbResult("FAILURE", "NOTAVAILABLE")
            Else
                Profile = oRegProfile.GetValue("DefaultProfile")
            End If
        End If
        ' Upper-cased so that RecursiveFind can compare it against UCase of each store name.
        ' "(DEFAULT)" becomes empty, which means all stores are searched.
        Store = UCase(m_Config.Value("Store"))
        If Store = "(DEFAULT)" Then
            Store = ""
        End If
        oRegProfile.Close()

        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Returns SUCCESS at once when the session is ready and the configuration is unchanged.
    ''' Otherwise any existing session and folders are released before loading again.
    ''' </summary>
    Public Function Load() As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.Load") : Resume Next

L1:
        If Not m_ConfigChanged And m_Ready Then Return New dbResult("SUCCESS")
        If m_Ready Then
            UnloadObjects()
        End If
        m_ConfigChanged = False

        ' Blocking defaults to "1". In that case Load_Async runs on the calling thread, and
        ' success depends only on whether a contacts folder was found. Otherwise the load is
        ' queued on the thread pool and PENDING with PendingId=LoadOutlook is returned, and the
        ' caller watches the STATE property for LOADED or ERROR.
        If IsTrue(m_Config.Value("Blocking", "1")) Then
            Load_Async()
            If oFoldContacts Is Nothing Then
                Return New dbResult("FAILURE", "NOTAVAILABLE", "Could not load contacts folder")
            Else
                Return New dbResult("SUCCESS")
            End If
        Else
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Load_Async)
            Return New dbResult("PENDING", New dbPacket("Packet", "PendingId=" & "LoadOutlook"))
        End If

    End Function
    ''' <summary>
    ''' The optional Object parameter lets this method serve directly as a WaitCallback for
    ''' QueueUserWorkItem. Its handler records errors in m_Error instead of calling DealError, so
    ''' the checks further down can abort the load.
    ''' </summary>
    Public Sub Load_Async(Optional ByVal state As Object = Nothing)

        On Error GoTo L0 : GoTo L1
L0:     m_Error = Err.Description : AppendLog("Error: " & m_Error) : Resume Next

L1:
        ' Cleared so that an error left over from an earlier load cannot abort this one.
        m_Error = ""

        namContacts = UCase(m_Config.Value("ContactsFolder", ""))
        namAppointments = UCase(m_Config.Value("AppointmentsFolder", ""))
        namMessages = UCase(m_Config.Value("MessagesFolder", ""))
        namTasks = UCase(m_Config.Value("TasksFolder", ""))

        ' "(DEFAULT)" is treated the same as an empty name: the default folder is used.
        If namContacts = "(DEFAULT)" Then namContacts = ""
        If namAppointments = "(DEFAULT)" Then namAppointments = ""
        If namMessages = "(DEFAULT)" Then namMessages = ""
        If namTasks = "(DEFAULT)" Then namTasks = ""

        AppendLog("Creating Mapi Session")
        ' An existing session object is reused. Only a missing one is created.
        If Me.oMapiSess Is Nothing Then
            AppendLog("Creating object")
            Me.oMapiSess = CreateObject("OutlookModel.rdoSession")
        End If
        ' If CreateObject raises, the handler stores the message and resumes, which leaves the
        ' session Nothing. The library is then registered silently with regsvr32 and creation is
        ' tried once more. If it still fails, the earlier error text is kept in the message.
        If Me.oMapiSess Is Nothing Then
            AppendLog("Registering dll")
            Shell("regsvr32 OutlookModel.dll /s", AppWinStyle.Hide)
            Me.oMapiSess = CreateObject("OutlookModel.rdoSession")
            If Me.oMapiSess Is Nothing Then
                m_Error = "Could not create MAPI session: " & m_Error
                GoTo L2
            End If
        End If
        AppendLog("Logon: " & Profile)
        ' Errors raised by the logon reach m_Error through the handler and are caught by the check
        ' at L2, which sets the ERROR state.
        oMapiSess.Logon(Profile, , False, True)

' Any text in m_Error counts as failure here, because a non-zero Len converts to True.
L2:     If Len(m_Error) Then
            AppendLog("Error: " & m_Error)
            m_State = "ERROR"
            Exit Sub
        End If

        If OutlookSrv.bDebug Then AppendLog("Thread:" & Threading.Thread.CurrentThread.ManagedThreadId)

        ' Each folder with no configured name is taken from the session's default folder of that
        ' kind.
        If Len(namContacts) = 0 Then oFoldContacts = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderContacts)
        If Len(namAppointments) = 0 Then oFoldAppointments = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
        If Len(namTasks) = 0 Then oFoldTasks = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderTasks)
        If Len(namMessages) = 0 Then oFoldMessages = oMapiSess.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)

        ' A folder that is still missing is searched for by name across the allowed stores. This
        ' covers both configured names and default folders that could not be fetched.
        If oFoldContacts Is Nothing Then
            AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldContacts = RecursiveFind(Nothing, "", namContacts)
        End If

        If oFoldAppointments Is Nothing Then
            AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldAppointments = RecursiveFind(Nothing, "", namAppointments)
        End If

        If oFoldTasks Is Nothing Then
            AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldTasks = RecursiveFind(Nothing, "", namTasks)
        End If

        If oFoldMessages Is Nothing Then
            AppendLog("Store: " & IIf(Len(Store) = 0, "(Default)", Store))
            oFoldMessages = RecursiveFind(Nothing, "", namMessages)
        End If

        AppendLog("Contacts: " & namContacts & " " & IIf(oFoldContacts IsNot Nothing, "Active", "Inactive"))
        AppendLog("Appointments: " & namAppointments & " " & IIf(oFoldAppointments IsNot Nothing, "Active", "Inactive"))
        AppendLog("Tasks: " & namTasks & " " & IIf(oFoldTasks IsNot Nothing, "Active", "Inactive"))
        AppendLog("Messages: " & namMessages & " " & IIf(oFoldMessages IsNot Nothing, "Active", "Inactive"))

        ' Errors raised during the folder searches also end the load in the ERROR state.
        If Len(m_Error) Then
            AppendLog("Error: " & m_Error)
            m_State = "ERROR"
            Exit Sub
        End If

        ' The contacts folder is the only one required. Without it the load ends with m_Ready
        ' still False and m_State left at whatever value it held before.
        If oFoldContacts Is Nothing Then
            Exit Sub
        End If

        AppendLog("Ready")
        m_Ready = True
        m_State = "LOADED"

    End Sub
    ''' <summary>
    ''' Releases this instance's COM objects and counts the instance out. When the shared counter
    ''' reaches zero or below, the hosting application is asked to quit.
    ''' </summary>
    Public Function Unload() As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.Unload") : Resume Next

L1:
        UnloadObjects()
        gCount -= 1
        AppendLog("Count--: " & gCount)

        If gCount <= 0 Then
            OutlookSrv.Quit()
        End If

        Return New dbResult("SUCCESS")

    End Function
    ''' <summary>
    ''' Releases every cached COM object. ReleaseObject takes its argument ByRef and sets each field
    ''' to Nothing, so later Is Nothing checks in Load_Async and TestSession build fresh objects.
    ''' </summary>
    Public Sub UnloadObjects()

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.UnloadObjects") : Resume Next

L1:
        ReleaseObject(objLastContact)
        ReleaseObject(oFoldAppointments)
        ReleaseObject(oFoldContacts)
        ReleaseObject(oFoldMessages)
        ReleaseObject(oFoldTasks)
        ReleaseObject(oCacheContacts)

        'A try to prevent File/New Message from Outlook
        If Me.oMapiSess IsNot Nothing Then Me.oMapiSess.Logoff()
        ReleaseObject(oMapiSess)
        ReleaseObject(oOutlook)

        ' Once this is cleared, TestSession answers False and Load rebuilds the session on its
        ' next call.
        m_Ready = False

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Only LOG and STATE are recognised, in any case. Any other name falls through, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal sProperty As String) As Object

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetProperty: " & sProperty) : Resume Next

L1:
        Select Case UCase(sProperty)

            Case "LOG" : Return m_Log.OuterXml

            Case "STATE" : Return m_State

        End Select

    End Function

#End Region

    ''' <summary>
    ''' Starts a contact export and ignores sType. With no session yet, Load's result is returned
    ''' instead, and CacheState stays START, so the next CacheRecord call still opens the contact
    ''' items.
    ''' </summary>
    Public Function CacheStart(ByVal sType As String) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.CacheStart") : Resume Next

L1:
        CacheState = "START"

        If oMapiSess Is Nothing Then Return Load()
        If Not TestSession() Then Return New dbResult("FAILURE", "NOTREADY")

        ' In the START state, CacheRecord opens the contact items and returns SUCCESS without a
        ' record. Records arrive on the calls that follow.
        Return Me.CacheRecord

    End Function

    ''' <summary>
    ''' Setting TERMINATE makes this call's CacheRecord release the enumeration and answer Eof=1.
    ''' </summary>
    Public Function CacheStop() As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.CacheStop") : Resume Next

L1:
        ReleaseObject(objCache)
        CacheState = "TERMINATE"
        Return Me.CacheRecord

    End Function

    ''' <summary>
    ''' Walks every item in the appointments folder and keeps those that overlap the range from
    ''' dFrom to dTo. It also derives a presence summary (Profile, Until, AppointmentId,
    ''' AbsenceText) from any qualifying appointment that is in progress now.
    ''' </summary>
    Public Function GetAppointments(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetAppointments") : Resume Next

L1:
        Dim sType As String = "General"
        Dim rdAppointments As New dbPacket
        Dim rd As dbPacket
        Dim rsEnt As dbPacket
        Dim Where As String
        Dim bWantBusy As Boolean
        Dim Start, Finish As Date
        Dim iPtr As Integer

        rsEnt = rdAppointments("Entities", True)

        If OutlookSrv.bDebug Then
            AppendLog("GetAppointments: " & dFrom.ToShortDateString & "-" & dTo.ToShortDateString)
        End If
        If Not TestSession() Then Return New dbResult("FAILURE", "NOTREADY")

        If oFoldAppointments Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        Dim oApps As RDOItems = oFoldAppointments.Items

        If oApps Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Dim oApt As RDOAppointmentItem
        ' The presence profile stays Available unless an appointment in progress is busy enough to
        ' override it.
        rdAppointments.Value("Profile") = "Available"
        For iPtr = 1 To oApps.Count
            ' An item that fails to load, or that is not an appointment and so makes TryCast
            ' return Nothing, is skipped.
            On Error Resume Next
            oApt = Nothing
            oApt = TryCast(oApps._Item(iPtr), RDOAppointmentItem)
            On Error GoTo L0
            If oApt Is Nothing Then Continue For
            Start = Nothing : Finish = Start
            Start = oApt.Start
            ' The end time is pulled back one minute so that back-to-back ranges do not overlap.
            ' For example, a 09:00–10:00 appointment gets Finish 09:59, so a query starting at
            ' 10:00 leaves it out.
            Finish = DateAdd(DateInterval.Minute, -1, oApt.End)
            If (Start <= dTo) And (Finish >= dFrom) Then
                rd = StringToPacket(GetAppointment(oApt))
                ' Only the first iMaxRows matches in folder order are kept, before the DateStart
                ' sort. The presence check below still looks at every match, including those not
                ' stored.
                If rsEnt.Count < iMaxRows Then rsEnt.Append(rd)
                ' This early release is followed by a second ReleaseObject at the end of the loop.
                ' That second call does nothing, because the variable is already Nothing.
                ReleaseObject(oApt)
                If (Start <= Now) And (Finish >= Now) Then
                    bWantBusy = False
                    ' sType is fixed at General, so both Meeting and Away appointments set the
                    ' presence, while General ones do not. When several appointments are in
                    ' progress, the last one in folder order wins.
                    Select Case UCase(rd.Value("BusyState"))
                        Case "MEETING" : bWantBusy = sType = "General"
                        Case "AWAY" : bWantBusy = True
                    End Select
                    If bWantBusy Then
                        Where = rd.Value("Location")
                        rdAppointments.Value("Profile") = Proper(rd.Value("BusyState"))
                        rdAppointments.Value("Until") = rd.Value("DateEnd")
                        rdAppointments.Value("AppointmentId") = rd.Id
                        ' For example, Subject "Review" with Location "Room 2" gives "Review at
                        ' Room 2", and an empty location gives just "Review". A missing subject
                        ' becomes "Unknown meeting".
                        rdAppointments.Value("AbsenceText") = rd.Value("Subject", "Unknown meeting") & IIf(Len(Where) > 0, " at " & Where, "")
                    End If
                End If
            End If
            ReleaseObject(oApt)
        Next
        rsEnt.Sort("DateStart", True)

        ReleaseObject(oApps)

        If OutlookSrv.bDebug Then AppendLog("GetAppointments-Result: " & rdAppointments.DebugOutput)
        Return New dbResult("SUCCESS", rdAppointments)

    End Function

    ''' <summary>
    ''' Collects tasks from the tasks folder. A task is kept when its due date is on or before dTo,
    ''' and dFrom plays no part in the test.
    ''' </summary>
    Public Function GetTasks(ByVal dFrom As Date, ByVal dTo As Date, ByVal iMaxRows As Integer) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetPresetTasks") : Resume Next

L1:
        Dim oTask As RDOTaskItem
        Dim dWhen As Date
        Dim rdTasks As New dbPacket
        Dim rd As dbPacket
        Dim rsEnt As dbPacket
        Dim iPtr As Integer

        rsEnt = rdTasks("Entities", True)

        If Not TestSession() Then Return New dbResult("FAILURE", "NOTREADY")

        Dim oTasks As RDOItems = oFoldTasks.Items
        If oTasks Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        For iPtr = 1 To oTasks.Count
            On Error Resume Next
            oTask = oTasks._Item(iPtr)
            On Error GoTo L0
            ' Unlike GetAppointments, the first item that cannot be read ends the walk instead of
            ' being skipped.
            If oTask Is Nothing Then Exit For
            ' The reset to Nothing means a task with no readable due date compares as the minimum
            ' date, so it always passes the dTo test.
            dWhen = Nothing : dWhen = oTask.DueDate
            If dWhen <= dTo Then
                rd = StringToPacket(GetTask(oTask))
                rsEnt.Append(rd)
            End If
            ReleaseObject(oTask)
        Next
        ReleaseObject(oTasks)

        Return New dbResult("SUCCESS", rdTasks)

    End Function

    ''' <summary>
    ''' Lists messages of one kind from the messages folder. The filter's Type picks a message class
    ''' and subject prefix (FAX, IM or VOICE), and any other type is answered with
    ''' COMMANDNOTSUPPORTED. VOICE is the type used when the filter string does not parse.
    ''' </summary>
    Public Function GetThreads(ByVal sFilter As String, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetThreads") : Resume Next

L1:
        Dim rd As dbPacket
        Dim sType As String = "VOICE"
        Dim rdFilter As dbPacket = StringToPacket(sFilter)
        Dim rdResponse As New dbPacket
        Dim rsEnt As dbPacket
        Dim sSrchClass As String
        Dim sSrchSubj As String
        Dim sSubj As String
        Dim dWhen As Date
        Dim iPtr As Integer
        Dim oMsg As RDOMailClass
        Dim iLen As Integer

        rsEnt = rdResponse("Entities", True)
        dWhen = Now

        If Not rdFilter Is Nothing Then sType = rdFilter.Value("Type")
        If Not TestSession() Then Return New dbResult("FAILURE", "NOTREADY")

        sType = UCase(sType)
        Select Case sType
            Case "FAX" : sSrchClass = "IPM.FAX" : sSrchSubj = "FAX: "
            Case "IM" : sSrchClass = "IPM.IM" : sSrchSubj = "IM: "
            Case "VOICE" : sSrchClass = "IPM.VOICE" : sSrchSubj = "VM: "
            Case Else : Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        sSrchClass = UCase(sSrchClass)

        If oFoldMessages Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Dim oMessages As RDOItems = oFoldMessages.Items
        If oMessages Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        iLen = Len(sSrchSubj)
        For iPtr = 1 To Math.Max(oMessages.Count, 500)
            On Error Resume Next
            oMsg = oMessages._Item(iPtr)
            On Error GoTo L0
            If oMsg Is Nothing Then Exit For
            ' The scan has a three-second budget measured from the start of the call. Whatever has
            ' been collected by then is returned as SUCCESS.
            If DateDiff(DateInterval.Second, dWhen, Now) >= 3 Then Exit For
            sSubj = oMsg.Subject
            ' A message matches when its class equals the wanted class in any case, or when its
            ' subject starts with the prefix. The prefix test is case-sensitive, so "VM: desk"
            ' matches and "vm: desk" does not.
            If (UCase(oMsg.MessageClass) = sSrchClass) Or _
                    (Left(sSubj, iLen) = sSrchSubj) Then
                rd = StringToPacket(GetMessage(oMsg))
                rsEnt.Append(rd)
            Else
                ' For VOICE, subjects that contain "] Message for " or " Call from " in any case
                ' are accepted as well.
                If sType = "VOICE" Then
                    If InStr(sSubj, "] Message for ", vbTextCompare) Then
                        rd = StringToPacket(GetMessage(oMsg))
                        rsEnt.Append(rd)
                    ElseIf InStr(sSubj, " Call from ", vbTextCompare) Then
                        rd = StringToPacket(GetMessage(oMsg))
                        rsEnt.Append(rd)
                    End If
                End If
            End If
            ReleaseObject(oMsg)
        Next

        ReleaseObject(oMessages)
        Return New dbResult("SUCCESS", rdResponse)

    End Function

    ''' <summary>
    ''' Works like GetThreads without the time budget, and IM is the default type. For any other
    ''' type, the filter's ThreadMessageId selects one message by EntryID, which is the value
    ''' GetMessage writes into each row.
    ''' </summary>
    Public Function GetMessages(ByVal sFilter As String, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetMessages") : Resume Next

L1:
        Dim rdFilter As dbPacket = StringToPacket(sFilter)
        Dim rdResponse As New dbPacket
        Dim sType As String = "IM"
        Dim rsEnt As dbPacket
        Dim sSrchClass As String
        Dim sSrchSubj As String
        Dim sSubj As String
        Dim iPtr As Integer
        Dim oMsg As RDOMailClass
        Dim iLen As Integer
        Dim rd As dbPacket
        Dim sCallerId As String

        rsEnt = rdResponse("Entities", True)
        sCallerId = ""

        If Not rdFilter Is Nothing Then sType = rdFilter.Value("Type")
        If Not TestSession() Then Return New dbResult("FAILURE", "NOTREADY")

        Select Case UCase(sType)
            Case "FAX" : sSrchClass = "IPM.FAX" : sSrchSubj = "FAX: "
            Case "IM" : sSrchClass = "IPM.IM" : sSrchSubj = "IM: "
            Case "VOICE" : sSrchClass = "IPM.VOICE" : sSrchSubj = "VM: "
            Case Else
                sSrchClass = "" : sSrchSubj = ""
                ' When this id is missing as well, the request is answered with
                ' COMMANDNOTSUPPORTED.
                sCallerId = rdFilter.Value("ThreadMessageId")
                If Len(sCallerId) = 0 Then Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        Dim oMessages As RDOItems = oFoldMessages.Items
        If oMessages Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        If Len(sCallerId) > 0 Then
            On Error Resume Next
            oMsg = Nothing
            ' A late-bound call through CObj. If the lookup fails, the handler is off, so oMsg
            ' simply stays Nothing.
            oMsg = CObj(Me.oMapiSess).GetItemFromID(sCallerId)
            On Error GoTo L0
            rd = StringToPacket(GetMessage(oMsg))
            rsEnt.Append(rd)
        Else
            iLen = Len(sSrchSubj)
            For iPtr = 1 To Math.Max(oMessages.Count, 500)
                On Error Resume Next
                oMsg = oMessages._Item(iPtr)
                On Error GoTo L0
                If oMsg Is Nothing Then Exit For
                ' The first 120 characters are used only for the VOICE substring checks. The class
                ' and prefix test reads the full subject.
                sSubj = Left(oMsg.Subject, 120)
                If (UCase(oMsg.MessageClass) = sSrchClass) Or _
                        (Left(oMsg.Subject, iLen) = sSrchSubj) Then
                    rd = StringToPacket(GetMessage(oMsg))
                    rsEnt.Append(rd)
                Else
                    If UCase(sType) = "VOICE" Then
                        If InStr(sSubj, "] Message for ", vbTextCompare) Then
                            rd = StringToPacket(GetMessage(oMsg))
                            rsEnt.Append(rd)
                        ElseIf InStr(sSubj, " Call from ", vbTextCompare) Then
                            rd = StringToPacket(GetMessage(oMsg))
                            rsEnt.Append(rd)
                        End If
                    End If
                End If
                ReleaseObject(oMsg)
            Next
        End If

        ReleaseObject(oMessages)
        Return New dbResult("SUCCESS", rdResponse)

    End Function

    Public Function CheckRunning(ByVal Start As Boolean) As Boolean

        On Error GoTo L0 : Exit Function
L0:     DealError(Err.Description & " @ devOutlook.CheckRunning") : Resume Next

        If Not Start Then Exit Function
        On Error Resume Next
        If Me.oOutlook Is Nothing Then Me.oOutlook = GetObject(, "Outlook.application")
        If Me.oOutlook Is Nothing Then Me.oOutlook = CreateObject("Outlook.application")

        On Error GoTo L0
        If Me.oMapiSess Is Nothing Then
            Me.oMapiSess = New RDOSessionClass
            oMapiSess.Logon(Profile)
        End If

    End Function

    ''' <summary>
    ''' Only the CONTACT type is handled. The contact is fetched by EntryID, converted with
    ''' GetContact in non-legacy form and wrapped in an Entities packet. Every answer is returned as
    ''' dbResult XML.
    ''' </summary>
    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetContactData") : Resume Next

L1:
        Dim rd As dbPacket
        Dim rdResponse As dbPacket
        Dim rsEnt As dbPacket
        Dim objResult As Object = Nothing

        rdResponse = New dbPacket

        If UCase(sType) = "CONTACT" Then
            On Error Resume Next
            objResult = CObj(Me.oMapiSess).GetItemFromID(sContactId)
            On Error GoTo L0
            rd = Me.GetContact(objResult)
            ReleaseObject(objResult)
            If rd.Valid Then
                rsEnt = rdResponse("Entities", True)
                rsEnt.Append(rd)
                Return New dbResult("SUCCESS", rdResponse).OuterXml
            Else
                Return New dbResult("FAILURE", "NODATA").OuterXml
            End If
        End If

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED").OuterXml

    End Function

    ''' <summary>
    ''' Picks the action by its upper-cased name, and most actions accept both a spaced and an
    ''' unspaced spelling.
    ''' </summary>
    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal Values As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.DoAction") : Resume Next

L1:
        Dim rd As dbPacket = StringToPacket(Values)

        Select Case UCase(sAction)
            Case "SHOW CONTACT", "SHOWCONTACT"
                ' Shows the contact on a new STA thread, because the COM display call needs a
                ' single-threaded apartment. The method returns without waiting for the window.
                If Me.bAsynchPop = True Then
                    '--- Asynchronous
                    Dim oThread As New Threading.Thread(AddressOf DisplayContact)
                    oThread.SetApartmentState(Threading.ApartmentState.STA)
                    oThread.Start(sContactId)

                ElseIf OutlookSrv.gfrmMain IsNot Nothing AndAlso OutlookSrv.gfrmMain.InvokeRequired Then
                    If OutlookSrv.bDebug Then AppendLog("4:" & CStr(OutlookSrv.gfrmMain.InvokeRequired))
                    OutlookSrv.gfrmMain.BeginInvoke(New Delegate_DoAction(AddressOf DoAction), sAction, sContactId, Values)
                    Return New dbResult("PENDING").OuterXml
                Else
                    If OutlookSrv.bDebug Then AppendLog("5:" & CStr(OutlookSrv.gfrmMain.InvokeRequired))
                    DisplayContact(sContactId)
                End If

            Case "CREATE MAIL MESSAGE" : CreateMail(sContactId)
            Case "CREATE APPOINTMENT", "CREATEAPPOINTMENT" : CreateAppointment(sContactId)
            ' NEW CONTACT returns SUCCESS without needing a contact id.
            Case "NEW CONTACT", "NEWCONTACT" : NewContact(rd) : Return New dbResult("SUCCESS").OuterXml
        End Select

        ' Every other action, including names that are not recognised, reports SUCCESS whenever a
        ' contact id was passed. For example, DoAction("FOO", "abc") answers SUCCESS, and an empty
        ' id gives MISSINGPARAMETER.
        If Len(sContactId) > 0 Then
            Return New dbResult("SUCCESS").OuterXml
        Else
            Return New dbResult("FAILURE", "MISSINGPARAMETER").OuterXml
        End If

    End Function

    ''' <summary>
    ''' Takes the EntryID as an Object so the method fits ParameterizedThreadStart for the STA
    ''' thread started in DoAction.
    ''' </summary>
    Public Sub DisplayContact(ByVal state As Object)

        Dim bBounce As Boolean

        If OutlookSrv.bDebug Then AppendLog("7:" & state)

        On Error GoTo L0 : GoTo L2
' There are two handlers. L0 logs, reports and resumes, while L1 only records that the first
' display attempt failed.
L0:     Dim sError As String = Err.Description : AppendLog("E: " & sError) : DealError(sError & " @ DisplayContact") : Resume Next
L1:     bBounce = True : Resume Next
L2:
        Dim oContact As RDOContactItem
        Dim sId As String = state

        If OutlookSrv.bDebug Then AppendLog("Thread:" & Threading.Thread.CurrentThread.ManagedThreadId)
        If OutlookSrv.bDebug Then AppendLog("8:" & sId)

        oContact = oMapiSess.GetMessageFromID(sId)
        If OutlookSrv.bDebug Then AppendLog("9:" & oContact.EntryID)
        If oContact Is Nothing Then Exit Sub

        ' While the first Display call runs, errors jump to L1, which sets bBounce and resumes,
        ' and the window is then opened a second time. This gives exactly one retry.
        On Error GoTo L1
        If OutlookSrv.bDebug Then AppendLog("10")
        oContact.Display()
        If OutlookSrv.bDebug Then AppendLog("11: " & bBounce)
        If bBounce Then
            oContact.Display()
        End If
        If OutlookSrv.bDebug Then AppendLog("12")
        On Error GoTo L0
        ReleaseObject(oContact)

    End Sub

    ''' <summary>
    ''' Adds a new item to the messages folder and addresses it to the contact's first email
    ''' address, taken from GetName. It resolves the recipients and shows the message for the user
    ''' to finish.
    ''' </summary>
    Public Sub CreateMail(ByVal sId As String)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ CreateMail") : Resume Next

L1:
        Dim oMsg As RDOMailClass
        Dim oRecips As RDORecipients

        oMsg = oFoldMessages.Items.Add
        oRecips = oMsg.Recipients
        oRecips.Add(GetName(sId))
        oRecips.ResolveAll()
        oMsg.Display()
        ReleaseObject(oRecips)
        ReleaseObject(oMsg)

    End Sub

    ''' <summary>
    ''' Adds a new item to the appointments folder and invites the contact by their first email
    ''' address. It resolves the recipients and shows the item for the user to complete.
    ''' </summary>
    Public Sub CreateAppointment(ByVal sId As String)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ CreateAppointment") : Resume Next

L1:
        Dim oAppt As RDOAppointmentItem
        Dim oRecips As RDORecipients

        oAppt = oFoldAppointments.Items.Add
        oRecips = oAppt.Recipients
        oRecips.Add(GetName(sId))
        oRecips.ResolveAll()
        oAppt.Display()
        ReleaseObject(oRecips)
        ReleaseObject(oAppt)

    End Sub

    ''' <summary>
    ''' Creates a contact in the contacts folder, pre-filled from DisplayTel and StdTown, and opens
    ''' it for editing. No save call is made here.
    ''' </summary>
    Private Sub NewContact(ByVal rd As dbPacket)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ NewContact") : Resume Next

L1:
        If rd Is Nothing Then rd = New dbPacket
        Dim sNumber As String = rd.Value("DisplayTel")
        Dim oContacts As RDOItems = Me.oFoldContacts.Items
        Dim oContact As RDOContactItem = oContacts.Add
        Dim sTown As String = rd.Value("StdTown")

        ' A town that begins with MOBILE in any case sends the number to the mobile field, and
        ' anything else goes to the business phone. The town text is stored as the business city
        ' in both cases.
        If UCase(Left(sTown, 6)) = "MOBILE" Then
            oContact.MobileTelephoneNumber = sNumber
        Else
            oContact.BusinessTelephoneNumber = sNumber
        End If
        oContact.BusinessAddressCity = sTown

        oContact.Display()

        ReleaseObject(oContacts)
        ReleaseObject(oContact)

    End Sub

    ''' <summary>
    ''' Returns the contact's first email address. The cached objLastContact is reused when its
    ''' EntryID matches the id. Appending "" turns a missing address into an empty string.
    ''' </summary>
    Private Function GetName(ByVal id As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ GetName") : Resume Next

L1:
        If Len(id) = 0 Then Return ""

        If Me.objLastContact Is Nothing Then
            Me.objLastContact = CObj(Me.oMapiSess).GetItemFromID(id)
        ElseIf Me.objLastContact.EntryID <> id Then
            ReleaseObject(objLastContact)
            Me.objLastContact = CObj(Me.oMapiSess).GetItemFromID(id)
        End If

        If objLastContact Is Nothing Then Return ""

        Return objLastContact.Email1Address & ""

    End Function

    ''' <summary>
    ''' Each call steps one record through the contacts folder, with CacheState deciding whether to
    ''' open, continue or finish. Callers should keep calling until a result carries Eof=1, and
    ''' should skip IGNORE results.
    ''' </summary>
    Public Function CacheRecord() As dbResult

        Dim sError As String = ""

        On Error GoTo L0
        GoTo L1
L0:     sError = Err.Description : DealError(sError & " @ devOutlook.CacheRecordReal") : Resume Next

L1:     Dim oRecord As Object
        Dim dBuff As dbPacket = Nothing
        ' A Static local keeps its value between calls on this instance. It holds the position of
        ' the walk, and 1 means the next read is GetFirst.
        Static iOffset As Long

        ' Opening the items returns without reading a record, so the first contact arrives on the
        ' second call.
        If CacheState = "START" Then
            ReleaseObject(oCacheContacts)
            oCacheContacts = oFoldContacts.Items
            CacheState = "RUN"
            iOffset = 1
            If oCacheContacts Is Nothing Then
                Return New dbResult("FAILURE", "NOTAVAILABLE")
            Else
                Return New dbResult("SUCCESS")
            End If
        End If

        On Error Resume Next
        oRecord = Nothing
        If iOffset = 1 Then
            oRecord = oCacheContacts.GetFirst
        Else
            oRecord = oCacheContacts.GetNext
        End If
        ' Both the end of the items and a stop request release the enumeration and report Eof=1,
        ' and CacheState becomes END.
        If CacheState = "TERMINATE" Or oRecord Is Nothing Then
            ReleaseObject(oRecord)
            ReleaseObject(oCacheContacts)
            CacheState = "END"
            Return New dbResult("SUCCESS", New dbPacket("Packet", "Eof=1"))
        End If
        iOffset += 1

        ' Items that are not RDOContactItem produce no packet and are answered with IGNORE.
        ' Contacts use the legacy layout, with telephone numbers numbered Phone1, Phone2 and so
        ' on.
        If TypeOf (oRecord) Is RDOContactItem Then
            dBuff = GetContact(oRecord, True)
        End If
        ReleaseObject(oRecord)

        If dBuff Is Nothing Then
            Return New dbResult("IGNORE")
        End If

        Return New dbResult("SUCCESS", dBuff)

    End Function

    ''' <summary>
    ''' Builds a Contact packet from a contact item, with names, job data, telephone numbers, the
    ''' business fax and address, the web page, up to three email addresses and a Photo marker. A
    ''' Nothing contact gives Nothing.
    ''' </summary>
    Private Function GetContact(ByRef oContact As RDOContactItem, Optional ByVal Legacy As Boolean = False) As dbPacket

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetContact") : Resume Next

L1:
        Dim oAtts As RDOAttachments
        Dim oAtt As RDOAttachment
        Dim rd As New dbPacket("Contact")

        If oContact Is Nothing Then Return Nothing

        rd.Value("Id", True) = oContact.EntryID

        ' For this message class, FullName is stored as CompanyName and no ContactName is written.
        If UCase(oContact.MessageClass) = "IPM.CONTACT.BCM.ACCOUNT" Then
            rd.Value("CompanyName", True) = Trim(oContact.FullName & "")
        Else
            rd.Value("CompanyName", True) = Trim(oContact.CompanyName & "")
            rd.Value("ContactName", True) = Trim(oContact.FullName & "")
        End If
        rd.Value("DisplayName") = Trim(oContact.FileAs & "")

        rd.Value("Id", True) = oContact.EntryID
        rd.Value("Department") = oContact.Department
        rd.Value("Position") = oContact.JobTitle
        rd.Value("AssistantName") = oContact.AssistantName
        rd.Value("Notes") = oContact.Body

        ' Non-empty numbers are numbered in a fixed field order, with no gaps. For example, an
        ' empty primary number, business "0123" and mobile "0456" give Phone1=0123 and
        ' Phone2=0456.
        If Legacy Then
            Dim iCount As Integer = 0
            Dim VAR As Object
            VAR = FixNumber(oContact.PrimaryTelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.BusinessTelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.Business2TelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.HomeTelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.Home2TelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.MobileTelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
            VAR = FixNumber(oContact.OtherTelephoneNumber & "")
            If Len(VAR) > 0 Then
                iCount += 1
                SectionAdd(rd, "Telephone", "Phone" & iCount, VAR)
            End If
        Else
            ' Numbers are grouped by kind, so a contact can carry several Business entries.
            ' SectionAdd drops the empty ones.
            SectionAdd(rd, "Telephone", "Business", FixNumber(oContact.PrimaryTelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Business", FixNumber(oContact.BusinessTelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Business", FixNumber(oContact.Business2TelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Home", FixNumber(oContact.HomeTelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Home", FixNumber(oContact.Home2TelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Mobile", FixNumber(oContact.MobileTelephoneNumber & ""))
            SectionAdd(rd, "Telephone", "Other", FixNumber(oContact.OtherTelephoneNumber & ""))
        End If

        SectionAdd(rd, "Fax", "Business", FixNumber(oContact.BusinessFaxNumber & ""))

        rd.Value("Country") = oContact.BusinessAddressCountry & ""

        Dim rdAddress As New dbPacket("Address")
        SectionAdd(rdAddress, "Business", "Street", oContact.BusinessAddressStreet)
        SectionAdd(rdAddress, "Business", "Town", oContact.BusinessAddressCity)
        SectionAdd(rdAddress, "Business", "State", oContact.BusinessAddressState)
        SectionAdd(rdAddress, "Business", "PostCode", oContact.BusinessAddressPostalCode)
        rd.Append(rdAddress)
        SectionAdd(rd, "Web", "Home", oContact.WebPage)

        ' An address is included only when it contains "@". Each one is added at the top level of
        ' the packet under the name Email.
        If InStr(oContact.Email1Address, "@") > 0 Then
            SectionAdd(rd, "", "Email", oContact.Email1Address & "")
        End If

        If InStr(oContact.Email2Address, "@") > 0 Then
            SectionAdd(rd, "", "Email", oContact.Email2Address & "")
        End If

        If InStr(oContact.Email3Address, "@") > 0 Then
            SectionAdd(rd, "", "Email", oContact.Email3Address & "")
        End If

        ' A photo counts as present when an attachment is named CONTACTPHOTO or its name ends in
        ' .jpg, .png or .bmp in any case. The "xxx" padding makes sure Right always yields four
        ' characters, so a short name such as "a" becomes "xxxa" and does not match. The Photo
        ' value is "Photo:" followed by the EntryID, which GetPicture accepts.
        oAtts = oContact.Attachments
        If oAtts.Count Then
            For iPtr As Integer = 1 To oAtts.Count
                oAtt = oAtts.Item(iPtr)
                If UCase(oAtt.DisplayName) = "CONTACTPHOTO" Or _
                        InStr(".jpg,.png,.bmp", Right("xxx" & oAtt.DisplayName, 4), vbTextCompare) Then
                    rd.Value("Photo") = "Photo:" & oContact.EntryID
                    Exit For
                End If
                ReleaseObject(oAtt)
            Next
        End If
        ReleaseObject(oAtts)

        Return rd

    End Function

    ''' <summary>
    ''' Adds a child packet named sName whose text is sValue. When a section name is given, the
    ''' child goes under that named sub-packet of Flds; otherwise it goes directly under Flds. Empty
    ''' values are dropped, so callers can pass blank fields without checking them.
    ''' </summary>
    Private Sub SectionAdd(ByRef Flds As dbPacket, ByVal sSection As String, ByVal sName As String, ByVal sValue As String)
        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.SectionAdd") : Resume Next
L1:
        If Len(sValue) = 0 Then Exit Sub

        Dim rsSect As dbPacket
        Dim rdFld As New dbPacket(sName)

        rdFld.InnerText = sValue

        If Len(sSection) Then
            rsSect = Flds(sSection, True)
            rsSect.Append(rdFld)
        Else
            Flds.Append(rdFld)
        End If
    End Sub

    ''' <summary>
    ''' Builds an Appointment packet as XML. BusyStatus values 1, 2 and 3 map to General, Meeting
    ''' and Away through Choose, and any other value yields Nothing.
    ''' </summary>
    Private Function GetAppointment(ByRef oAppt As RDOAppointmentItem) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetAppointment") : Resume Next

L1:
        Dim rd As New dbPacket("Appointment")

        rd.Value("Id", True) = oAppt.EntryID
        If oAppt.AllDayEvent Then rd.Value("AllDay") = "1"
        rd.Value("BusyState") = Choose(oAppt.BusyStatus, "General", "Meeting", "Away")
        rd.Value("Category") = oAppt.Categories
        rd.Value("DateStart") = oAppt.Start
        rd.Value("DateEnd") = oAppt.End
        rd.Value("Duration") = oAppt.Duration
        rd.Value("Urgent") = oAppt.Importance

        ' When the appointment has any non-zero sensitivity, the subject is replaced by
        ' "Appointment", and the location and body are left out.
        If oAppt.Sensitivity > 0 Then
            rd.Value("Subject") = "Appointment"
        Else
            rd.Value("Subject") = oAppt.Subject
            rd.Value("Location") = oAppt.Location
            rd.Value("Body") = Left(oAppt.Body, 100)
        End If

        ' There are three title layouts. A multi-day all-day event gives "start->end:  subject", a
        ' single-day all-day event gives "date:  subject", and a timed appointment gives "date,
        ' short time:  subject".
        If oAppt.AllDayEvent Then
            If oAppt.Start.Date <> oAppt.End.Date Then
                rd.Value("Title") = _
                    NiceDateTime(oAppt.Start, True) & "->" & _
                    NiceDateTime(oAppt.End, True) & ":  " & _
                    rd.Value("Subject")
            Else
                rd.Value("Title") = _
                    NiceDateTime(oAppt.Start, True) & ":  " & _
                    rd.Value("Subject")
            End If
        Else
            rd.Value("Title") = NiceDateTime(oAppt.Start, True) & ", " & _
                Format(oAppt.Start, "t") & ":  " & _
                rd.Value("Subject")
        End If

        ' ClassType is AA for the plain appointment class and AU for any derived or custom class.
        If UCase(oAppt.MessageClass) = "IPM.APPOINTMENT" Then
            rd.Value("ClassType") = "AA"
        Else
            rd.Value("ClassType") = "AU"
        End If

        Return rd.OuterXml

    End Function

    ''' <summary>
    ''' Builds a Task packet as XML. A task without a due date is dated by its start date. ClassType
    ''' is TT for class IPM.NOTE and TU otherwise.
    ''' </summary>
    Private Function GetTask(ByRef oTask As RDOTaskItem) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetTask") : Resume Next

L1:
        Dim rd As New dbPacket("Task")
        Dim dDue As Date = Nothing

        dDue = oTask.DueDate
        If dDue = Nothing Then dDue = oTask.StartDate

        rd.Value("Id", True) = oTask.EntryID
        rd.Value("Category") = oTask.Categories
        rd.Value("Urgent") = oTask.Importance
        rd.Value("Name") = oTask.Subject
        rd.Value("Date") = dDue
        rd.Value("Subject") = oTask.Subject
        rd.Value("Body") = oTask.Body

        If UCase(oTask.MessageClass) = "IPM.NOTE" Then
            rd.Value("ClassType") = "TT"
        Else
            rd.Value("ClassType") = "TU"
        End If

        rd.Value("Title") = NiceDateTime(dDue, True) & ":  " & oTask.Subject

        Return rd.OuterXml

    End Function

    ''' <summary>
    ''' Builds a Message packet as XML, or returns Nothing when the item is missing or has no
    ''' EntryID. The EntryID is written both as Id and as ThreadMessageId, so a row can be passed
    ''' back to GetMessages to fetch that message alone.
    ''' </summary>
    Private Function GetMessage(ByRef oMsg As MessageItem) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.GetMessage") : Resume Next

L1:
        Dim rd As New dbPacket("Message")
        Dim sTitle As String

        If oMsg Is Nothing Then Return Nothing
        If Len(oMsg.EntryID) = 0 Then Return Nothing

        rd.Value("Id", True) = oMsg.EntryID
        rd.Value("ThreadMessageId", True) = oMsg.EntryID
        rd.Value("Category") = CObj(oMsg).Categories
        rd.Value("Urgent") = oMsg.Importance

        sTitle = Left(oMsg.Subject, 100)
        ' Runs of spaces are collapsed in repeated passes, because one Replace pass only halves a
        ' run. For example, four spaces become two, and then one.
        While InStr(sTitle, "  ")
            sTitle = Replace(sTitle, "  ", " ")
        End While
        rd.Value("Title") = sTitle
        rd.Value("Subject") = oMsg.Subject
        rd.Value("Created") = oMsg.CreationTime
        rd.Value("Sent") = oMsg.ReceivedTime

        rd.Value("CreateUser\ShortName") = CObj(oMsg).SenderEmailaddress
        rd.Value("CreateUser\Name") = oMsg.SenderName

        If oMsg.Sent Then rd.Value("Sent") = oMsg.ReceivedTime

        ' Bodies over 1000 characters are cut to 1000 and end with "...".
        If oMsg.Body.Length > 1000 Then
            rd.Value("Body") = Left(oMsg.Body, 1000) & "..."
        Else
            rd.Value("Body") = oMsg.Body
        End If

        ' The message class sets ClassType first, and a recognised subject prefix then overrides
        ' it. For example, class IPM.NOTE with subject "FAX: invoice" ends as MF, and an "IM: "
        ' subject gives MI, not IM.
        Select Case UCase(oMsg.MessageClass)
            Case "IPM.IM" : rd.Value("ClassType") = "IM"
            Case "IPM.FAX", "IPM.NOTE.FAX" : rd.Value("ClassType") = "MF"
            Case "IPM.VOICEMAIL", "IPM.NOTE.VOICEMAIL" : rd.Value("ClassType") = "MV"
            Case Else : rd.Value("ClassType") = "MU"
        End Select

        Select Case UCase(Left(oMsg.Subject, 4))
            Case "IM: " : rd.Value("ClassType") = "MI"
            Case "FAX:" : rd.Value("ClassType") = "MF"
            Case "VM: " : rd.Value("ClassType") = "MV"
        End Select

        Return rd.OuterXml

    End Function

    ''' <summary>
    ''' Searches depth-first for a folder whose upper-cased name equals Folder. When Folder contains
    ''' a backslash, it must match "Store\Name" or "Parent\Name" instead. With no root, each store
    ''' allowed by Store is searched in turn, and the first hit wins.
    ''' </summary>
    Private Function RecursiveFind(ByVal root As RDOFolder, ByVal sRootName As String, ByVal Folder As String)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.RecursiveFind") : Resume Next

L1:
        Dim oFolds, oFold As Object
        Dim iPtr As Long
        Dim iStore As Integer
        Dim sName As String
        Dim oResult As RDOFolder = Nothing

        If UCase(Folder) = "(NONE)" Then Return Nothing

        If root Is Nothing Then
            For iStore = 1 To Me.oMapiSess.Stores.Count
                If Len(Store) = 0 OrElse Store = UCase(Me.oMapiSess.Stores._Item(iStore).Name) Then
                    oResult = RecursiveFind(Me.oMapiSess.Stores._Item(iStore).RootFolder, "\" + Me.oMapiSess.Stores._Item(iStore).Name, Folder)
                    If Not oResult Is Nothing Then Return oResult
                End If
            Next
            Return oResult
        End If

        oFold = Nothing
        oFolds = root.Folders
        If oFolds Is Nothing Then Return Nothing

        For iPtr = 1 To oFolds.Count
            ' A name that cannot be read becomes empty, and that folder is skipped along with its
            ' subfolders.
            sName = "" : On Error Resume Next : sName = oFolds(iPtr).Name : On Error GoTo L0
            If Len(sName) Then
                ' Deleted Items and Local Failures are never matched or searched. Search folders
                ' can still match by name, but their subfolders are not searched.
                If UCase(sName) = "DELETED ITEMS" Then Continue For
                If UCase(sName) = "LOCAL FAILURES" Then Continue For
                If InStr(Folder, "\") > 0 Then
                    If UCase(root.Store.Name & "\" & sName) = Folder Then
                        Exit For
                    ElseIf UCase(oFolds(iPtr).parent.name & "\" & sName) = Folder Then
                        Exit For
                    End If
                ElseIf UCase(sName) = Folder Then
                    Exit For
                End If
                If oFolds(iPtr).FolderKind = rdoFolderKind.fkSearch Then Continue For
                oResult = RecursiveFind(oFolds(iPtr), sRootName + "\" + sName, Folder)
                If Not oResult Is Nothing Then
                    If UCase(oResult.Name) = Folder Then Exit For
                    Exit For
                End If
            End If
        Next
        ' An index still within the count means the loop left early on a hit. The hit is either
        ' this level's folder or the descendant returned by the recursion. A normal loop end
        ' leaves iPtr at Count + 1 and returns Nothing.
        If iPtr <= oFolds.Count Then
            If oResult Is Nothing Then
                oFold = oFolds(iPtr)
            Else
                oFold = oResult
            End If
        End If

        ReleaseObject(oFolds)
        Return oFold

    End Function
    ''' <summary>
    ''' Only trims the number. Every contact number passes through here before it is stored.
    ''' </summary>
    Private Function FixNumber(ByVal tel As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & " @ devOutlook.FixNumber") : Resume Next

L1:
        Return Trim(tel)

    End Function
    Private Function WordsMatch(ByVal Words As String, ByVal Txts As String) As Boolean

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.WordsMatch") : Resume Next

L1:
        Dim sWord As String

        While Len(Txts) > 0
            sWord = Left(Txts, InStr(Txts & ",", ",") - 1)
            If InStr(Words, "," & sWord) = 0 Then
                Exit Function
            Else
                Txts = Mid(Txts, InStr(Txts & ",", ",") + 1)
            End If
        End While
        WordsMatch = True

    End Function
    ''' <summary>
    ''' Every call answers FAILURE with COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As String

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED").OuterXml

    End Function
    ''' <summary>
    ''' Returns an empty Actions packet for every entity, so no entity-specific actions are offered.
    ''' </summary>
    Public Function GetActions(ByVal oEntity As String, ByVal sEntityType As String) As String

        Return New dbPacket("Actions").OuterXml

    End Function
    ''' <summary>
    ''' For PHOTO, sState is either "Photo:" followed by an EntryID, as written by GetContact, or a
    ''' bare EntryID. Each matching attachment is saved under a new GUID name with a .bmp extension
    ''' in the Internet cache folder, and the path of the last one saved is returned. In every other
    ''' case the result is an empty string.
    ''' </summary>
    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.GetPicture") : Resume Next

L1:
        Dim oAtt As RDOAttachment
        Dim oAtts As RDOAttachments
        Dim iPass As Integer

        Select Case UCase(sPicture)
            Case "PHOTO"
                Dim sContactId As String = sState
                If UCase(Left(sContactId, 6)) = "PHOTO:" Then sContactId = Mid(sContactId, 7)
                If Len(sContactId) = 0 Then GoTo L2
                If Me.objLastContact Is Nothing Then
                    Me.objLastContact = Me.oMapiSess.GetMessageFromID(sContactId)
                ElseIf Me.objLastContact.EntryID <> sContactId Then
                    ReleaseObject(objLastContact)
                    Me.objLastContact = Me.oMapiSess.GetMessageFromID(sContactId)
                End If

                If objLastContact Is Nothing Then GoTo L2

                ' Errors are ignored from here on, so an unreadable attachment does not stop the
                ' loop.
                On Error Resume Next
                oAtts = objLastContact.Attachments
                If oAtts.Count = 0 Then GoTo L2

                For iPass = 1 To oAtts.Count
                    oAtt = oAtts.Item(iPass)
                    If UCase(oAtt.DisplayName) = "CONTACTPHOTO" Or _
                            InStr(".jpg,.png,.bmp", Right("xxx" & oAtt.DisplayName, 4), vbTextCompare) Then
                        Dim sFile As String = IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), GetGuid(False) & ".bmp")
                        oAtt.SaveAsFile(sFile)
                        GetPicture = sFile
                    End If
                Next
                ReleaseObject(oAtts)
                Exit Function
L2:

        End Select

        Return ""

    End Function
    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As String) As String

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED").OuterXml

    End Function
    ''' <summary>
    ''' Finds contacts for a filter. A Telephone or Who value narrows the folder with Restrict, then
    ''' TestContact checks each remaining contact. Up to MaxRows contacts are kept (100 by default),
    ''' sorted by DisplayName, and an empty result is FAILURE with NOROWS.
    ''' </summary>
    Public Function Search(ByVal sType As String, ByVal _Filter As String) As String

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.Search") : Resume Next

L1:
        Dim rdResult As New dbPacket("Packet")
        Dim rsEnt As dbPacket = rdResult("Entities", True)
        Dim iMax As Integer
        Dim iPtr As Integer = 1
        Dim rdFilter As dbPacket = StringToPacket(_Filter)
        Dim oContact As Object
        Dim oResults As RDOItems = Nothing
        Dim oContacts As RDOItems = Nothing
        Dim txSrch As String
        Dim sTel As String

        iMax = rdFilter.Value("MaxRows", 100)
        sTel = rdFilter.Value("Telephone")
        If Not TestSession() Then Return New dbResult("FAILURE", "NOSESSION", "Could not load session. Check settings and try again.").OuterXml
        If oFoldContacts Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE", "Could not load contacts folder").OuterXml

        oContacts = oFoldContacts.Items
        If oContacts Is Nothing Then Return New dbResult("FAILURE", "NOSESSION").OuterXml

        '--- Use restrict
        If Len(sTel) > 0 Then
            ' The restriction ORs a LIKE test over a fixed list of MAPI string properties, using
            ' %% as a placeholder for the search text.
            txSrch = "select * from Folder where (""http://schemas.microsoft.com/mapi/proptag/0x3a1a001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a08001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1b001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a09001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2f001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1c001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1e001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a02001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a21001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1d001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2e001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1f001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a57001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2c001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2d001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a4b001f"" LIKE '%%')"
            ' Only the last two characters of the number go into the pattern, as a coarse
            ' pre-filter, and single quotes are doubled. For example, "01234 5678" gives LIKE
            ' '%78%', and TestContact then checks the full number.
            txSrch = Replace(txSrch, "%%", "%" & Replace(Right(sTel, 2), "'", "''") & "%")
            oResults = oContacts.Restrict(txSrch)
            If oResults Is Nothing Then oResults = oContacts
        ElseIf Len(rdFilter.Value("Who")) > 0 Then
            txSrch = "select * from Folder where (""http://schemas.microsoft.com/mapi/proptag/0x3a1a001f"" LIKE '%%' OR "
            txSrch += """FullName"" LIKE '%%' OR "
            txSrch += """CompanyName"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a08001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1b001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a09001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2f001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1c001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1e001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a02001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a21001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1d001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2e001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a1f001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a57001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2c001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a2d001f"" LIKE '%%' OR "
            txSrch += """http://schemas.microsoft.com/mapi/proptag/0x3a4b001f"" LIKE '%%')"
            sTel = rdFilter.Value("Who")
            ' The whole Who text is used as the pattern, so for example "Smith" gives LIKE
            ' '%Smith%' on every listed field. The variable named for telephone also holds this
            ' text for the debug log.
            txSrch = Replace(txSrch, "%%", "%" & Replace(sTel, "'", "''") & "%")
            oResults = oContacts.Restrict(txSrch)
        End If
        ' When the restriction fails or is not built, every item in the contacts folder is
        ' scanned.
        If oResults Is Nothing Then oResults = oContacts

        Dim oWatch As New Stopwatch
        oWatch.Start()
        ' iMax counts down once for each accepted contact, and the walk stops when it reaches
        ' zero.
        While iPtr <= oResults.Count
            On Error Resume Next
            oContact = oResults.Item(iPtr)
            On Error GoTo L0
            iPtr += 1
            If Not oContact Is Nothing Then
                If TestContact(oContact, rdFilter) Then
                    rsEnt.Append(GetContact(oContact))
                    iMax -= 1
                End If
                ReleaseObject(oContact)
                If iMax <= 0 Then Exit While
            End If
        End While
        oWatch.Stop()
        If OutlookSrv.bDebug Then
            AppendLog("Search: (" & sTel & "): " & iPtr & " = " & oWatch.ElapsedMilliseconds)
        End If

        If OutlookSrv.bDebug Then AppendLog("Thread:" & Threading.Thread.CurrentThread.ManagedThreadId)

        '--- Must sort them now
        rsEnt.Sort("DisplayName", True)
        ReleaseObject(oResults)
        ReleaseObject(oContacts)

        If rsEnt.Count = 0 Then GoTo L2

        Return New dbResult("SUCCESS", rdResult).OuterXml

L2:     Return New dbResult("FAILURE", "NOROWS").OuterXml

    End Function
    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As Integer

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.ValidateDestination") : Resume Next

L1:
        If IsFalse(m_Config.Value("SendEmail")) Then Return 0

        If InStr(Trim(sDestination), " ") > 0 Then Return 0

        If InStr(Trim(sDestination), "@") > 0 Then Return 6
        Return 0

    End Function
    ''' <summary>
    ''' Creates an item of class IPM.IM in the messages folder, addresses it to Destination and
    ''' sends it. Errors are gathered in m_Error through the handler and returned as FAILURE with
    ''' UNDERLYING.
    ''' </summary>
    Public Function SendMessage(ByVal Destination As String, ByVal sPacket As String) As dbResult

        On Error GoTo L0
        GoTo L1
L0:     m_Error = Err.Description : AppendLog("Error: " & m_Error) : Resume Next

L1:
        Dim rd As dbPacket = StringToPacket(sPacket)
        Dim sMsg As String = rd.Value("Text")
        Dim oMsg As RDOMailClass
        Dim oMessages As RDOItems
        Dim oRecips As RDORecipients
        Dim oRecip As RDORecipient
        Dim sSubj As String

        m_Error = ""

        If oFoldMessages Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
        oMessages = oFoldMessages.Items

        ' When the packet has no Subject, "IM: " followed by the text is used. A subject longer
        ' than 80 characters becomes its first 77 plus "...", which is 80 in total.
        sSubj = rd.Value("Subject", "IM: " & sMsg)
        If Len(sSubj) > 80 Then sSubj = Left(sSubj, 77) & "..."

        oMsg = oMessages.Add("IPM.IM")
        oMsg.Subject = sSubj
        oMsg.Body = sMsg
        oRecips = oMsg.Recipients
        oRecip = oRecips.Add(Destination)
        oRecip.Resolve()
        oMsg.Send()

        ReleaseObject(oRecip)
        ReleaseObject(oRecips)
        ReleaseObject(oMsg)
        ReleaseObject(oMessages)

        If Len(m_Error) > 0 Then
            Return New dbResult("FAILURE", "UNDERLYING", m_Error)
        Else
            Return New dbResult("SUCCESS")
        End If

    End Function
    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function
    ''' <summary>
    ''' A contact passes only when every recognised filter field (WHO, WHERE, TELEPHONE) is found,
    ''' ignoring case, in that contact's text. Unknown fields and the COUNTRYCODE, LANGUAGECODE and
    ''' MAXROWS fields are skipped.
    ''' </summary>
    Private Function TestContact(ByVal oContact As RDOContactItem, ByVal xFilter As dbPacket) As Boolean

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.TestContact") : Resume Next

L1:
        Dim bCodes As Boolean = False
        Dim sText As StringBuilder
        Dim sVal As String
        Dim rdFilter As dbPacket

        ' A CountryCallingCode longer than two characters turns off the leading-space anchoring
        ' applied to short telephone values below.
        If Len(xFilter.Value("CountryCallingCode")) > 2 Then bCodes = True

        For Each rdFilter In xFilter.SubPackets
            sText = New StringBuilder
            sVal = rdFilter.ToString()
            Select Case UCase(rdFilter.Name)
                Case "COUNTRYCODE", "LANGUAGECODE", "MAXROWS" : GoTo NextItem
                Case "WHO"
                    ' Each field becomes its own line with a leading space, so a search value
                    ' starting with a space matches only at the start of a field.
                    sText.AppendLine(" " & Trim(oContact.FullName & ""))
                    sText.AppendLine(" " & Trim(oContact.CompanyName & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.PrimaryTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.Business2TelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.HomeTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.Home2TelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.OtherTelephoneNumber & ""))

                Case "WHERE"
                    sText.AppendLine(" " & Trim(oContact.BusinessAddressStreet & ""))
                    sText.AppendLine(" " & Trim(oContact.BusinessAddressCity & ""))
                    sText.AppendLine(" " & Trim(oContact.BusinessAddressState & ""))
                    sText.AppendLine(" " & Trim(oContact.BusinessAddressPostalCode & ""))
                    sText.AppendLine(" " & Trim(oContact.BusinessAddressCountry & ""))

                Case "WHAT"

                Case "TELEPHONE"
                    sText.AppendLine(" " & DigitsOnly(oContact.PrimaryTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.BusinessTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.Business2TelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.HomeTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.Home2TelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.MobileTelephoneNumber & ""))
                    sText.AppendLine(" " & DigitsOnly(oContact.OtherTelephoneNumber & ""))
                    sVal = DigitsOnly(sVal)
                    ' Values of seven digits or more lose their first two digits before matching,
                    ' so "12345678" is searched as "345678". Shorter values get a leading space,
                    ' unless codes are in use, so that they match only the start of a stored
                    ' number.
                    If Len(sVal) >= 7 Then sVal = Mid(sVal, 3) Else If Not bCodes Then sVal = " " & sVal
                Case Else : GoTo NextItem
            End Select

            If InStr(sText.ToString, sVal, vbTextCompare) = 0 Then Return False
NextItem:
        Next
        Return True

    End Function
    ''' <summary>
    ''' Frees the COM reference and clears the caller's variable through ByRef. A Nothing argument
    ''' is ignored, so releasing the same variable twice is harmless.
    ''' </summary>
    Public Sub ReleaseObject(ByRef oObject As Object)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  devOutlook.ReleaseObject") : Resume Next

L1:
        If oObject Is Nothing Then Exit Sub
        System.Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
        oObject = Nothing

    End Sub
    ''' <summary>
    ''' Returns False at once when no load has succeeded. When the session is missing or logged off,
    ''' it unloads and reloads on the calling thread and returns the new ready state.
    ''' </summary>
    Public Function TestSession() As Boolean
        Dim iErr As Integer = 0

        On Error GoTo L0 : GoTo L1
L0:     iErr = Err.Number : Resume Next

L1:
        If Not m_Ready Then Return False
        If Me.oMapiSess Is Nothing OrElse Not Me.oMapiSess.LoggedOn Then
            UnloadObjects()
            Load_Async()
        End If
        Return m_Ready

    End Function
    ''' <summary>
    ''' Two-argument form used by callers that have no value packet. Values is passed as Nothing.
    ''' </summary>
    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As String

        Return DoAction(sAction, sContactId, Nothing)

    End Function
    ''' <summary>
    ''' Returns page 1 of GetMessages as an XML string.
    ''' </summary>
    Public Function GetMessages(ByVal Filter As String, ByVal iMaxRows As Integer) As String

        Return GetMessages(Filter, iMaxRows, 1).OuterXml

    End Function
    Public Function GetPicture(ByVal sPicture As String) As String

        Return GetPicture(sPicture, "")

    End Function
    ''' <summary>
    ''' Returns page 1 of GetThreads as an XML string.
    ''' </summary>
    Public Function GetThreads(ByVal Filter As String, ByVal iMaxRows As Integer) As String

        Return GetThreads(Filter, iMaxRows, 1).OuterXml

    End Function
    ''' <summary>
    ''' Stamps the entry with the time to tenths of a second. The text is echoed to the main form's
    ''' log when that form exists, and to diagnostics output in debug mode. The row is then appended
    ''' to m_Log for GetProperty("LOG").
    ''' </summary>
    Private Sub AppendLog(ByVal sText As String)

        On Error GoTo L0 : GoTo L1
L0:     DealError(Err.Description & "  @  Device.AppendLog") : Resume Next

L1:
        Dim rd As New dbPacket("Row")

        rd.Value("Time") = Format(Now, "HH:mm:ss.f")
        rd.Value("Data") = sText

        If OutlookSrv.gfrmMain IsNot Nothing Then
            OutlookSrv.gfrmMain.LogAdd(sText)
        End If

        If OutlookSrv.bDebug Then DiagnosticsOutput(sText)
        m_Log.Append(rd)

    End Sub
    Public Function IsReady() As Boolean
        Return True
    End Function

End Class
