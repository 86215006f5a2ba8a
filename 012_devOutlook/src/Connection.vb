''' <summary>
''' Wraps a dbPacket describing a call connection and reads three fields from it. State is the
''' "State" value upper-cased. Direction maps a one-letter code to a word. DurationTotal is the
''' whole seconds from "Start" to now. The private conversion functions at the end return empty or
''' default values.
''' </summary>
Public Class Connection
    Inherits UCClient.dbPacket

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the wrapper from the XmlElement of an existing packet, so both read the same
    ''' underlying fields.
    ''' </summary>
    Public Sub New(ByVal Packet As UCClient.dbPacket)
        MyBase.New(Packet.XmlElement)
    End Sub

    Public ReadOnly Property State() As String
        Get
            State = UCase(Value("State"))

        End Get
    End Property

    Public ReadOnly Property Direction() As String
        Get
            ' The code is upper-cased first, so "o" and "O" both give "Outbound". An empty or
            ' unlisted code gives "Unknown".
            Select Case UCase(Value("Direction").ToString)
                Case "I" : Direction = "Inbound"
                Case "O" : Direction = "Outbound"
                Case "N" : Direction = "Internal"
                Case Else : Direction = "Unknown"
            End Select
        End Get
    End Property

    Public ReadOnly Property DurationTotal() As Integer
        Get
            ' A Start ten minutes before now gives 600. The value is recomputed on every read.
            DurationTotal = DateDiff(DateInterval.Second, CDate(Value("Start", Now)), Now)
        End Get
    End Property

    Private Function ToObject() As Object

    End Function

    Private Function ToString() As String
        ToString = ""
    End Function

    Private Function ToDate() As Date

    End Function

    Private Function ToDouble() As Double

    End Function

    Private Function ToInteger() As Integer

    End Function
End Class
