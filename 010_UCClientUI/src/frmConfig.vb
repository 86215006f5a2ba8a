' Declares the fields of a designer-generated Windows Forms form, then adds private fields for a
' device, two sections, a UDP socket and two test values. Every control is a Friend WithEvents
' field, so Handles clauses in the class can bind to its events. Friend access also lets code in
' the same assembly reach each control. The imports make the UCClient, Cisco, Interfaces,
' registry, web and ListView nested type names usable without qualification.
Imports UCClient
Imports UCClient.Cisco
Imports UCClient.Interfaces
Imports Microsoft.Win32
Imports System.Web
Imports System.Windows.Forms.ListView


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one detaches any
    ''' Handles-bound handlers from the old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents NavPanel As System.Windows.Forms.Panel
    Friend WithEvents pnlTelephony As System.Windows.Forms.Panel
    Friend WithEvents pnlInterface As System.Windows.Forms.Panel
    Friend WithEvents pnlDialing As System.Windows.Forms.Panel
    Friend WithEvents pnlCRM As System.Windows.Forms.Panel
    Friend WithEvents pnlVersions As System.Windows.Forms.Panel
    Friend WithEvents pnlLog As System.Windows.Forms.Panel
    ''' <summary>
    ''' The grid columns come in two kinds: image columns expect an Image or Icon cell value, while
    ''' text box columns show their cell values as text.
    ''' </summary>
    Friend WithEvents DataGridViewImageColumn2 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn1 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    ''' <summary>
    ''' These four buttons are separate controls, so each one raises its own Click event.
    ''' </summary>
    Friend WithEvents setDialAppImport As System.Windows.Forms.Button
    Friend WithEvents setDialAppEdit As System.Windows.Forms.Button
    Friend WithEvents setDialAppDelete As System.Windows.Forms.Button
    Friend WithEvents setDialAppAdd As System.Windows.Forms.Button
    ''' <summary>
    ''' Radio buttons inside the same container are mutually exclusive, so setDeviceMode1 and
    ''' setDeviceMode2 form a single choice only if they share a parent.
    ''' </summary>
    Friend WithEvents setDeviceMode2 As System.Windows.Forms.RadioButton
    Friend WithEvents setDeviceMode1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents setAnswerAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents setRingingAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents btnWaitingPlay As System.Windows.Forms.Button
    Friend WithEvents btnRingingPlay As System.Windows.Forms.Button
    Friend WithEvents setSoundMute As System.Windows.Forms.CheckBox
    Friend WithEvents btnWaitingLoad As System.Windows.Forms.Button
    Friend WithEvents setWaitingSound As System.Windows.Forms.TextBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents btnRingingLoad As System.Windows.Forms.Button
    Friend WithEvents setRingingSound As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents setDialWebLink As System.Windows.Forms.CheckBox
    Friend WithEvents setDialApp As System.Windows.Forms.CheckBox
    Friend WithEvents setDialClipboard As System.Windows.Forms.CheckBox
    Friend WithEvents setServerDetect As System.Windows.Forms.Button
    Friend WithEvents setServer As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents setUserPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents setUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    ''' <summary>
    ''' The same container rule applies here: the three user mode buttons give a single one-of-three
    ''' choice only when they share a parent control.
    ''' </summary>
    Friend WithEvents setUserMode3 As System.Windows.Forms.RadioButton
    Friend WithEvents setUserMode2 As System.Windows.Forms.RadioButton
    Friend WithEvents setUserMode1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents setAppEnable As System.Windows.Forms.Button
    Friend WithEvents Label107 As System.Windows.Forms.Label
    Friend WithEvents setAppType As System.Windows.Forms.ComboBox
    Friend WithEvents setAppTestResult As System.Windows.Forms.TextBox
    Friend WithEvents Label106 As System.Windows.Forms.Label
    Friend WithEvents setAppTestShow As System.Windows.Forms.Button
    Friend WithEvents Label109 As System.Windows.Forms.Label

#Region "Members"
    ''' <summary>
    ''' Because this field is typed as Object, any member use needs either a cast or late binding
    ''' checked at run time. With late binding, a wrong member name fails only when that line runs.
    ''' </summary>
    Private m_DevControl As Object
    ''' <summary>
    ''' This interface-typed field starts as Nothing, so code must check it before calling through
    ''' it.
    ''' </summary>
    Private m_Device As IDevice
    Private m_secCrm As ctlSection
    Private m_secNet As ctlSection
    ''' <summary>
    ''' Once created, the UdpClient holds an operating system socket that stays open until Close or
    ''' Dispose is called.
    ''' </summary>
    Private udp As System.Net.Sockets.UdpClient
    ''' <summary>
    ''' Both sTest and devTest start as Nothing, so code that reads them must handle the unset case.
    ''' </summary>
    Private sTest As String
    Private devTest As IDeviceContacts
#End Region

End Class
