' Presents a dbPacket as a connection, reading its State, Direction and Start fields by key
' through the inherited Value accessor. The packet constructor rebuilds from the source packet's
' XML element, so a generic dbPacket can become a Connection.
Imports System.Type
Imports UCClient

Public Class Connection
    Inherits dbPacket
    Sub New()

    End Sub
    'needed to cast from dbpacket
    Sub New(ByVal Packet As dbPacket)
        MyBase.new(Packet.XmlElement())
    End Sub
    Public ReadOnly Property State() As String
        Get
            Return UCase(Value("State"))
        End Get
    End Property
    Public ReadOnly Property Direction() As String
        Get
            ' The code is uppercased first, so "o" and "O" both give Outbound; any other code,
            ' including empty, falls to Unknown.
            Select Case UCase(Value("Direction").ToString)
                Case "I"
                    Return "Inbound"
                Case "O"
                    Return "Outbound"
                Case "N"
                    Return "Internal"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    Public ReadOnly Property DurationTotal() As Integer
        Get
            ' Counts whole seconds from Start to now; a Start 90 seconds ago gives 90.
            Return DateDiff(DateInterval.Second, Value("Start", Now), Now)
        End Get
    End Property
    Private Function ToObject() As Object
        Return Nothing
    End Function
    Private Function ToString() As String
        Return ""
    End Function
    Private Function ToDate() As Date
    End Function
    Private Function ToDouble() As Double

    End Function
    Private Function ToInteger() As Integer

    End Function

End Class
