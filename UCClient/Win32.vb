Imports System.Runtime.InteropServices

''' <summary>The window calls that the parts make, done on the X display the program runs on (the
''' windows of Mono's Windows Forms are X windows): a window is found by its title, shown, hidden,
''' moved and raised. A call that has no display fails softly, as a missing window does.</summary>
Public Module Win32

    Public Const HWND_TOPMOST As Integer = -1
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const SWP_NOMOVE As Integer = &H2
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Const WM_COPYDATA As Integer = &H4A

    ''' <summary>The text another program sends a window with WM_COPYDATA.</summary>
    Public Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Public Structure Win32Rect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Public Structure APPBARDATA
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As Win32Rect
        Public lParam As IntPtr
    End Structure

    <DllImport("libX11.so.6")> Private Function XOpenDisplay(ByVal sName As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XDefaultRootWindow(ByVal hDisplay As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Function XQueryTree(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr, ByRef hRoot As IntPtr, ByRef hParent As IntPtr, ByRef pChildren As IntPtr, ByRef iCount As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFetchName(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr, ByRef pName As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFree(ByVal pData As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XMapRaised(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XUnmapWindow(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XMoveWindow(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr, ByVal x As Integer, ByVal y As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XRaiseWindow(ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Function XFlush(ByVal hDisplay As IntPtr) As Integer
    End Function

    Private m_Display As IntPtr
    Private ReadOnly m_Lock As New Object

    Private Function Display() As IntPtr
        If m_Display = IntPtr.Zero Then m_Display = XOpenDisplay(IntPtr.Zero)
        Return m_Display
    End Function

    ''' <summary>The first window whose title is sTitle (the class is not looked at); 0 when none.</summary>
    Public Function FindWindow(ByVal oClass As Object, ByVal sTitle As String) As Long
        Try
            SyncLock m_Lock
                If Display() = IntPtr.Zero Then Return 0
                Return FindIn(XDefaultRootWindow(m_Display), Function(s) s = sTitle).ToInt64()
            End SyncLock
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>The first window whose title matches the regular expression; 0 when none.</summary>
    Public Function FindWindowRegex(ByVal sTitlePattern As String) As Long
        Try
            SyncLock m_Lock
                If Display() = IntPtr.Zero Then Return 0
                Return FindIn(XDefaultRootWindow(m_Display), Function(s) Text.RegularExpressions.Regex.IsMatch(s, sTitlePattern)).ToInt64()
            End SyncLock
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function FindIn(ByVal hWindow As IntPtr, ByVal fTitle As Func(Of String, Boolean)) As IntPtr
        Dim pName As IntPtr
        If XFetchName(m_Display, hWindow, pName) <> 0 AndAlso pName <> IntPtr.Zero Then
            Dim sName As String = Marshal.PtrToStringAnsi(pName)
            XFree(pName)
            If fTitle(sName) Then Return hWindow
        End If
        Dim hRoot, hParent, pChildren As IntPtr, iCount As Integer
        If XQueryTree(m_Display, hWindow, hRoot, hParent, pChildren, iCount) = 0 Then Return IntPtr.Zero
        Try
            For i As Integer = 0 To iCount - 1
                Dim hFound As IntPtr = FindIn(Marshal.ReadIntPtr(pChildren, i * IntPtr.Size), fTitle)
                If hFound <> IntPtr.Zero Then Return hFound
            Next
        Finally
            If pChildren <> IntPtr.Zero Then XFree(pChildren)
        End Try
        Return IntPtr.Zero
    End Function

    ''' <summary>Hides the window (SW_HIDE) or shows and raises it.</summary>
    Public Function ShowWindow(ByVal hWindow As IntPtr, ByVal nCmdShow As Integer) As Boolean
        SyncLock m_Lock
            If hWindow = IntPtr.Zero OrElse Display() = IntPtr.Zero Then Return False
            If nCmdShow = SW_HIDE Then XUnmapWindow(m_Display, hWindow) Else XMapRaised(m_Display, hWindow)
            XFlush(m_Display)
        End SyncLock
        Return True
    End Function

    ''' <summary>Moves the window (unless SWP_NOMOVE) and raises it when put on top.</summary>
    Public Function SetWindowPos(ByVal hWindow As Integer, ByVal hInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal iFlags As Integer) As Boolean
        SyncLock m_Lock
            If hWindow = 0 OrElse Display() = IntPtr.Zero Then Return False
            If (iFlags And SWP_NOMOVE) = 0 Then XMoveWindow(m_Display, New IntPtr(hWindow), x, y)
            If hInsertAfter = HWND_TOPMOST Then XRaiseWindow(m_Display, New IntPtr(hWindow))
            XFlush(m_Display)
        End SyncLock
        Return True
    End Function

    ''' <summary>Messages to windows (drag by the caption, keys to a list) are Windows' own: here they
    ''' fail, and the callers' error handling reports it.</summary>
    Public Function SendMessage(ByVal hWindow As IntPtr, ByVal iMessage As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Throw New PlatformNotSupportedException("SendMessage &H" & Hex(iMessage) & " needs Windows")
    End Function

    Public Function SendMessage(ByVal hWindow As Integer, ByVal iMessage As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Return SendMessage(New IntPtr(hWindow), iMessage, wParam, lParam)
    End Function

    Public Function ReleaseCapture() As Boolean
        Return True
    End Function

    ''' <summary>No program file here holds Windows icons: none is found.</summary>
    Public Function ExtractIcon(ByVal hInstance As IntPtr, ByVal sFile As String, ByVal iIndex As Integer) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
        Return True
    End Function

    ''' <summary>The wave output volume is Windows' own mixer: here it fails, and the callers report it.</summary>
    Public Function waveOutGetVolume(ByVal hDevice As Integer, ByRef iVolume As Integer) As Integer
        Throw New PlatformNotSupportedException("waveOutGetVolume needs Windows")
    End Function

    Public Function waveOutSetVolume(ByVal hDevice As Integer, ByVal iVolume As Integer) As Integer
        Throw New PlatformNotSupportedException("waveOutSetVolume needs Windows")
    End Function

    ''' <summary>A message number of the registered range for the name.</summary>
    Public Function RegisterWindowMessage(ByVal sName As String) As UInteger
        Return CUInt(&HC000 + (sName.GetHashCode() And &H3FFF))
    End Function

    ''' <summary>No desktop here docks application bars: the message is not handled (0).</summary>
    Public Function SHAppBarMessage(ByVal iMessage As UInteger, ByRef oData As APPBARDATA) As UInteger
        Return 0
    End Function
End Module
