' Lets a remote client list the local messaging profiles, the stores of one profile and the folder
' tree of a store, each returned as XML from a dbPacket tree. GetProfiles and GetStores each
' release any earlier session and open a new one in m_Session. GetStores logs that session on, and
' GetFolders reads from it, so GetStores must run before GetFolders. Public methods pass runtime
' errors to DealError and carry on at the next statement.
Imports RDO = interop.outlookmodel

Public Class DeviceConfig
    Inherits MarshalByRefObject
    Implements IDisposable

    ''' <summary>
    ''' One session per instance, replaced by GetProfiles and GetStores and released in Dispose.
    ''' </summary>
    Private m_Session As RDO.RDOSession

    ''' <summary>
    ''' Shared by all instances: counts objects created but not yet disposed.
    ''' </summary>
    Private Shared gCount As Integer = 0

    Public Sub New()
        ' An error jumps to L0, goes to DealError tagged with the method name, and Resume Next
        ' continues after the failing statement; GoTo L1 skips the handler on the normal path.
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & " @ devOutlook.New")
        Resume Next
L1:
        gCount += 1
        If Not gfrmMain Is Nothing Then gfrmMain.LogAdd("Config+: " & gCount)
    End Sub

    Public Function GetProfiles() As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.GetProfiles")
        Resume Next
L1:
        Dim oPacket As dbPacket

        Dim xPacket As dbPacket = New dbPacket("Profiles")

        If Not gfrmMain Is Nothing Then gfrmMain.LogAdd("GetProfiles")

        ReleaseSession()
        m_Session = CreateObject("OutlookModel.rdoSession")

        Dim sProfile As String

        For Each sProfile In m_Session.Profiles
            oPacket = New dbPacket("Profile")
            oPacket.Value("Name") = sProfile
            xPacket.Append(oPacket)
        Next

        Return xPacket.OuterXml
    End Function

    Public Function GetStores(ByVal sProfile As String) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.GetStores")
        Resume Next
L1:
        Dim oPacket As dbPacket

        Dim xPacket As dbPacket = New dbPacket("Stores")

        If Not gfrmMain Is Nothing Then gfrmMain.LogAdd("GetStores: " & sProfile)

        ReleaseSession()
        m_Session = CreateObject("OutlookModel.rdoSession")
        ' Stays logged on after this call returns, for later GetFolders calls, until
        ' ReleaseSession.
        m_Session.Logon(sProfile, , False, True)

        Dim Idx As Integer

        ' Indexed from 1; stores whose StoreKind is 0 or 4 are left out.
        For Idx = 1 To m_Session.Stores.Count
            If m_Session.Stores._Item(Idx).StoreKind <> 0 AndAlso m_Session.Stores._Item(Idx).StoreKind <> 4 Then
                oPacket = New dbPacket("Store")
                oPacket.Value("Name") = m_Session.Stores._Item(Idx).Name
                xPacket.Append(oPacket)
            End If
        Next

        Return xPacket.OuterXml
    End Function

    Public Function GetFolders(ByVal sProfile As String, ByVal sStore As String) As String
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.GetFolders")
        Resume Next
L1:
        Dim oStore As RDO.RDOStore
        Dim xPacket As dbPacket = New dbPacket("Folders")

        If Not gfrmMain Is Nothing Then gfrmMain.LogAdd("GetFolders: " & sProfile & "," & sStore)

        ' Uses the store from the session of the last GetStores; sProfile is only logged.
        oStore = m_Session.Stores._Item(sStore)

        AddFolders(xPacket, oStore.RootFolder)

        Return xPacket.OuterXml
    End Function

    Private Sub AddFolders(ByVal xItems As dbPacket, ByVal fld As RDO.RDOFolder)
        ' An error skips only its statement, so the walk goes on with the other folders.
        On Error Resume Next

        Dim flds As RDO.RDOFolders = fld.Folders

        Dim oPacket As dbPacket
        Dim Idx As Integer
        Dim sName As String

        If flds Is Nothing Then Exit Sub

        For Idx = 1 To flds.Count
            ' Reset so a failed Name read cannot reuse the previous folder's name.
            sName = ""
            sName = flds._Item(Idx).Name
            ' Only the direct parent is prefixed: Sub under Inbox becomes "Inbox\Sub", and Deeper
            ' under Sub becomes "Sub\Deeper".
            If (flds._Item(Idx).Parent).Name <> "IPM_SUBTREE" Then sName = (flds._Item(Idx).Parent).Name & "\" & sName
            If Len(sName) Then
                ' Case-insensitive, and it also drops that folder's subfolders, since the
                ' recursion below is skipped.
                If UCase(sName) = "DELETED ITEMS" Then Continue For
                oPacket = New dbPacket("Folder")
                oPacket.Value("Name") = sName
                ' Contact is tested first, so a folder gets at most one flag.
                If InStr(flds._Item(Idx).DefaultMessageClass, ".Contact", CompareMethod.Text) > 0 Then
                    oPacket.Value("Contact") = "1"
                ElseIf InStr(flds._Item(Idx).DefaultMessageClass, ".Appointment", CompareMethod.Text) > 0 Then
                    oPacket.Value("Appointment") = "1"
                End If
                xItems.Append(oPacket)
                ' Depth-first, so each folder's subfolders follow it directly in the flat list.
                AddFolders(xItems, flds._Item(Idx))
            End If
        Next
    End Sub

    Public Function IsReady() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Logs off before releasing the COM object, then clears the field so a second call returns at
    ''' once.
    ''' </summary>
    Private Sub ReleaseSession()
        If m_Session Is Nothing Then Exit Sub
        If m_Session.LoggedOn = True Then m_Session.Logoff()
        Runtime.InteropServices.Marshal.ReleaseComObject(m_Session)
        m_Session = Nothing
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Device.Dispose")
        Resume Next
L1:
        ' A repeated Dispose leaves gCount and the session alone.
        If Not Me.disposedValue Then
            If disposing Then
                gCount -= 1
                If Not gfrmMain Is Nothing Then gfrmMain.LogAdd("Config-: " & gCount)
                ReleaseSession()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
