' One Connect, started once, is shared by the tests, with its open forms: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("Connect")>
Public Class ConnectCollection
    Implements ICollectionFixture(Of ConnectFixture)
End Class

''' <summary>Connect started from its splash as the program starts (settings read from the user's
''' folder, the UC session, device 201 for the OS user root, the tray), on a UI thread of its own,
''' against the stand-in. Bob's session is the other side and adds the data the jobs need first:
''' voice mail on the phones, a mobile number on 202 and a name on 203 that sorts apart. Actions go in through basConnect.DoAction.</summary>
Public Class ConnectFixture
    Implements IDisposable

    Public ReadOnly Server As New ServerFixture()
    Public ReadOnly Bob As New Session()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "presence-tests-" & GetGuid(False))
    ''' <summary>The chats open at the start (the seed's unread message opens one) with their text, "" for one
    ''' made on another thread than Connect's; they are closed.</summary>
    Public ReadOnly StartChats As New List(Of String)
    Private m_Splash As Form

    Public Sub New()
        Assert.True(Bob.AutoConnect(Server.Server, "Tests", "bob", "", "Client").Success)
        Bob.dbSet("Equipment", New dbFilter("Name", "Desk phone"), New dbPacket("Values", "Capabilities\VoiceMail=Yes"))
        Bob.dbSet("DEVICE", New dbFilter("ShortName", "202"), New dbPacket("Values", "Mobile=07700900202"))
        Bob.dbSet("DEVICE", New dbFilter("ShortName", "203"), New dbPacket("Values", "Name=Anne Reception"))
        Directory.CreateDirectory(Path.Combine(Folder, "Go Communicator"))
        File.WriteAllText(Path.Combine(Folder, "Go Communicator", "Machine.xml"), "<Machine><Server>" & Server.Server & "</Server><DeviceMode>MACHINE</DeviceMode><Mode>CRM</Mode><Devices><MainDevice><ShortName>devUC.Device</ShortName><Device>201</Device><Id>MAIN201</Id></MainDevice></Devices></Machine>")
        File.WriteAllText(Path.Combine(Folder, "Go Communicator", "User.xml"), "<User><Interface><AnswerAction>SHOWCONTACT</AnswerAction></Interface></User>")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
        Dim oStarted As New Threading.ManualResetEvent(False)
        Dim oThread As New Threading.Thread(Sub()
                                                m_Splash = Connect.My.MyProject.Forms.frmSplash
                                                m_Splash.Show()
                                                oStarted.Set()
                                                Application.Run()
                                            End Sub) With {.IsBackground = True}
        oThread.SetApartmentState(Threading.ApartmentState.STA)
        oThread.Start()
        oStarted.WaitOne()
        Assert.True(Wait(Function() CStr(UCClientUI.UCClientUi.gDevice.GetProperty("DisplayName")).StartsWith("201")), "device 201 did not load")
        Wait(Function() Count("frmChat") > 0)
        Threading.Thread.Sleep(500)
        Ui(Sub()
               For Each oChat As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Name = "frmChat").ToList()
                   StartChats.Add(If(oChat.InvokeRequired, "", CStr(Member(Find(oChat, "Chat1"), "txtHistory").Text)))
               Next
           End Sub)
        CloseAll("frmChat")
    End Sub

    ''' <summary>Runs on Connect's UI thread.</summary>
    Public Function Ui(Of T)(ByVal f As Func(Of T)) As T
        Return CType(m_Splash.Invoke(f), T)
    End Function

    Public Sub Ui(ByVal a As Action)
        m_Splash.Invoke(a)
    End Sub

    ''' <summary>Queued on the UI thread, for what opens a modal dialog.</summary>
    Public Sub Post(ByVal a As Action)
        m_Splash.BeginInvoke(a)
    End Sub

    ''' <summary>Connect's basConnect.DoAction, where the tray's and the windows' actions go.</summary>
    Public Sub DoAction(ByVal sAction As String, Optional ByVal xValues As dbPacket = Nothing)
        Dim oMethod As Reflection.MethodInfo = GetType(Connect.frmSplash).Assembly.GetType("Connect.basConnect").GetMethod("DoAction")
        Ui(Sub() oMethod.Invoke(Nothing, New Object() {sAction, xValues}))
    End Sub

    ''' <summary>Waits for the check to hold, checked on the UI thread.</summary>
    Public Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If Ui(oCheck) Then Return True
            Threading.Thread.Sleep(50)
        Loop While Now < dEnd
        Return False
    End Function

    ''' <summary>The open form of that name (the last opened), waited for.</summary>
    Public Function OpenForm(ByVal sName As String) As Form
        Dim oForm As Form = Nothing
        Assert.True(Wait(Function()
                             oForm = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Name = sName AndAlso f.Visible)
                             Return oForm IsNot Nothing
                         End Function), sName & " is not open")
        Return oForm
    End Function

    Public Function Count(ByVal sName As String) As Integer
        Return Ui(Function() Application.OpenForms.Cast(Of Form)().Count(Function(f) f.Name = sName))
    End Function

    Public Sub CloseAll(ByVal sName As String)
        Ui(Sub()
               For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Name = sName).ToList()
                   oForm.Close()
               Next
           End Sub)
    End Sub

    Public Shared Function Find(ByVal oParent As Control, ByVal sName As String) As Control
        Return oParent.Controls.Find(sName, True).First()
    End Function

    ''' <summary>A member the control keeps to itself (field, property or method), by reflection.</summary>
    Public Shared Function Member(ByVal o As Object, ByVal sName As String, ParamArray oArgs() As Object) As Object
        Dim eFlags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Dim oType As Type = o.GetType()
        Do
            Dim oMethod As Reflection.MethodInfo = oType.GetMethods(eFlags).FirstOrDefault(Function(m) m.Name = sName AndAlso m.GetParameters().Length = oArgs.Length)
            If oMethod IsNot Nothing Then Return oMethod.Invoke(o, oArgs)
            Dim oProperty As Reflection.PropertyInfo = oType.GetProperty(sName, eFlags Or Reflection.BindingFlags.DeclaredOnly)
            If oProperty IsNot Nothing Then Return oProperty.GetValue(o)
            Dim oField As Reflection.FieldInfo = oType.GetField(sName, eFlags Or Reflection.BindingFlags.DeclaredOnly)
            If oField IsNot Nothing Then Return oField.GetValue(o)
            oType = oType.BaseType
        Loop While oType IsNot Nothing
        Throw New MissingMemberException(o.GetType().Name, sName)
    End Function

    ''' <summary>A command packet sent to the stand-in as it is ("Command=Ring,..."); its answer.</summary>
    Public Function Command(ByVal sValues As String) As dbResult
        Dim sRequestId As String = "T:" & GetGuid(False)
        Dim Result As dbResult = Nothing
        Dim oHandler As Session.AsyncResponseEventHandler = Sub(sId, r)
                                                                If sId = sRequestId Then Result = r
                                                            End Sub
        AddHandler Bob.AsyncResponse, oHandler
        Bob.Send(New dbPacket("Packet", sValues & ",RequestId=" & sRequestId))
        Dim dEnd As Date = Now.AddSeconds(10)
        While Result Is Nothing And Now < dEnd
            Threading.Thread.Sleep(20)
        End While
        RemoveHandler Bob.AsyncResponse, oHandler
        Assert.NotNull(Result)
        Return Result
    End Function

    ''' <summary>Rings the extension from an outside number; the new call's id.</summary>
    Public Function Ring(ByVal sExtension As String, ByVal sFrom As String) As String
        Dim Result As dbResult = Command("Command=Ring,Entity=DEVICE,Destination=" & sExtension & ",From=" & sFrom)
        Assert.True(Result.Success, Result.ErrorText)
        Return CStr(Result.Value("Id"))
    End Function

    ''' <summary>The rows of the server's table that the filter picks.</summary>
    Public Function Rows(ByVal sEntity As String, ByVal sFilter As String) As List(Of dbPacket)
        Return Bob.dbGet(sEntity, New dbFilter(sFilter)).Entities.Cast(Of dbPacket)().ToList()
    End Function

    Public Function DeviceId(ByVal sExtension As String) As String
        Return Rows("DEVICE", "ShortName=" & sExtension)(0).Id
    End Function

    ''' <summary>Ends every call on the extensions and waits until Connect's device has none.</summary>
    Public Sub Reset()
        For Each sExtension As String In New String() {"201", "202", "203"}
            Command("Command=Reset,Entity=DEVICE,Id=" & sExtension)
        Next
        Assert.True(Wait(Function() UCClientUI.UCClientUi.gDevice.ConnectionsCount = 0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui(Sub()
               For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot m_Splash).ToList()
                   oForm.Close()
               Next
               UCClientUI.UCClientUi.gTrayMenu.TrayIcon.Visible = False
               UCClientUI.UCClientUi.gDevice.Unload()
               Application.ExitThread()
           End Sub)
        Bob.Close()
        Server.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
