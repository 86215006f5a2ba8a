Imports System.Runtime.Serialization

''' <summary>The result of a request: a status word (SUCCESS, FAILURE, PENDING, ...), an error code
''' and text, and a payload packet that holds them as Result, ErrorCode and ErrorText.</summary>
<Serializable()>
Public Class dbResult
    Implements ISerializable

    Private m_Packet As dbPacket

    Public Sub New()
        m_Packet = New dbPacket("Packet")
    End Sub

    ''' <summary>A status word, or a whole result as XML (as OuterXml gives it).</summary>
    Public Sub New(ByVal sStatus As String)
        If sStatus IsNot Nothing AndAlso sStatus.TrimStart().StartsWith("<") Then
            m_Packet = StringToPacket(sStatus)
            If m_Packet Is Nothing OrElse Not m_Packet.Valid() Then
                m_Packet = New dbPacket("Packet")
                SetStatus("FAILURE", "DATAERROR", "")
            End If
        Else
            m_Packet = New dbPacket("Packet")
            SetStatus(sStatus, "", "")
        End If
    End Sub

    Public Sub New(ByVal sStatus As String, ByVal sErrorCode As String, Optional ByVal sErrorText As String = "")
        m_Packet = New dbPacket("Packet")
        SetStatus(sStatus, sErrorCode, sErrorText)
    End Sub

    ''' <summary>A status with a copy of the packet as payload.</summary>
    Public Sub New(ByVal sStatus As String, ByVal oPacket As dbPacket)
        m_Packet = If(oPacket Is Nothing OrElse Not oPacket.Valid(), New dbPacket("Packet"), oPacket.Clone())
        SetStatus(sStatus, "", "")
    End Sub

    Public Sub New(ByVal oResult As dbResult)
        m_Packet = If(oResult Is Nothing, New dbResult("FAILURE", "NODATA").Packet, oResult.Packet.Clone())
    End Sub

    ''' <summary>A packet that is itself a result, its status in Result.</summary>
    Public Sub New(ByVal oPacket As dbPacket)
        If oPacket Is Nothing OrElse Not oPacket.Valid() Then
            m_Packet = New dbPacket("Packet")
            SetStatus("FAILURE", "DATAERROR", "")
        Else
            m_Packet = oPacket
        End If
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(info.GetString("Xml"))
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Xml", OuterXml)
    End Sub

    Private Sub SetStatus(ByVal sStatus As String, ByVal sErrorCode As String, ByVal sErrorText As String)
        m_Packet.Value("Result") = sStatus
        m_Packet.Value("ErrorCode") = sErrorCode
        m_Packet.Value("ErrorText") = sErrorText
    End Sub

    Public ReadOnly Property Status() As String
        Get
            Return CStr(m_Packet.Value("Result"))
        End Get
    End Property

    Public ReadOnly Property Success() As Boolean
        Get
            Return UCase(Status) = "SUCCESS"
        End Get
    End Property

    Public ReadOnly Property Pending() As Boolean
        Get
            Return UCase(Status) = "PENDING"
        End Get
    End Property

    Public ReadOnly Property ErrorCode() As String
        Get
            Return CStr(m_Packet.Value("ErrorCode"))
        End Get
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return CStr(m_Packet.Value("ErrorText"))
        End Get
    End Property

    Public ReadOnly Property Packet() As dbPacket
        Get
            Return m_Packet
        End Get
    End Property

    Public ReadOnly Property Value(ByVal sPath As String, Optional ByVal oDefault As Object = "") As Object
        Get
            Return m_Packet.Value(sPath, oDefault)
        End Get
    End Property

    ''' <summary>The first row of Entities; an invalid packet when there is none.</summary>
    Public ReadOnly Property FirstEntity() As dbPacket
        Get
            Return m_Packet.SubPacket("Entities\#1")
        End Get
    End Property

    Public ReadOnly Property Entities() As dbPacketList
        Get
            Return m_Packet.SubPacket("Entities").SubPackets
        End Get
    End Property

    Public Function Rows(ByVal sName As String) As IEnumerable(Of dbRow)
        Return m_Packet.SubPacket(sName).SubPackets.Select(Function(p) New dbRow(p.XmlElement())).ToList()
    End Function

    Public ReadOnly Property OuterXml() As String
        Get
            Return m_Packet.OuterXml
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Status
    End Function
End Class
