''' <summary>The conditions of a request: a child a field; children of one name are alternatives,
''' a Condition.Or element groups alternatives of different fields.</summary>
<Serializable()>
Public Class dbFilter
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Filter")
    End Sub

    Public Sub New(ByVal sValueList As String)
        MyBase.New("Filter", sValueList)
    End Sub

    Public Sub New(ByVal sName As String, ByVal oValue As Object)
        MyBase.New("Filter")
        Add(sName, oValue)
    End Sub

    ''' <summary>A copy of the packet's conditions.</summary>
    Public Sub New(ByVal oPacket As dbPacket)
        MyBase.New("Filter")
        Merge(oPacket, True)
    End Sub

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>The fields a request returns, as paths: "All", "Call\All", "CallerContact\Id".</summary>
Public Class dbFields
    Inherits dbPacket

    Public Sub New(ByVal sFieldList As String)
        MyBase.New("Fields", sFieldList)
    End Sub
End Class

''' <summary>Options of a request: flags (InitialValues, Complex) or values (MaxRows, PageNo, Timeout).</summary>
Public Class dbOptions
    Inherits dbPacket

    Public Sub New(ByVal sValueList As String)
        MyBase.New("Options", sValueList)
    End Sub
End Class

''' <summary>The order of the rows: a field, descending when bDescending.</summary>
Public Class dbSorts
    Inherits dbPacket

    Public Sub New(ByVal sField As String, Optional ByVal bDescending As Boolean = False)
        MyBase.New("Sorts")
        Add(sField, If(bDescending, "DESC", "ASC"))
    End Sub
End Class

''' <summary>The fields whose change raises a monitor event.</summary>
Public Class dbEvents
    Inherits dbPacket

    Public Sub New(ByVal sFieldList As String)
        MyBase.New("Events", sFieldList)
    End Sub
End Class

''' <summary>The values of a dbSet or dbCreate.</summary>
Public Class dbValues
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Values")
    End Sub

    Public Sub New(ByVal sValueList As String)
        MyBase.New("Values", sValueList)
    End Sub

    Friend Sub New(ByVal oElement As XmlElement)
        MyBase.New(oElement)
    End Sub

    Public Shared Widening Operator CType(ByVal oElement As XmlElement) As dbValues
        Return New dbValues(oElement)
    End Operator
End Class

''' <summary>A row of a result.</summary>
Public Class dbRow
    Inherits dbPacket

    Public Sub New(ByVal oElement As XmlElement)
        MyBase.New(oElement)
    End Sub
End Class
