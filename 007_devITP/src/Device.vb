' Wraps a softphone executable as a device. Load runs the base load, then fills a configuration
' buffer from the equipment record and config. It then adopts a running SoftPhone_Hide process or
' starts one from the SoftPhone folder, and hides its window on a pool thread. Feature shows or
' hides that window, and GetProperty and ValidateDestination advertise and accept the SOFTPHONE
' code. Unload kills the process Load set up, and errors are logged to m_Error instead of being
' thrown.
Imports System
Imports System.Threading
Imports System.Diagnostics
Imports Microsoft.Win32

Imports System.Windows.Forms
Imports System.Drawing

Imports UCClient
Imports devUC

Public Class Device
 Inherits devUC.Device

  ''' <summary>
  ''' Set by Load and cleared by Unload.
  ''' </summary>
  Dim m_Process As System.Diagnostics.Process = Nothing

 Public Sub New()
  MyBase.New()
 End Sub

 Public Overrides Function Load() As UCClient.dbResult
  ' Because the handler uses Resume Next, a failing step is logged and the next line still runs.
  On Error GoTo ErrorHandler

  Dim Info As New ProcessStartInfo
  Dim sPath As String
  Dim sProcess As String
  Dim ps As Process()
  Dim Result As dbResult

  sPath = My.Application.Info.DirectoryPath & "\SoftPhone"
  sProcess = "SoftPhone_Hide"
  Result = MyBase.Load()

  If Result.Success Then
    If InitRegistry() Then
      ' A running instance is adopted instead of starting a second one.
      ps = Process.GetProcessesByName(sProcess)

      If ps.Length > 0 Then
        m_Process = ps(0)
      Else
        Info.FileName = sPath & "\" & sProcess & ".exe"
        Info.WorkingDirectory = sPath
        m_Process = Process.Start(Info)
      End If
  
      ' Hiding can poll for about two minutes, so it runs off the calling thread.
      ThreadPool.QueueUserWorkItem(AddressOf StartITP)
    End If
  End If

  Return Result

ErrorHandler:
  m_Error = Err.Description
  AppendLog("Error: " & m_Error)
  Resume Next
 End Function

 Public Function InitRegistry() As Boolean
  On Error GoTo ErrorHandler

  Dim Temp() As String
  Dim buffer(0 To 1011) As Byte
  Dim sIP As String
  Dim sValue As String
  Dim i As Integer
  Dim nPort As Integer
  Dim Result As UCClient.dbResult

  ' Without a device record there is no equipment id to look up.
  If m_Device Is Nothing = True Then Return False

  Result = m_Session.dbGet("Equipment", New UCClient.dbFilter("Id", m_Device("EquipmentId")), New UCClient.dbFields("IP,ItpIp"))

  sIP = CType(Result.FirstEntity("Ip"), String)
  sIP = CType(Result.FirstEntity("ItpIp", sIP), String)

  For Each sValue In sIP.Split(CChar("."))
    buffer(i) = CByte(Val(sValue))
    i += 1
  Next

  nPort = 6000
  ' The port is stored low byte first, so 6000 gives 112 at offset 6 and 23 at offset 7.
  buffer(6) = CByte(nPort Mod 256)
  buffer(7) = CByte(Int(nPort / 256))

  ' Short values are padded with F, so "12AB" gives hex 12, AB, FF, FF at offsets 8 to 11.
  sValue = Left(CStr(m_Config("Device") & "FFFFFFFF"), 8)
  i = 8

  Do While i <= 11
    buffer(i) = CByte(Val("&h" & Left(sValue, 2)))
    sValue = Mid(sValue, 3)
    i = i + 1
  Loop

  i = 12
  sValue = "1234"

  Do While Len(sValue) > 0
    buffer(i) = Asc(Left(sValue, 1))
    i = i + 1
    sValue = Mid(sValue, 2)
  Loop

  i = 116
  ' Each name is cut to 31 characters plus a terminating zero, so 32 bytes go at offsets 116, 244
  ' and 372.
  sValue = Left("Speakers (High Definition Audio", 31) & Chr(0)

  Do While Len(sValue) > 0
    buffer(i) = Asc(Left(sValue, 1))
    i = i + 1
    sValue = Mid(sValue, 2)
  Loop

  i = 244
  sValue = Left("Microphone (High Definition Aud", 31) & Chr(0)

  Do While Len(sValue) > 0
    buffer(i) = Asc(Left(sValue, 1))
    i = i + 1
    sValue = Mid(sValue, 2)
  Loop

  i = 372
  sValue = Left("Speakers (High Definition Audio", 31) & Chr(0)

  Do While Len(sValue) > 0
    buffer(i) = Asc(Left(sValue, 1))
    i = i + 1
    sValue = Mid(sValue, 2)
  Loop

  Return True

ErrorHandler:
  m_Error = Err.Description
  AppendLog("Registry error: " & m_Error)
  Return False
 End Function

 Public Sub StartITP(ByVal State As Object)
  On Error GoTo ErrorHandler

  Dim nStep As Integer
  Dim hWindow As Long
  Dim i As Integer

  ' Polls every 500 ms up to 250 times and hides the window each time it is found. It stops after
  ' hiding it eleven times.
  For i = 1 To 250
    hWindow = FindWindow(0, "OfficeServ Softphone 1.3")

    If hWindow Then
      ShowWindow(New IntPtr(hWindow), SW_HIDE)
      nStep += 1
      If nStep > 10 Then Exit For
    End If

    Thread.Sleep(500)
  Next 'i

  ' Hides again with the last handle found.
  ShowWindow(New IntPtr(hWindow), SW_HIDE)
  Exit Sub

ErrorHandler:
  m_Error = Err.Description
  AppendLog("Start error: " & m_Error)
  Resume Next
 End Sub

 Public Overrides Function Unload() As UCClient.dbResult
  On Error GoTo ErrorHandler

  m_Process.Kill()
  m_Process.Close()
  m_Process = Nothing
  My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Samsung Digital\OfficeServ\Option", "Position", 32767)
  Return MyBase.Unload()

ErrorHandler:
  m_Error = Err.Description
  AppendLog("Error: " & m_Error)
  Resume Next
 End Function

 Public Overrides Function ValidateDestination(ByVal sDestination As String, _
                                               ByVal bStyleOnly As Boolean) As UCClient.Interfaces.ValidationResult
  On Error Resume Next

  If sDestination = "SOFTPHONE" Then
    Return Interfaces.ValidationResult.Success Or Interfaces.ValidationResult.StyleCheck
  Else
    Return MyBase.ValidateDestination(sDestination, bStyleOnly)
  End If
 End Function

 Public Overrides Function Feature(ByVal sCode As String, ByVal sState As String) As UCClient.dbResult
  Dim hWindow As Long
  Dim rect As Rectangle
 
  On Error Resume Next

  If sCode = "SOFTPHONE" Then
    hWindow = FindWindow(0, "OfficeServ Softphone 1.3")

    If sState = "HIDE" Then
      ' Moves the window far off screen without resizing it, then hides it.
      SetWindowPos(CInt(hWindow), HWND_TOPMOST, 32767, 32767, 0, 0, SWP_NOSIZE)
      ShowWindow(New IntPtr(hWindow), SW_HIDE)
    Else
      rect = Screen.PrimaryScreen.WorkingArea
      ' Puts the top-left corner 100 pixels up and left of the work-area centre, so 1920 by 1040
      ' gives 860, 420.
      SetWindowPos(CInt(hWindow), HWND_TOPMOST, CInt(rect.Width / 2 - 100), _
                   CInt(rect.Height / 2 - 100), 0, 0, SWP_NOSIZE)
      ShowWindow(New IntPtr(hWindow), SW_SHOWNORMAL)
    End If

    Return New dbResult("SUCCESS")
  Else
    Return MyBase.Feature(sCode, sState)
  End If
 End Function

 Public Overrides Function GetProperty(ByVal sProperty As String) As Object
  Dim Feats As UCClient.dbPacket

  On Error Resume Next

  ' The match ignores case, and only the capabilities packet gets the Softphone flag.
  If UCase(sProperty) = "CAPABILITIES" Then
    Feats = MyBase.GetProperty(sProperty)
    Feats("Softphone") = "1"
    Return Feats
  Else
    Return MyBase.GetProperty(sProperty)
 End If

 End Function

End Class
