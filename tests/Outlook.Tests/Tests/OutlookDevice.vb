' The server program, its IPC channel and the stand-in's data file are shared: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>devOutlook created as the program creates it (from bin/devOutlook.dll), configured on the stand-in's
''' profile "Outlook" over a fresh copy of its data (OUTLOOKMODEL_DATA, which the server program inherits), in which
''' the "Project review" appointment covers the present.</summary>
Public Class OutlookDevice
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public Shared ReadOnly DataFile As String = Path.Combine(Path.GetTempPath(), "outlook-" & GetGuid(False), "OutlookModel.xml")

    Public ReadOnly Device As IDevice
    Public ReadOnly LoadResult As dbResult

    Public Sub New()
        Me.New("Id=OUTLOOK,Profile=Outlook")
    End Sub

    Public Sub New(ByVal sConfig As String)
        NewData()
        Device = Create()
        Assert.True(Device.Initialize(New dbPacket("Configuration", sConfig)).Success)
        LoadResult = Device.Load()
    End Sub

    Public Shared Function Create() As IDevice
        Dim oDevice As IDevice = CType(CreateNetObjectFrom(Path.Combine(Root, "bin", "devOutlook.dll"), "devOutlook.Device"), IDevice)
        Assert.NotNull(oDevice)
        oDevice.SetProperty("Translation", New Translation())
        Return oDevice
    End Function

    ''' <summary>A copy of the stand-in's data; the current appointment runs from an hour ago to an hour ahead, the dentist's
    ''' is tomorrow, the holiday from six to nine days ahead, and a task is due today.</summary>
    Public Shared Sub NewData()
        Directory.CreateDirectory(Path.GetDirectoryName(DataFile))
        Dim oDoc As New XmlDocument()
        oDoc.Load(Path.Combine(Root, "bin", "OutlookModel.xml"))
        Dim oItem As XmlElement = oDoc.SelectSingleNode("//Item[@Subject='Project review']")
        oItem.SetAttribute("Start", XmlConvert.ToString(Now.AddHours(-1), XmlDateTimeSerializationMode.Local))
        oItem.SetAttribute("End", XmlConvert.ToString(Now.AddHours(1), XmlDateTimeSerializationMode.Local))
        oItem = oDoc.SelectSingleNode("//Item[@Subject='Dentist']")
        oItem.SetAttribute("Start", XmlConvert.ToString(Today.AddDays(1).AddHours(15), XmlDateTimeSerializationMode.Local))
        oItem.SetAttribute("End", XmlConvert.ToString(Today.AddDays(1).AddHours(16), XmlDateTimeSerializationMode.Local))
        oItem = oDoc.SelectSingleNode("//Item[@Subject='Holiday']")
        oItem.SetAttribute("Start", XmlConvert.ToString(Today.AddDays(6), XmlDateTimeSerializationMode.Local))
        oItem.SetAttribute("End", XmlConvert.ToString(Today.AddDays(9), XmlDateTimeSerializationMode.Local))
        oItem = oDoc.SelectSingleNode("//Item[@Subject='Call Carol back']")
        oItem.SetAttribute("DueDate", XmlConvert.ToString(Today, XmlDateTimeSerializationMode.Local))
        oDoc.Save(DataFile)
        File.Copy(Path.Combine(Root, "bin", "OutlookModel-photo.png"), Path.Combine(Path.GetDirectoryName(DataFile), "OutlookModel-photo.png"), True)
        File.Delete(DataFile & ".log")
        Environment.SetEnvironmentVariable("OUTLOOKMODEL_DATA", DataFile)
    End Sub

    ''' <summary>The windows the stand-in opened (Display), one line each: "Display class id title".</summary>
    Public Shared Function Shown() As String
        Return If(File.Exists(DataFile & ".log"), File.ReadAllText(DataFile & ".log"), "")
    End Function

    ''' <summary>The ids of the running server programs (mono devOutlookSrv.exe).</summary>
    Public Shared Function ServerIds() As List(Of Integer)
        Dim oIds As New List(Of Integer)
        For Each sDir As String In Directory.GetDirectories("/proc")
            Try
                If File.ReadAllText(Path.Combine(sDir, "cmdline")).Contains("devOutlookSrv.exe") Then oIds.Add(CInt(Path.GetFileName(sDir)))
            Catch
            End Try
        Next
        Return oIds
    End Function

    Public Shared Function Servers() As Integer
        Return ServerIds().Count
    End Function

    Public Shared Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If oCheck() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop While Now < dEnd
        Return oCheck()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Device.Unload()
        Wait(Function() Servers() = 0)
    End Sub
End Class
