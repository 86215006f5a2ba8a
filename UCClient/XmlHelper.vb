Public Class XmlHelper
    ''' <summary>The root element of an XML text; Nothing when the text is not XML.</summary>
    Public Shared Function StringToElement(ByVal sXml As String) As XmlElement
        Try
            Dim oDoc As New XmlDocument()
            oDoc.LoadXml(sXml)
            Return oDoc.DocumentElement
        Catch
            Return Nothing
        End Try
    End Function
End Class

Public Class Constants
    Public Class Result
        Public Const SUCCESS As String = "SUCCESS"
        Public Const FAILURE As String = "FAILURE"
        Public Const PENDING As String = "PENDING"
    End Class
End Class

Public Module UCDatabase
    ''' <summary>The packet of an XML text; Nothing when the text is empty or not XML.</summary>
    Public Function StringToPacket(ByVal sXml As String) As dbPacket
        If sXml Is Nothing OrElse Trim(sXml) = "" Then Return Nothing
        Dim oElement As XmlElement = XmlHelper.StringToElement(sXml)
        If oElement Is Nothing Then Return Nothing
        Return New dbPacket(oElement)
    End Function
End Module

Namespace CRM
    ' A namespace that the add-ins import (002 Adapt9.cs); its members are the core's.
    Friend Module CRMNamespace
    End Module
End Namespace
