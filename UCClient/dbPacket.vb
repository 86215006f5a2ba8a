Imports System.Runtime.Serialization

''' <summary>
''' A packet of named values: a view on one XML element. Paths are separated by "\", a segment
''' "#n" is the n-th child (1-based) and names match without regard to case. Packets returned by
''' SubPacket and SubPackets are live views on the same XML; a missing one is an invalid packet.
''' </summary>
<Serializable()>
Public Class dbPacket
    Implements ISerializable

    Protected m_Element As XmlElement
    Private m_ToStringName As String = ""

    Public Sub New()
        Me.New("Packet")
    End Sub

    Public Sub New(ByVal sName As String)
        Dim oDoc As New XmlDocument()
        m_Element = oDoc.CreateElement(EncodeName(sName))
        oDoc.AppendChild(m_Element)
    End Sub

    Public Sub New(ByVal sName As String, ByVal sValueList As String)
        Me.New(sName)
        AppendValues(sValueList)
    End Sub

    Public Sub New(ByVal oElement As XmlElement)
        m_Element = oElement
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim oPacket As dbPacket = StringToPacket(info.GetString("Xml"))
        If oPacket IsNot Nothing Then m_Element = oPacket.m_Element
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Xml", OuterXml)
    End Sub

    Public Shared Widening Operator CType(ByVal oElement As XmlElement) As dbPacket
        Return New dbPacket(oElement)
    End Operator

#Region " Names and paths "
    Friend Shared Function EncodeName(ByVal sName As String) As String
        If sName = "" Then Return "Packet"
        Return XmlConvert.EncodeLocalName(sName)
    End Function

    Private Shared Function Segments(ByVal sPath As String) As String()
        Return Split(If(sPath, ""), "\").Where(Function(s) s <> "").ToArray()
    End Function

    Private Shared Function ChildElements(ByVal oParent As XmlElement) As List(Of XmlElement)
        Return oParent.ChildNodes.OfType(Of XmlElement)().ToList()
    End Function

    Private Shared Function FindChild(ByVal oParent As XmlElement, ByVal sSegment As String) As XmlElement
        If oParent Is Nothing Then Return Nothing
        Dim oChildren As List(Of XmlElement) = ChildElements(oParent)
        If sSegment.StartsWith("#") AndAlso IsNumeric(sSegment.Substring(1)) Then
            Dim i As Integer = CInt(sSegment.Substring(1))
            Return If(i >= 1 AndAlso i <= oChildren.Count, oChildren(i - 1), Nothing)
        End If
        Return oChildren.FirstOrDefault(Function(e) String.Equals(XmlConvert.DecodeName(e.LocalName), sSegment, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The element at the path, created on the way when bCreate is set.</summary>
    Protected Function FindElement(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As XmlElement
        Dim oCurrent As XmlElement = m_Element
        If oCurrent Is Nothing Then Return Nothing
        For Each sSegment As String In Segments(sPath)
            Dim oNext As XmlElement = FindChild(oCurrent, sSegment)
            If oNext Is Nothing Then
                If Not bCreate OrElse sSegment.StartsWith("#") Then Return Nothing
                oNext = oCurrent.OwnerDocument.CreateElement(EncodeName(sSegment))
                oCurrent.AppendChild(oNext)
            End If
            oCurrent = oNext
        Next
        Return oCurrent
    End Function

    Private Function LastName(ByVal sPath As String) As String
        Dim s() As String = Segments(sPath)
        Return If(s.Length = 0, "", s(s.Length - 1))
    End Function

    Private Function ParentPath(ByVal sPath As String) As String
        Dim s() As String = Segments(sPath)
        Return Join(s.Take(Math.Max(s.Length - 1, 0)).ToArray(), "\")
    End Function
#End Region

#Region " Values "
    ''' <summary>The text at the path, converted to the type of the default; the default when absent.
    ''' Setting "" or Nothing removes the element unless the second argument is True.</summary>
    Public Property Value(ByVal sPath As String, Optional ByVal oDefault As Object = "") As Object
        Get
            Dim oElement As XmlElement = FindElement(sPath)
            If oElement Is Nothing Then Return If(oDefault, "")
            Return ConvertTo(oElement.InnerText, oDefault)
        End Get
        Set(ByVal value As Object)
            Dim bForce As Boolean = TypeOf oDefault Is Boolean AndAlso CBool(oDefault)
            If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                If Not bForce Then
                    Remove(sPath)
                    Return
                End If
                value = ""
            End If
            Dim oElement As XmlElement = FindElement(sPath, True)
            If oElement Is Nothing Then Return
            If TypeOf value Is dbPacket Then
                oElement.InnerXml = CType(value, dbPacket).InnerXml
            ElseIf TypeOf value Is Boolean Then
                oElement.InnerText = If(CBool(value), "1", "0")
            Else
                oElement.InnerText = CStr(value)
            End If
        End Set
    End Property

    ''' <summary>The value at the path; p(path, True) is the sub-packet there, made when absent.</summary>
    Default Public Property Item(ByVal sPath As String, Optional ByVal oDefault As Object = "") As Object
        Get
            If TypeOf oDefault Is Boolean AndAlso CBool(oDefault) Then Return SubPacket(sPath, True)
            Return Value(sPath, oDefault)
        End Get
        Set(ByVal value As Object)
            Me.Value(sPath, oDefault) = value
        End Set
    End Property

    Private Shared Function ConvertTo(ByVal sText As String, ByVal oDefault As Object) As Object
        If oDefault Is Nothing OrElse TypeOf oDefault Is String Then Return sText
        Try
            If TypeOf oDefault Is Boolean Then Return IsTrue(sText)
            Return Convert.ChangeType(sText, oDefault.GetType(), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return oDefault
        End Try
    End Function

    Public Function HasValue(ByVal sPath As String) As Boolean
        Return FindElement(sPath) IsNot Nothing
    End Function

    Public Function HasSubPacket(ByVal sPath As String) As Boolean
        Return FindElement(sPath) IsNot Nothing
    End Function

    Public ReadOnly Property Id() As String
        Get
            Return CStr(Value("Id"))
        End Get
    End Property

    ''' <summary>Adds a child even when one of that name exists (an OR list in a filter); a path
    ''' adds it under its parents, created when missing ("Unique\ThreadMessageId").</summary>
    Public Sub Add(ByVal sName As String, ByVal oValue As Object)
        If m_Element Is Nothing Then Return
        Dim sParent As String = ParentPath(sName)
        Dim oParent As XmlElement = If(sParent = "", m_Element, FindElement(sParent, True))
        If oParent Is Nothing Then Return
        Dim oChild As XmlElement = m_Element.OwnerDocument.CreateElement(EncodeName(LastName(sName)))
        oChild.InnerText = If(TypeOf oValue Is Boolean, If(CBool(oValue), "1", "0"), CStr(oValue))
        oParent.AppendChild(oChild)
    End Sub

    ''' <summary>Adds the children of a list "Name=Value,Name2=Value2"; "||" stands for a comma.
    ''' A name alone adds an empty element; names may be paths.</summary>
    Public Sub AppendValues(ByVal sValueList As String)
        If m_Element Is Nothing OrElse sValueList Is Nothing Then Return
        For Each sItem As String In sValueList.Replace("||", vbNullChar).Split(","c)
            sItem = sItem.Replace(vbNullChar, ",")
            If Trim(sItem) = "" Then Continue For
            Dim iEq As Integer = sItem.IndexOf("="c)
            Dim sName As String = Trim(If(iEq < 0, sItem, sItem.Substring(0, iEq)))
            Dim sValue As String = If(iEq < 0, "", sItem.Substring(iEq + 1))
            Dim sParent As String = ParentPath(sName)
            Dim oParent As XmlElement = If(sParent = "", m_Element, FindElement(sParent, True))
            Dim oChild As XmlElement = m_Element.OwnerDocument.CreateElement(EncodeName(LastName(sName)))
            oChild.InnerText = sValue
            oParent.AppendChild(oChild)
        Next
    End Sub

    Public Property Attribute(ByVal sName As String, Optional ByVal sDefault As String = "") As String
        Get
            If m_Element Is Nothing OrElse Not m_Element.HasAttribute(sName) Then Return sDefault
            Return m_Element.GetAttribute(sName)
        End Get
        Set(ByVal value As String)
            If m_Element Is Nothing Then Return
            If value Is Nothing Then m_Element.RemoveAttribute(sName) Else m_Element.SetAttribute(sName, value)
        End Set
    End Property
#End Region

#Region " Sub-packets "
    ''' <summary>A live view on the child at the path (created when bCreate), or an invalid packet.
    ''' Setting stores a copy of the value under the path's last name; Nothing removes it.</summary>
    Public Property SubPacket(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As dbPacket
        Get
            Return New dbPacket(FindElement(sPath, bCreate))
        End Get
        Set(ByVal value As dbPacket)
            Dim oOld As XmlElement = FindElement(sPath)
            If value Is Nothing OrElse Not value.Valid() Then
                If oOld IsNot Nothing Then oOld.ParentNode.RemoveChild(oOld)
                Return
            End If
            If oOld Is Nothing Then oOld = FindElement(sPath, True)
            If oOld Is Nothing OrElse oOld Is m_Element Then Return
            Dim sName As String = LastName(sPath)
            Dim oNew As XmlElement = ImportCopy(value.m_Element, If(sName.StartsWith("#"), "", sName))
            oOld.ParentNode.ReplaceChild(oNew, oOld)
        End Set
    End Property

    Public ReadOnly Property SubPackets() As dbPacketList
        Get
            Return New dbPacketList(m_Element, "")
        End Get
    End Property

    Public ReadOnly Property SubPackets(ByVal sName As String) As dbPacketList
        Get
            Return New dbPacketList(m_Element, sName)
        End Get
    End Property

    ''' <summary>A copy of the element in this packet's document, renamed when sNewName is given.</summary>
    Private Function ImportCopy(ByVal oSource As XmlElement, Optional ByVal sNewName As String = "") As XmlElement
        Dim oCopy As XmlElement = CType(m_Element.OwnerDocument.ImportNode(oSource, True), XmlElement)
        If sNewName = "" OrElse String.Equals(XmlConvert.DecodeName(oCopy.LocalName), sNewName, StringComparison.Ordinal) Then Return oCopy
        Return RenameElement(oCopy, sNewName)
    End Function

    Private Shared Function RenameElement(ByVal oElement As XmlElement, ByVal sNewName As String) As XmlElement
        Dim oNew As XmlElement = oElement.OwnerDocument.CreateElement(EncodeName(sNewName))
        For Each oAttribute As XmlAttribute In oElement.Attributes.Cast(Of XmlAttribute)().ToList()
            oNew.Attributes.Append(CType(oAttribute.Clone(), XmlAttribute))
        Next
        While oElement.HasChildNodes
            oNew.AppendChild(oElement.FirstChild)
        End While
        If oElement.ParentNode IsNot Nothing Then oElement.ParentNode.ReplaceChild(oNew, oElement)
        Return oNew
    End Function

    ''' <summary>Appends a packet as a child. A packet that stands alone is adopted, so that it stays
    ''' a live view on the child; one inside another packet is copied.</summary>
    Friend Sub AppendChild(ByVal oPacket As dbPacket)
        If m_Element Is Nothing OrElse oPacket Is Nothing OrElse Not oPacket.Valid() Then Return
        Dim oCopy As XmlElement = ImportCopy(oPacket.m_Element)
        m_Element.AppendChild(oCopy)
        If Not TypeOf oPacket.m_Element.ParentNode Is XmlElement Then oPacket.m_Element = oCopy
    End Sub

    Public Sub Append(ByVal oPacket As dbPacket)
        AppendChild(oPacket)
    End Sub

    Public Sub Append(ByVal oElement As XmlElement)
        If m_Element Is Nothing OrElse oElement Is Nothing Then Return
        m_Element.AppendChild(ImportCopy(oElement))
    End Sub

    ''' <summary>Removes every child at the path.</summary>
    Public Sub Remove(ByVal sPath As String)
        Dim sParent As String = ParentPath(sPath), sName As String = LastName(sPath)
        Dim oParent As XmlElement = If(sParent = "", m_Element, FindElement(sParent))
        If oParent Is Nothing OrElse sName = "" Then Return
        Dim oChild As XmlElement = FindChild(oParent, sName)
        While oChild IsNot Nothing
            oParent.RemoveChild(oChild)
            oChild = If(sName.StartsWith("#"), Nothing, FindChild(oParent, sName))
        End While
    End Sub

    Public Sub Remove(ByVal oPacket As dbPacket)
        If m_Element Is Nothing OrElse oPacket Is Nothing OrElse oPacket.m_Element Is Nothing Then Return
        If oPacket.m_Element.ParentNode Is m_Element Then m_Element.RemoveChild(oPacket.m_Element)
    End Sub

    Public Sub RemoveFromParent()
        If m_Element IsNot Nothing AndAlso TypeOf m_Element.ParentNode Is XmlElement Then m_Element.ParentNode.RemoveChild(m_Element)
    End Sub

    ''' <summary>A detached deep copy, renamed when sNewName is given.</summary>
    Public Function Clone(Optional ByVal sNewName As String = "") As dbPacket
        If m_Element Is Nothing Then Return New dbPacket(CType(Nothing, XmlElement))
        Dim oCopy As New dbPacket(If(sNewName = "", Name, sNewName))
        For Each oAttribute As XmlAttribute In m_Element.Attributes
            oCopy.m_Element.SetAttribute(oAttribute.Name, oAttribute.Value)
        Next
        For Each oNode As XmlNode In m_Element.ChildNodes
            oCopy.m_Element.AppendChild(oCopy.m_Element.OwnerDocument.ImportNode(oNode, True))
        Next
        Return oCopy
    End Function

    Public Sub Rename(ByVal sNewName As String)
        If m_Element IsNot Nothing Then m_Element = RenameElement(m_Element, sNewName)
    End Sub

    ''' <summary>Merges the source's children into this packet: values of the source win and
    ''' sub-packets merge in depth. With bAppend the source's children are added as they are.</summary>
    Public Sub Merge(ByVal oSource As dbPacket, Optional ByVal bAppend As Boolean = False)
        If m_Element Is Nothing OrElse oSource Is Nothing OrElse Not oSource.Valid() Then Return
        For Each oChild As XmlElement In ChildElements(oSource.m_Element)
            Dim oMine As XmlElement = If(bAppend, Nothing, FindChild(m_Element, XmlConvert.DecodeName(oChild.LocalName)))
            If oMine Is Nothing Then
                m_Element.AppendChild(ImportCopy(oChild))
            ElseIf oChild.ChildNodes.OfType(Of XmlElement)().Any() AndAlso oMine.ChildNodes.OfType(Of XmlElement)().Any() Then
                Dim oView As New dbPacket(oMine)
                oView.Merge(New dbPacket(oChild))
            Else
                m_Element.ReplaceChild(ImportCopy(oChild), oMine)
            End If
        Next
    End Sub

    ''' <summary>Orders the children by the value of a field; bAscending False sorts descending.</summary>
    Public Sub Sort(ByVal sField As String, Optional ByVal bAscending As Boolean = True)
        If m_Element Is Nothing Then Return
        Dim oChildren As List(Of XmlElement) = ChildElements(m_Element)
        Dim oKey As Func(Of XmlElement, String) = Function(e) If(FindChild(e, sField) Is Nothing, "", FindChild(e, sField).InnerText)
        Dim oSorted As IEnumerable(Of XmlElement) = If(bAscending, oChildren.OrderBy(oKey, StringComparer.CurrentCultureIgnoreCase), oChildren.OrderByDescending(oKey, StringComparer.CurrentCultureIgnoreCase))
        For Each oChild As XmlElement In oSorted.ToList()
            m_Element.AppendChild(oChild)
        Next
    End Sub
#End Region

#Region " State and text "
    Public Function Valid() As Boolean
        Return m_Element IsNot Nothing
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return If(m_Element Is Nothing, "", XmlConvert.DecodeName(m_Element.LocalName))
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return If(m_Element Is Nothing, 0, ChildElements(m_Element).Count)
        End Get
    End Property

    Public ReadOnly Property OuterXml() As String
        Get
            Return If(m_Element Is Nothing, "", m_Element.OuterXml)
        End Get
    End Property

    Public ReadOnly Property InnerXml() As String
        Get
            Return If(m_Element Is Nothing, "", m_Element.InnerXml)
        End Get
    End Property

    Public Property InnerText() As String
        Get
            Return If(m_Element Is Nothing, "", m_Element.InnerText)
        End Get
        Set(ByVal value As String)
            If m_Element IsNot Nothing Then m_Element.InnerText = value
        End Set
    End Property

    ''' <summary>The element itself, or a renamed copy when sNewName is given.</summary>
    Public Function XmlElement(Optional ByVal sNewName As String = "") As XmlElement
        If sNewName = "" OrElse m_Element Is Nothing Then Return m_Element
        Return Clone(sNewName).m_Element
    End Function

    ''' <summary>The field that ToString shows, so that a packet can stand in a combo box.</summary>
    Public Property ToStringName() As String
        Get
            Return m_ToStringName
        End Get
        Set(ByVal value As String)
            m_ToStringName = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        If m_ToStringName <> "" Then Return CStr(Value(m_ToStringName))
        Return InnerText
    End Function

    ''' <summary>Equal when the XML is the same; a string is taken as XML.</summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is dbPacket Then Return OuterXml = CType(obj, dbPacket).OuterXml
        If TypeOf obj Is String Then Return OuterXml = CStr(obj)
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return OuterXml.GetHashCode()
    End Function

    ''' <summary>A readable dump: a line a value, indented by depth.</summary>
    Public Function DebugOutput(Optional ByVal sIndent As String = "") As String
        If m_Element Is Nothing Then Return ""
        Dim oText As New Text.StringBuilder()
        For Each oChild As XmlElement In ChildElements(m_Element)
            If oChild.ChildNodes.OfType(Of XmlElement)().Any() Then
                oText.Append(sIndent & XmlConvert.DecodeName(oChild.LocalName) & vbCrLf)
                oText.Append(New dbPacket(oChild).DebugOutput(sIndent & "  "))
            Else
                oText.Append(sIndent & XmlConvert.DecodeName(oChild.LocalName) & "=" & oChild.InnerText & vbCrLf)
            End If
        Next
        Return oText.ToString()
    End Function

    ''' <summary>The packet as UTF-8 XML bytes; setting them replaces its content.</summary>
    Public Property Data() As Byte()
        Get
            Return Text.Encoding.UTF8.GetBytes(OuterXml)
        End Get
        Set(ByVal value As Byte())
            Dim oPacket As dbPacket = StringToPacket(Text.Encoding.UTF8.GetString(If(value, New Byte() {})))
            If oPacket IsNot Nothing Then m_Element = oPacket.m_Element
        End Set
    End Property
#End Region

End Class
