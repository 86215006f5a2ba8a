' Turns the form into a desktop bar docked on the right screen edge, but only when the command
' line has -AppMax; maximizing then reserves a strip of the screen instead of covering it. WndProc
' catches the system maximize command to toggle docking: it saves the current geometry, and
' AppBarSetPos registers the bar with the shell and claims a strip as wide as the saved width.
' Toggling again restores the geometry and removes the bar. Every path that sends Remove clears
' m_Created, so the next AppBarSetPos registers again with New. Errors go to Common.DealError, and
' execution resumes at the next statement.
Option Explicit On 

Imports System
Imports System.Runtime.InteropServices
Imports Communicator.Common

Public Class AppBarForm
    Inherits System.Windows.Forms.Form

#Region " Constructors "
    Public Sub New()
        On Error GoTo ER
        ' A fresh GUID string gives each instance its own registered message ID, so shell
        ' notifications cannot be mistaken for another window's messages.
        m_Callback = Win32.RegisterWindowMessage(Guid.NewGuid.ToString)
        ' The Text comparison makes the switch case-insensitive; InStr returns 0 when the switch
        ' is absent.
        m_UseAppMax = InStr(Command, "-AppMax", CompareMethod.Text) <> 0

        Exit Sub
        ER:
        Call Common.DealError(Err.Description & " @ AppBarForm.New")
        Resume Next
    End Sub

#End Region

#Region " Variables "
    ''' <summary>
    ''' The message ID the shell uses for notifications; WndProc compares incoming messages against
    ''' it.
    ''' </summary>
    Friend m_Callback As UInteger
    Friend m_Maximized As Boolean = False
    Friend m_Created As Boolean = False
    Private m_UseAppMax As Boolean = False
    ''' <summary>
    ''' This holds the geometry from before docking; its width also sets the docked strip width.
    ''' </summary>
    Private m_PreviousLoc As New Point
    Private m_PreviousSize As New Size
#End Region

#Region " Enum Def's "
    Public Enum AppBarMessages
        [New] = 0
        Remove = 1
        QueryPos = 2
        SetPos = 3
        GetState = 4
        GetTaskBarPos = 5
        Activate = 6
        GetAutoHideBar = 7
        SetAutoHideBar = 8
        WindowPosChanged = 9
        SetState = 10
    End Enum

    Public Enum AppBarEdges
        Left = 0
        Top = 1
        Right = 2
        Bottom = 3
        Float = 4
    End Enum
#End Region

#Region " Overrides "
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim forceClient As Boolean = True
        On Error GoTo ER

        ' Dock the window as an AppBar on the right screen edge when maximized
        If Not m_UseAppMax Then
            MyBase.WndProc(m)
            Exit Sub
        End If

        ' 274 is WM_SYSCOMMAND. The low four bits of wParam are masked off before comparing with
        ' the maximize (&HF030) and restore (&HF120) commands.
        If m.Msg = 274 Then
            If (m.WParam.ToInt32 And &HFFF0) = &HF030 Then
                ' DoubleClick or Maximized Button was pressed
                m_Maximized = Not m_Maximized

                If m_Maximized Then
                    m_PreviousLoc = Me.Location
                    m_PreviousSize = Me.Size
                    ' If the shell positioned the bar, the message is swallowed so the default
                    ' maximize does not fill the screen.
                    If AppBarSetPos() Then Exit Sub
                    MyBase.WndProc(m)
                Else
                    Me.Location = m_PreviousLoc
                    Me.Size = m_PreviousSize
                    Me.AppBarMessage(AppBarMessages.Remove)
                    Me.m_Created = False
                End If

                Exit Sub
            ElseIf (m.WParam.ToInt32 And &HFFF0) = &HF120 Then
                ' Restore
                If m_Maximized Then
                    AppBarSetPos()
                End If
            End If
        End If

        If m_Maximized And m_Created Then
            Select Case m.Msg
                Case m_Callback
                    ' wParam 1 means the shell reports that other bars or the taskbar moved, so
                    ' the strip is recomputed.
                    Select Case m.WParam
                        Case CType(1, IntPtr)
                            AppBarSetPos()
                    End Select
                Case 6 ' WM_ACTIVATE
                    Me.AppBarMessage(AppBarMessages.Activate)
                Case 71 ' WM_WINDOWPOSCHANGED
                    Me.AppBarMessage(AppBarMessages.WindowPosChanged)
                Case 132 ' WM_NCHITTEST
                    ' Because forceClient is True, every hit-test result becomes HTCLIENT (1), so
                    ' the docked form cannot be dragged or resized by its frame.
                    Me.DefWndProc(m)
                    If forceClient Or m.Result <> CType(10, IntPtr) Then
                        m.Result = CType(1, IntPtr)
                        Exit Sub
                    End If
            End Select
        End If

        MyBase.WndProc(m)
Exit Sub

ER:
Call Common.DealError(Err.Description & " @ AppBarForm.WndProc")
Resume Next
    End Sub
#End Region

#Region " AppBar Functions "
    Public Function AppBarSetPos() As Boolean
        On Error GoTo ER
        ' Setting Location and Size raises SizeChanged, which calls back here; Busy stops that
        ' re-entry.
        Static Busy As Boolean = False

        If Busy Then Exit Function
        Busy = True

        If Not m_Created Then
            m_Created = True
            AppBarMessage(AppBarMessages.[New])
        End If

        Dim ab As New Win32.APPBARDATA
        Dim rc As New Win32.Win32Rect
        Dim hr As UInteger

        ' The proposed strip spans the full primary monitor height. For example, with a 1920-wide
        ' screen and a saved width of 300, Left is 1620 and Right is 1920.
        rc.Right = SystemInformation.PrimaryMonitorSize.Width
        rc.Left = rc.Right - m_PreviousSize.Width
        rc.Top = 0
        rc.Bottom = SystemInformation.PrimaryMonitorSize.Height

        With ab
            .cbSize = CType(Marshal.SizeOf(ab), UInteger)
            .hWnd = Me.Handle
            .uEdge = CType(AppBarEdges.Right, UInteger)
            .rc = rc

            hr = Win32.SHAppBarMessage(CType(AppBarMessages.QueryPos, UInteger), ab)
            ' QueryPos may pull Right in to avoid other bars, so Left is recomputed to keep the
            ' width. A Right of 1900 gives a Left of 1600.
            .rc.Left = .rc.Right - m_PreviousSize.Width
            hr = Win32.SHAppBarMessage(CType(AppBarMessages.SetPos, UInteger), ab)
        End With

        ' The rectangle the shell accepted becomes the form's bounds.
        rc = ab.rc

        Me.Location = New Point(rc.Left, rc.Top)
        Me.Size = New Size(rc.Right - rc.Left, rc.Bottom - rc.Top)

        Busy = False

        Return (hr <> 0)

ER:
Call Common.DealError(Err.Description & " @ AppBarForm.AppBarSet")
Resume Next
    End Function

    ''' <summary>
    ''' Only the handle and callback ID are filled in, so this helper serves messages that need no
    ''' rectangle or edge.
    ''' </summary>
    Public Sub AppBarMessage(ByVal msg As UInteger)
        On Error GoTo ER
        ' Send AppBar Messages
        Dim ab As New Win32.APPBARDATA

        With ab
            .cbSize = CType(Marshal.SizeOf(ab), UInteger)
            .hWnd = Me.Handle
            .uCallbackMessage = m_Callback
        End With

        Win32.SHAppBarMessage(msg, ab)
        Exit Sub

ER:
Call Common.DealError(Err.Description & " @ AppBarForm.AppBarMessage")
Resume Next
    End Sub

    Private Sub frm_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        On Error GoTo ER
        ' This is handled so I can resize the appbar if it is currently docked
        If (m_Maximized) Then
            ' Minimizing while docked frees the reserved strip.
            If Me.WindowState = FormWindowState.Minimized Then
                ' Important cause if we arent minimized it will resize to its original location
                AppBarMessage(AppBarMessages.Remove)
                m_Created = False
            Else
                ' A width the user drags to becomes the new strip width; the height stays
                ' full-screen.
                m_PreviousSize.Width = Me.Width
                AppBarSetPos()
            End If
        End If
Exit Sub

ER:
Call Common.DealError(Err.Description & " @ AppBarForm.frm_SizeChanged")
Resume Next
    End Sub

    Private Sub frm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo ER
        ' Release the docked screen edge when the window closes
        If m_Created Then
            AppBarMessage(AppBarMessages.Remove)
            m_Created = False
        End If
Exit Sub

ER:
Call Common.DealError(Err.Description & " @ AppBarForm.frm_FormClosed")
Resume Next
    End Sub
#End Region


End Class
