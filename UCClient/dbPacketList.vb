''' <summary>The children of a packet, or those of one name: a live list, so Add appends to the
''' packet and Count and the index follow removals.</summary>
Public Class dbPacketList
    Implements IEnumerable(Of dbPacket)

    Private ReadOnly m_Parent As XmlElement
    Private ReadOnly m_Name As String

    Friend Sub New(ByVal oParent As XmlElement, ByVal sName As String)
        m_Parent = oParent
        m_Name = sName
    End Sub

    Private Function Items() As List(Of dbPacket)
        If m_Parent Is Nothing Then Return New List(Of dbPacket)
        Return m_Parent.ChildNodes.OfType(Of XmlElement)() _
            .Where(Function(e) m_Name = "" OrElse String.Equals(XmlConvert.DecodeName(e.LocalName), m_Name, StringComparison.OrdinalIgnoreCase)) _
            .Select(Function(e) New dbPacket(e)).ToList()
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return Items().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As dbPacket
        Get
            Return Items()(iIndex)
        End Get
    End Property

    Public Sub Add(ByVal oPacket As dbPacket)
        If m_Parent IsNot Nothing Then CType(New dbPacket(m_Parent), dbPacket).AppendChild(oPacket)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of dbPacket) Implements IEnumerable(Of dbPacket).GetEnumerator
        Return Items().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Shared Widening Operator CType(ByVal oList As dbPacketList) As dbPacket()
        Return oList.Items().ToArray()
    End Operator
End Class
