Imports System.IO

''' <summary>Texts in the user's language. A language's texts stand in the file
''' Languages\&lt;language&gt;.xml beside the program: &lt;Translation RightToLeft="1"&gt;&lt;Text Id="Exit"&gt;...
''' &lt;/Text&gt;&lt;/Translation&gt;. A text without a translation stays as it is.</summary>
Public Class Translation

    Private ReadOnly m_Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private m_RightToLeft As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal sAppName As String, ByVal sLanguage As String)
        Dim sFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages", sLanguage & ".xml")
        If sLanguage = "" OrElse Not File.Exists(sFile) Then Return
        Dim oPacket As dbPacket = StringToPacket(File.ReadAllText(sFile))
        If oPacket Is Nothing Then Return
        m_RightToLeft = IsTrue(oPacket.Attribute("RightToLeft"))
        For Each oText As dbPacket In oPacket.SubPackets("Text")
            m_Texts(oText.Attribute("Id")) = oText.InnerText
        Next
    End Sub

    ''' <summary>The text in the language, &lt;1&gt; and &lt;2&gt; replaced by sP1 and sP2. The &amp; of a
    ''' hot-key stays only when bAccelerator is set.</summary>
    Public Function Translate(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        If sText Is Nothing Then Return ""
        Dim sResult As String = Nothing
        If Not m_Texts.TryGetValue(sText, sResult) AndAlso Not m_Texts.TryGetValue(sText.Replace("&", ""), sResult) Then sResult = sText
        If Not bAccelerator Then sResult = sResult.Replace("&&", vbNullChar).Replace("&", "").Replace(vbNullChar, "&")
        Return sResult.Replace("<1>", sP1).Replace("<2>", sP2)
    End Function

    Public ReadOnly Property RightToLeft() As RightToLeft
        Get
            Return If(m_RightToLeft, Windows.Forms.RightToLeft.Yes, Windows.Forms.RightToLeft.No)
        End Get
    End Property

    ''' <summary>Translates the texts of a form or control, its children, menus and columns.</summary>
    Public Sub TranslateComponent(ByVal oComponent As Object)
        If TypeOf oComponent Is ToolStrip Then
            For Each oItem As ToolStripItem In CType(oComponent, ToolStrip).Items
                TranslateItem(oItem)
            Next
        End If
        If TypeOf oComponent Is ListView Then
            For Each oColumn As ColumnHeader In CType(oComponent, ListView).Columns
                oColumn.Text = Translate(oColumn.Text, True)
            Next
        End If
        If TypeOf oComponent Is DataGridView Then
            For Each oColumn As DataGridViewColumn In CType(oComponent, DataGridView).Columns
                oColumn.HeaderText = Translate(oColumn.HeaderText, True)
            Next
        End If
        If TypeOf oComponent Is Control Then
            Dim oControl As Control = CType(oComponent, Control)
            If Not TypeOf oControl Is TextBoxBase AndAlso Not TypeOf oControl Is ComboBox AndAlso oControl.Text <> "" Then oControl.Text = Translate(oControl.Text, True)
            If oControl.ContextMenuStrip IsNot Nothing Then TranslateComponent(oControl.ContextMenuStrip)
            For Each oChild As Control In oControl.Controls
                TranslateComponent(oChild)
            Next
        End If
    End Sub

    Public Sub TranslateControl(ByVal oControl As Object)
        TranslateComponent(oControl)
    End Sub

    Private Sub TranslateItem(ByVal oItem As ToolStripItem)
        If oItem.Text <> "" Then oItem.Text = Translate(oItem.Text, True)
        If oItem.ToolTipText <> "" Then oItem.ToolTipText = Translate(oItem.ToolTipText)
        If TypeOf oItem Is ToolStripDropDownItem Then
            For Each oSub As ToolStripItem In CType(oItem, ToolStripDropDownItem).DropDownItems
                TranslateItem(oSub)
            Next
        End If
    End Sub

    ''' <summary>Today's date as its time, yesterday's as "Yesterday" and the time, others in full.</summary>
    Public Function TranslateDateTime(ByVal dValue As Date, Optional ByVal bShort As Boolean = True) As String
        Dim sTime As String = dValue.ToString(If(bShort, "t", "T"))
        If dValue.Date = Today Then Return sTime
        If dValue.Date = Today.AddDays(-1) Then Return Translate("Yesterday") & " " & sTime
        Return dValue.ToString(If(bShort, "d", "D")) & " " & sTime
    End Function

    ''' <summary>A duration in seconds: mode 1 as h:mm:ss, mode 2 in words (1 hour 5 minutes);
    ''' bShort leaves out the parts that are nothing.</summary>
    Public Function TranslateDuration(ByVal iSeconds As Integer, ByVal iMode As Integer, Optional ByVal bShort As Boolean = True) As String
        Dim oSpan As TimeSpan = TimeSpan.FromSeconds(Math.Max(iSeconds, 0))
        If iMode = 1 Then
            Return If(bShort AndAlso oSpan.Hours = 0, "", CInt(Math.Floor(oSpan.TotalHours)) & ":") & oSpan.Minutes.ToString(If(bShort AndAlso oSpan.Hours = 0, "0", "00")) & ":" & oSpan.Seconds.ToString("00")
        End If
        Dim sParts As New List(Of String)
        If oSpan.TotalHours >= 1 Then sParts.Add(Translate("<1> h", False, CStr(Math.Floor(oSpan.TotalHours))))
        If oSpan.Minutes > 0 OrElse Not bShort Then sParts.Add(Translate("<1> min", False, CStr(oSpan.Minutes)))
        If oSpan.Seconds > 0 OrElse sParts.Count = 0 OrElse Not bShort Then sParts.Add(Translate("<1> s", False, CStr(oSpan.Seconds)))
        Return Join(sParts.ToArray(), " ")
    End Function
End Class
