Imports System.IO
Imports System.Reflection

''' <summary>The free functions and globals that every part calls, bare or as Common.X.</summary>
Public Module Common

    Public gAppName As String = ""
    Public gAppDisplayName As String = ""

    ''' <summary>The user's settings, the machine's settings, and both under one root
    ''' (Configuration\User and Configuration\Machine), the first two live views on the third.</summary>
    Public xUserSettings As dbPacket = New dbPacket("User")
    Public xMachineSettings As dbPacket = New dbPacket("Machine")
    Public xCombinedSettings As dbPacket = New dbPacket("Configuration")

#Region " Errors and diagnostics "
    ''' <summary>Reports an error text on the error output and to the debugger; never throws.</summary>
    Public Sub DealError(ByVal sMessage As String)
        Try
            Console.Error.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sMessage)
            Debug.WriteLine(sMessage)
        Catch
        End Try
    End Sub

    Public Sub HandleError(ByVal sProcedure As String, ByVal oErr As ErrObject)
        If oErr IsNot Nothing AndAlso oErr.Number <> 0 Then DealError(oErr.Description & "  @  " & sProcedure)
    End Sub

    Public Sub DiagnosticsOutput(ByVal sText As String)
        Trace.WriteLine(sText)
    End Sub
#End Region

#Region " Values "
    ''' <summary>True for True, a non-zero number, Yes, On and any other text but No, Off and False.</summary>
    Public Function IsTrue(ByVal oValue As Object) As Boolean
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return False
        If TypeOf oValue Is Boolean Then Return CBool(oValue)
        Dim sValue As String = Trim(CStr(oValue))
        If sValue = "" Then Return False
        If IsNumeric(sValue) Then Return Val(sValue) <> 0
        Select Case UCase(sValue)
            Case "NO", "OFF", "FALSE", "N", "F"
                Return False
        End Select
        Return True
    End Function

    Public Function IsFalse(ByVal oValue As Object) As Boolean
        Return Not IsTrue(oValue)
    End Function

    ''' <summary>The digits, * and # of a number; with bAllowSpace also single spaces and the
    ''' signs ".()+" that stand before a digit.</summary>
    Public Function DigitsOnly(ByVal sNumber As String, Optional ByVal bAllowSpace As Boolean = False) As String
        Dim oText As New Text.StringBuilder()
        sNumber = If(sNumber, "")
        For i As Integer = 0 To sNumber.Length - 1
            Dim c As Char = sNumber(i)
            If Char.IsDigit(c) OrElse c = "*"c OrElse c = "#"c Then
                oText.Append(c)
            ElseIf bAllowSpace AndAlso c = " "c Then
                If oText.Length > 0 AndAlso oText(oText.Length - 1) <> " "c Then oText.Append(c)
            ElseIf bAllowSpace AndAlso ".()+".IndexOf(c) >= 0 Then
                If sNumber.Substring(i + 1).Any(Function(d) Char.IsDigit(d)) Then oText.Append(c)
            End If
        Next
        Return oText.ToString().TrimEnd()
    End Function

    ''' <summary>A new GUID, in braces unless bBraces is False.</summary>
    Public Function GetGuid(Optional ByVal bBraces As Boolean = True) As String
        Return Guid.NewGuid().ToString(If(bBraces, "B", "D")).ToUpper()
    End Function

    ''' <summary>Title case: every word, or with bAllWords False the first letter alone.</summary>
    Public Function Proper(ByVal sText As String, Optional ByVal bAllWords As Boolean = True) As String
        If sText Is Nothing OrElse sText = "" Then Return ""
        If bAllWords Then Return StrConv(sText, VbStrConv.ProperCase)
        Return UCase(sText.Substring(0, 1)) & LCase(sText.Substring(1))
    End Function

    ''' <summary>A date (today's shown as its time alone) or a time of day, short or long.</summary>
    Public Function NiceDateTime(ByVal oValue As Object, Optional ByVal bShort As Boolean = True) As String
        If TypeOf oValue Is TimeSpan Then
            Return New Date(CType(oValue, TimeSpan).Ticks).ToString(If(bShort, "t", "T"))
        End If
        If Not IsDate(oValue) Then Return ""
        Dim dValue As Date = CDate(oValue)
        If dValue.Date = Today Then Return dValue.ToString(If(bShort, "t", "T"))
        Return dValue.ToString(If(bShort, "g", "G"))
    End Function

    Public Function Exist(ByVal sPath As String) As Boolean
        Return sPath <> "" AndAlso (File.Exists(sPath) OrElse Directory.Exists(sPath))
    End Function

    ''' <summary>An instance of a type in an assembly file; Nothing when either can't be had.</summary>
    Public Function CreateNetObjectFrom(ByVal sAssemblyPath As String, ByVal sTypeName As String) As Object
        Try
            If Not File.Exists(sAssemblyPath) Then Return Nothing
            Dim oAssembly As Assembly = Assembly.LoadFrom(sAssemblyPath)
            Dim oType As Type = oAssembly.GetType(sTypeName, False, True)
            If oType Is Nothing Then Return Nothing
            Return Activator.CreateInstance(oType)
        Catch ex As Exception
            DealError(ex.Message & "  @  CreateNetObjectFrom " & sAssemblyPath)
            Return Nothing
        End Try
    End Function
#End Region

#Region " Combo boxes of packets "
    ''' <summary>Selects the item whose Id is sId.</summary>
    Public Sub SetComboId(ByVal oCombo As ComboBox, ByVal sId As String)
        For i As Integer = 0 To oCombo.Items.Count - 1
            If TypeOf oCombo.Items(i) Is dbPacket AndAlso String.Equals(CType(oCombo.Items(i), dbPacket).Id, sId, StringComparison.OrdinalIgnoreCase) Then
                oCombo.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Public Function GetComboId(ByVal oCombo As ComboBox) As String
        If TypeOf oCombo.SelectedItem Is dbPacket Then Return CType(oCombo.SelectedItem, dbPacket).Id
        Return ""
    End Function

    ''' <summary>Selects the item shown as sText, else puts the text in the box.</summary>
    Public Sub SetComboText(ByVal oCombo As ComboBox, ByVal sText As String)
        For i As Integer = 0 To oCombo.Items.Count - 1
            If String.Equals(oCombo.Items(i).ToString(), sText, StringComparison.OrdinalIgnoreCase) Then
                oCombo.SelectedIndex = i
                Return
            End If
        Next
        oCombo.Text = sText
    End Sub
#End Region

#Region " Settings "
    ''' <summary>The folder of the user's settings: the application's folder in the user's data.</summary>
    Public Function SettingsFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), If(gAppName = "", "UCClient", gAppName))
    End Function

    Private Function SettingsFile(ByVal sSection As String) As String
        Return Path.Combine(SettingsFolder(), sSection & ".xml")
    End Function

    ''' <summary>Reads the user's and the machine's settings of the application from its files.</summary>
    Public Sub LoadSettings(ByVal sAppName As String)
        gAppName = sAppName
        If gAppDisplayName = "" Then gAppDisplayName = sAppName
        xCombinedSettings = New dbPacket("Configuration")
        For Each sSection As String In New String() {"User", "Machine"}
            Dim oLoaded As dbPacket = Nothing
            If File.Exists(SettingsFile(sSection)) Then oLoaded = StringToPacket(File.ReadAllText(SettingsFile(sSection)))
            xCombinedSettings.SubPacket(sSection, True) = If(oLoaded, New dbPacket(sSection))
        Next
        xUserSettings = xCombinedSettings.SubPacket("User")
        xMachineSettings = xCombinedSettings.SubPacket("Machine")
    End Sub

    ''' <summary>Sets a value under User\ or Machine\ and writes that section's file. A bare section
    ''' with "" writes the section as it stands in xUserSettings or xMachineSettings.</summary>
    Public Sub SaveSetting(ByVal sPath As String, ByVal sValue As String)
        Dim sSection As String = Split(sPath, "\")(0)
        Dim sRest As String = Mid(sPath, Len(sSection) + 2)
        If UCase(sSection) = "USER" Then
            xCombinedSettings.SubPacket("User", True) = xUserSettings
            xUserSettings = xCombinedSettings.SubPacket("User")
        ElseIf UCase(sSection) = "MACHINE" Then
            xCombinedSettings.SubPacket("Machine", True) = xMachineSettings
            xMachineSettings = xCombinedSettings.SubPacket("Machine")
        Else
            Return
        End If
        If sRest <> "" Then xCombinedSettings.Value(sPath) = sValue
        Try
            Directory.CreateDirectory(SettingsFolder())
            File.WriteAllText(SettingsFile(Proper(sSection)), xCombinedSettings.SubPacket(sSection).OuterXml)
        Catch ex As Exception
            DealError(ex.Message & "  @  SaveSetting")
        End Try
    End Sub

    ''' <summary>A setting by its path in the combined settings ("User\X", "Machine\Y").</summary>
    Public Function GetSetting(ByVal sPath As String, Optional ByVal sDefault As String = "") As String
        Return CStr(xCombinedSettings.Value(sPath, sDefault))
    End Function

    Public Function GetSettingPacket(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As dbPacket
        Return xCombinedSettings.SubPacket(sPath, bCreate)
    End Function
#End Region

End Module
