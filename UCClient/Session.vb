Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>A connection to the UC server. Requests and replies are packets, each sent as a frame:
''' a 4-byte little-endian length, then the packet's XML in UTF-8. A request carries Command, Entity
''' and RequestId; the server answers with Type Response and the same RequestId, and pushes Type
''' Monitor messages (MonitorId, Event, Id, Values) for the monitors this session opened.</summary>
Public Class Session

    Public Const DefaultPort As Integer = 21059
    Private Const DefaultTimeout As Integer = 10000

    Public Event AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
    Public Event AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
    Public Event AsyncResponse(ByVal sRequestId As String, ByVal Result As dbResult)

    Private m_Client As TcpClient
    Private m_Stream As NetworkStream
    Private ReadOnly m_SendLock As New Object
    Private ReadOnly m_Waiting As New Dictionary(Of String, dbResult)
    Private ReadOnly m_Live As New Dictionary(Of String, Object)
    Private m_RequestNo As Integer
    Private m_User As Entity
    Private ReadOnly m_Events As New Concurrent.BlockingCollection(Of Action)
    Private m_Raiser As Thread
    Private m_Policies As dbPacket = New dbPacket("Policies")

#Region " Connection "
    ''' <summary>Connects to "host" or "host:port" and logs in; an empty user logs in as the
    ''' user of this machine's account.</summary>
    Public Function AutoConnect(ByVal sServer As String, ByVal sAppName As String, ByVal sUser As String, ByVal sPassword As String, ByVal sMode As String) As dbResult
        If Trim(sServer) = "" Then Return New dbResult("FAILURE", "MISSINGPARAMETER", "No server")
        Close()
        Dim sHost As String = sServer, iPort As Integer = DefaultPort
        If sServer.Contains(":") Then
            sHost = sServer.Substring(0, sServer.LastIndexOf(":"c))
            iPort = CInt(Val(sServer.Substring(sServer.LastIndexOf(":"c) + 1)))
        End If
        Try
            m_Client = New TcpClient()
            m_Client.Connect(sHost, iPort)
            m_Stream = m_Client.GetStream()
        Catch ex As Exception
            m_Client = Nothing
            Return New dbResult("FAILURE", "NOTAVAILABLE", ex.Message)
        End Try
        Dim oReader As New Thread(AddressOf ReadLoop)
        oReader.IsBackground = True
        oReader.Start(m_Stream)
        If m_Raiser Is Nothing Then
            m_Raiser = New Thread(AddressOf RaiseLoop)
            m_Raiser.IsBackground = True
            m_Raiser.Start()
        End If

        Dim xLogin As New dbPacket("Packet")
        xLogin.Value("Application") = sAppName
        xLogin.Value("User") = If(sUser = "", Environment.UserName, sUser)
        xLogin.Value("Password") = sPassword
        xLogin.Value("Mode") = sMode
        Dim Result As dbResult = Request("Login", "", xLogin, "", DefaultTimeout)
        If Not Result.Success Then
            Close()
            Return Result
        End If
        m_Policies = Result.Packet.SubPacket("Policies", True).Clone()
        If Result.Packet.HasSubPacket("User") Then
            m_User = dbGetEntity("USER", New dbFilter("Id", Result.Packet.SubPacket("User").Id), Nothing, True)
        End If
        Return Result
    End Function

    Public ReadOnly Property Connected() As Boolean
        Get
            Return m_Client IsNot Nothing AndAlso m_Client.Connected
        End Get
    End Property

    Public ReadOnly Property User() As Entity
        Get
            Return m_User
        End Get
    End Property

    Public Function HasPolicy(ByVal sPolicy As String) As Boolean
        Return IsTrue(m_Policies.Value(sPolicy))
    End Function

    Public Sub Close()
        Dim oClient As TcpClient = m_Client
        m_Client = Nothing
        m_User = Nothing
        If oClient IsNot Nothing Then oClient.Close()
    End Sub
#End Region

#Region " Requests "
    Public Function dbGet(ByVal sEntity As String, ByVal Filter As dbPacket, Optional ByVal Fields As dbPacket = Nothing, Optional ByVal Sorts As dbPacket = Nothing, Optional ByVal Options As dbPacket = Nothing, Optional ByVal sRequestId As String = "") As dbResult
        Return Request("dbGet", sEntity, Parts("Filter", Filter, "Fields", Fields, "Sorts", Sorts, "Options", Options), sRequestId, Timeout(Options))
    End Function

    ''' <summary>Values may be a packet or an XML element.</summary>
    Public Function dbSet(ByVal sEntity As String, ByVal Filter As dbPacket, ByVal Values As Object, Optional ByVal Options As dbPacket = Nothing, Optional ByVal sRequestId As String = "") As dbResult
        If TypeOf Values Is XmlElement Then Values = New dbPacket(CType(Values, XmlElement))
        Return Request("dbSet", sEntity, Parts("Filter", Filter, "Values", CType(Values, dbPacket), "Options", Options), sRequestId, Timeout(Options))
    End Function

    Public Function dbCreate(ByVal sEntity As String, ByVal Values As dbPacket) As dbResult
        Return Request("dbCreate", sEntity, Parts("Values", Values), "", DefaultTimeout)
    End Function

    Public Function dbDelete(ByVal sEntity As String, ByVal Filter As dbPacket) As dbResult
        Return Request("dbDelete", sEntity, Parts("Filter", Filter), "", DefaultTimeout)
    End Function

    Public Function dbCommand(ByVal sEntity As String, ByVal sCommand As String, ByVal Packet As dbPacket, Optional ByVal sRequestId As String = "") As dbResult
        Dim xParts As dbPacket = Parts("Packet", Packet)
        xParts.Value("CommandName") = sCommand
        Return Request("dbCommand", sEntity, xParts, sRequestId, DefaultTimeout)
    End Function

    ''' <summary>Opens a monitor: the server sends Monitor messages for the rows that match, raised
    ''' as AsyncMonitor(sMonitorId, ADD|INITIAL|UPDATE|REMOVE, packet).</summary>
    Public Function dbMonitor(ByVal sEntity As String, ByVal sMonitorId As String, ByVal Filter As dbPacket, ByVal Events As dbPacket, ByVal Fields As dbPacket, ByVal Options As dbPacket, Optional ByVal sRequestId As String = "", Optional ByVal oTag As Object = Nothing) As dbResult
        Dim xParts As dbPacket = Parts("Filter", Filter, "Events", Events, "Fields", Fields, "Options", Options)
        xParts.Value("MonitorId") = sMonitorId
        Return Request("dbMonitor", sEntity, xParts, sRequestId, DefaultTimeout)
    End Function

    Public Sub dbMonitorEnd(ByVal sMonitorId As String)
        Dim xParts As New dbPacket("Packet")
        xParts.Value("MonitorId") = sMonitorId
        SyncLock m_Live
            m_Live.Remove(sMonitorId)
        End SyncLock
        Request("dbMonitorEnd", "", xParts, "IGNORE", DefaultTimeout)
    End Sub

    ''' <summary>The first row that matches, as an entity that follows the server's changes when
    ''' bMonitor is set; Nothing when no row matches.</summary>
    Public Function dbGetEntity(ByVal sEntity As String, ByVal Filter As dbPacket, ByVal Fields As dbPacket, Optional ByVal bMonitor As Boolean = False) As Entity
        Dim Result As dbResult = dbGet(sEntity, Filter, Fields)
        If Not Result.Success OrElse Not Result.FirstEntity.Valid() Then Return Nothing
        Dim oEntity As New Entity(Result.FirstEntity)
        If bMonitor Then
            oEntity.Follow(Me, sEntity, "ENTITY:" & GetGuid(False), Fields)
        End If
        Return oEntity
    End Function

    ''' <summary>The rows that match, as a list that follows additions, changes and removals when
    ''' bMonitor is set.</summary>
    Public Function dbGetEntities(ByVal sEntity As String, ByVal Filter As dbPacket, ByVal Fields As dbPacket, Optional ByVal bMonitor As Boolean = False) As Entities
        Dim oEntities As New Entities()
        Dim Result As dbResult = dbGet(sEntity, Filter, Fields)
        For Each xRow As dbPacket In Result.Entities
            oEntities.Apply("INITIAL", xRow.Id, xRow)
        Next
        If bMonitor Then
            Dim sMonitorId As String = "ENTITIES:" & GetGuid(False)
            oEntities.Follow(Me, sMonitorId)
            dbMonitor(sEntity, sMonitorId, Filter, Nothing, Fields, Nothing)
        End If
        Return oEntities
    End Function

    ''' <summary>Sends a command packet as it is (Command, Entity, Id, RequestId and parameters);
    ''' the reply comes as AsyncResponse.</summary>
    Public Sub Send(ByVal Packet As dbPacket)
        Write(Packet)
    End Sub

    Friend Sub Register(ByVal sMonitorId As String, ByVal oTarget As Object)
        SyncLock m_Live
            m_Live(sMonitorId) = oTarget
        End SyncLock
    End Sub

    Private Shared Function Timeout(ByVal Options As dbPacket) As Integer
        If Options Is Nothing Then Return DefaultTimeout
        Return CInt(Options.Value("Timeout", DefaultTimeout))
    End Function

    Private Shared Function Parts(ByVal ParamArray oParts() As Object) As dbPacket
        Dim xParts As New dbPacket("Packet")
        For i As Integer = 0 To oParts.Length - 2 Step 2
            Dim xPart As dbPacket = CType(oParts(i + 1), dbPacket)
            If xPart IsNot Nothing AndAlso xPart.Valid() Then xParts.SubPacket(CStr(oParts(i)), True) = xPart
        Next
        Return xParts
    End Function

    ''' <summary>Sends a request. Without a request id it waits for the reply; "IGNORE" sends it and
    ''' forgets it; any other id returns PENDING at once and the reply comes as AsyncResponse.</summary>
    Private Function Request(ByVal sCommand As String, ByVal sEntity As String, ByVal xParts As dbPacket, ByVal sRequestId As String, ByVal iTimeout As Integer) As dbResult
        If Not Connected Then Return New dbResult("FAILURE", "NOSESSION")
        Dim xPacket As dbPacket = xParts.Clone("Packet")
        xPacket.Value("Command") = sCommand
        xPacket.Value("Entity") = sEntity
        Dim bWait As Boolean = (sRequestId = "")
        If bWait Then sRequestId = "R" & Interlocked.Increment(m_RequestNo)
        xPacket.Value("RequestId") = sRequestId
        If Not bWait Then
            If Not Write(xPacket) Then Return New dbResult("FAILURE", "NOTREADY")
            Return New dbResult("PENDING")
        End If
        SyncLock m_Waiting
            m_Waiting(sRequestId) = Nothing
            If Not Write(xPacket) Then
                m_Waiting.Remove(sRequestId)
                Return New dbResult("FAILURE", "NOTREADY")
            End If
            Dim dEnd As Date = Now.AddMilliseconds(iTimeout)
            While m_Waiting(sRequestId) Is Nothing AndAlso Now < dEnd AndAlso Connected
                Monitor.Wait(m_Waiting, 100)
            End While
            Dim Result As dbResult = m_Waiting(sRequestId)
            m_Waiting.Remove(sRequestId)
            Return If(Result, New dbResult("FAILURE", If(Connected, "TIMEOUT", "NOTREADY")))
        End SyncLock
    End Function
#End Region

#Region " Wire "
    Private Function Write(ByVal xPacket As dbPacket) As Boolean
        Try
            Dim aData() As Byte = Text.Encoding.UTF8.GetBytes(xPacket.OuterXml)
            SyncLock m_SendLock
                m_Stream.Write(BitConverter.GetBytes(aData.Length), 0, 4)
                m_Stream.Write(aData, 0, aData.Length)
            End SyncLock
            Return True
        Catch ex As Exception
            DealError(ex.Message & "  @  Session.Write")
            Return False
        End Try
    End Function

    Private Shared Function ReadFrame(ByVal oStream As Stream) As dbPacket
        Dim aLength() As Byte = ReadBytes(oStream, 4)
        If aLength Is Nothing Then Return Nothing
        Dim aData() As Byte = ReadBytes(oStream, BitConverter.ToInt32(aLength, 0))
        If aData Is Nothing Then Return Nothing
        Return If(StringToPacket(Text.Encoding.UTF8.GetString(aData)), New dbPacket("Packet"))
    End Function

    Private Shared Function ReadBytes(ByVal oStream As Stream, ByVal iCount As Integer) As Byte()
        Dim aData(iCount - 1) As Byte
        Dim iRead As Integer = 0
        While iRead < iCount
            Dim n As Integer = oStream.Read(aData, iRead, iCount - iRead)
            If n <= 0 Then Return Nothing
            iRead += n
        End While
        Return aData
    End Function

    Private Sub ReadLoop(ByVal oState As Object)
        Dim oStream As Stream = CType(oState, Stream)
        Try
            Do
                Dim xPacket As dbPacket = ReadFrame(oStream)
                If xPacket Is Nothing Then Exit Do
                Dispatch(xPacket)
            Loop
        Catch ex As Exception
        End Try
        If m_Stream Is oStream Then
            Close()
            SyncLock m_Waiting
                Monitor.PulseAll(m_Waiting)
            End SyncLock
            m_Events.Add(Sub() RaiseEvent AsyncEvent("SESSION", "DISCONNECTED", New dbPacket("Packet")))
        End If
    End Sub

    ''' <summary>Raises the server's messages in order on a thread of their own, so that a handler
    ''' may make requests while the reader goes on reading their replies.</summary>
    Private Sub RaiseLoop()
        For Each oAction As Action In m_Events.GetConsumingEnumerable()
            Try
                oAction()
            Catch ex As Exception
                DealError(ex.Message & "  @  Session.RaiseLoop")
            End Try
        Next
    End Sub

    Private Sub Dispatch(ByVal xPacket As dbPacket)
        Select Case UCase(CStr(xPacket.Value("Type")))
            Case "RESPONSE"
                Dim sRequestId As String = CStr(xPacket.Value("RequestId"))
                xPacket.Remove("Type")
                SyncLock m_Waiting
                    If m_Waiting.ContainsKey(sRequestId) Then
                        m_Waiting(sRequestId) = New dbResult(xPacket)
                        Monitor.PulseAll(m_Waiting)
                        Return
                    End If
                End SyncLock
                If UCase(sRequestId) <> "IGNORE" Then m_Events.Add(Sub() RaiseEvent AsyncResponse(sRequestId, New dbResult(xPacket)))
            Case "MONITOR"
                Dim sMonitorId As String = CStr(xPacket.Value("MonitorId"))
                Dim sEvent As String = UCase(CStr(xPacket.Value("Event")))
                Dim oTarget As Object = Nothing
                SyncLock m_Live
                    m_Live.TryGetValue(sMonitorId, oTarget)
                End SyncLock
                If TypeOf oTarget Is Entity Then
                    m_Events.Add(Sub() CType(oTarget, Entity).Apply(sEvent, xPacket.SubPacket("Values")))
                ElseIf TypeOf oTarget Is Entities Then
                    m_Events.Add(Sub() CType(oTarget, Entities).Apply(sEvent, CStr(xPacket.Value("Id")), xPacket.SubPacket("Values")))
                Else
                    m_Events.Add(Sub() RaiseEvent AsyncMonitor(sMonitorId, sEvent, xPacket))
                End If
            Case Else
                m_Events.Add(Sub() RaiseEvent AsyncEvent(CStr(xPacket.Value("Category")), CStr(xPacket.Value("Name")), xPacket))
        End Select
    End Sub
#End Region

End Class
