''' <summary>A row of the server, kept up to date when it is followed: each change that the server
''' reports is merged in and raised as Updated with the names of the changed fields.</summary>
Public Class Entity
    Inherits dbPacket
    Implements IDisposable

    Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)

    Private m_Session As Session
    Private m_MonitorId As String = ""

    Public Sub New(ByVal xRow As dbPacket)
        MyBase.New(xRow.Clone("Entity").XmlElement())
    End Sub

    Friend Sub Follow(ByVal oSession As Session, ByVal sEntity As String, ByVal sMonitorId As String, ByVal Fields As dbPacket)
        m_Session = oSession
        m_MonitorId = sMonitorId
        oSession.Register(sMonitorId, Me)
        oSession.dbMonitor(sEntity, sMonitorId, New dbFilter("Id", Id), Nothing, Fields, Nothing)
    End Sub

    ''' <summary>Merges the values in and returns the names of the fields that changed, comma-separated.</summary>
    Friend Function MergeChanges(ByVal xValues As dbPacket) As String
        Dim oChanges As New List(Of String)
        For Each xValue As dbPacket In xValues.SubPackets
            If SubPacket(xValue.Name).OuterXml <> xValue.OuterXml Then oChanges.Add(xValue.Name)
        Next
        Merge(xValues)
        Return Join(oChanges.ToArray(), ",")
    End Function

    Friend Sub Apply(ByVal sEvent As String, ByVal xValues As dbPacket)
        If sEvent = "REMOVE" OrElse Not xValues.Valid() Then Return
        Dim sChanges As String = MergeChanges(xValues)
        If sChanges <> "" Then RaiseEvent Updated(Id, Me, sChanges)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Session IsNot Nothing AndAlso m_MonitorId <> "" Then m_Session.dbMonitorEnd(m_MonitorId)
        m_MonitorId = ""
    End Sub
End Class

''' <summary>The rows of the server that match a filter, kept up to date when followed.</summary>
Public Class Entities
    Implements IEnumerable(Of dbPacket), IDisposable

    Public Event Added(ByVal sEntityId As String, ByVal Entity As dbPacket)
    Public Event Removed(ByVal sEntityId As String)
    Public Event Updated(ByVal sEntityId As String, ByVal Entity As dbPacket, ByVal sChanges As String)

    Private ReadOnly m_Rows As New List(Of Entity)
    Private m_Session As Session
    Private m_MonitorId As String = ""

    Friend Sub Follow(ByVal oSession As Session, ByVal sMonitorId As String)
        m_Session = oSession
        m_MonitorId = sMonitorId
        oSession.Register(sMonitorId, Me)
    End Sub

    Friend Sub Apply(ByVal sEvent As String, ByVal sId As String, ByVal xValues As dbPacket)
        Dim oRow As Entity
        SyncLock m_Rows
            oRow = m_Rows.FirstOrDefault(Function(r) r.Id = sId)
            If sEvent = "REMOVE" Then
                If oRow Is Nothing Then Return
                m_Rows.Remove(oRow)
            ElseIf oRow Is Nothing Then
                oRow = New Entity(xValues)
                If oRow.Id = "" Then oRow.Value("Id") = sId
                m_Rows.Add(oRow)
                sEvent = "ADD"
            End If
        End SyncLock
        If sEvent = "REMOVE" Then
            RaiseEvent Removed(sId)
        ElseIf sEvent = "ADD" Then
            RaiseEvent Added(sId, oRow)
        Else
            Dim sChanges As String = oRow.MergeChanges(xValues)
            If sChanges <> "" Then RaiseEvent Updated(sId, oRow, sChanges)
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
        SyncLock m_Rows
            Return m_Rows.Cast(Of dbPacket)().ToList().GetEnumerator()
        End SyncLock
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Session IsNot Nothing AndAlso m_MonitorId <> "" Then m_Session.dbMonitorEnd(m_MonitorId)
        m_MonitorId = ""
    End Sub
End Class

''' <summary>A peer of a device (a device or a user, its id "Device:x" or "User:x"), read through the
''' device and kept up to date from its PeerEvent when monitored.</summary>
Public Class Peer
    Inherits dbPacket

    Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
    Public Event Removed(ByVal sEntityId As String)

    Private WithEvents m_Device As Interfaces.IDevicePeers
    Private ReadOnly m_PeerId As String

    Public Sub New(ByVal oDevice As Interfaces.IDevicePeers, ByVal sId As String, ByVal bMonitor As Boolean)
        MyBase.New(CType(Nothing, XmlElement))
        m_PeerId = sId
        Dim xPeer As dbPacket = oDevice.GetPeer(sId)
        If xPeer IsNot Nothing AndAlso xPeer.Valid() Then m_Element = xPeer.Clone("Peer").XmlElement()
        If bMonitor Then
            m_Device = oDevice
            If TypeOf oDevice Is Interfaces.IDeviceTelephony Then CType(oDevice, Interfaces.IDeviceTelephony).MonitorPeer(sId)
        End If
    End Sub

    Private Sub m_Device_PeerEvent(ByVal Vars As dbPacket) Handles m_Device.PeerEvent
        If Not String.Equals(CStr(Vars.Value("Id")), m_PeerId, StringComparison.OrdinalIgnoreCase) Then Return
        If UCase(CStr(Vars.Value("Event"))) = "PEERREMOVE" Then
            RaiseEvent Removed(m_PeerId)
            Return
        End If
        If Not Valid() Then m_Element = New dbPacket("Peer").XmlElement()
        Dim oChanges As New List(Of String)
        For Each xValue As dbPacket In Vars.SubPackets
            If xValue.Name <> "Event" AndAlso SubPacket(xValue.Name).OuterXml <> xValue.OuterXml Then
                oChanges.Add(xValue.Name)
                SubPacket(xValue.Name, True) = xValue
            End If
        Next
        If oChanges.Count > 0 Then RaiseEvent Updated(m_PeerId, Me, Join(oChanges.ToArray(), ","))
    End Sub
End Class
