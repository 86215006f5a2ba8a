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
                Return FindIn(XDefaultRootWindow(m_Display), sTitle).ToInt64()
            End SyncLock
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function FindIn(ByVal hWindow As IntPtr, ByVal sTitle As String) As IntPtr
        Dim pName As IntPtr
        If XFetchName(m_Display, hWindow, pName) <> 0 AndAlso pName <> IntPtr.Zero Then
            Dim sName As String = Marshal.PtrToStringAnsi(pName)
            XFree(pName)
            If sName = sTitle Then Return hWindow
        End If
        Dim hRoot, hParent, pChildren As IntPtr, iCount As Integer
        If XQueryTree(m_Display, hWindow, hRoot, hParent, pChildren, iCount) = 0 Then Return IntPtr.Zero
        Try
            For i As Integer = 0 To iCount - 1
                Dim hFound As IntPtr = FindIn(Marshal.ReadIntPtr(pChildren, i * IntPtr.Size), sTitle)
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
End Module
