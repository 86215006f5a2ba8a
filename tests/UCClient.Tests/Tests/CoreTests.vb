''' <summary>The rules of the core: packets, results, translation and settings. One class, so that the
''' tests that touch the globals (settings) and files run one after the other.</summary>
Public Class CoreTests

#Region " dbPacket "
    <Fact()>
    Public Sub PathLookup_SegmentsIndexesAndCase()
        Dim p As New dbPacket("Root")
        p.Value("A\B") = "ab"
        p.Value("A\C") = "ac"
        p.Value("D") = "d"

        Assert.Equal("ab", CStr(p.Value("A\B")))
        Assert.Equal("ab", CStr(p.Value("\A\B")))
        Assert.Equal("ab", CStr(p.Value("a\b")))
        Assert.Equal("ac", CStr(p.Value("#1\#2")))
        Assert.Equal("d", CStr(p.Value("#2")))
        Assert.Equal("ab", CStr(p("A\#1")))
        Assert.False(p.HasValue("#0"))
        Assert.False(p.HasValue("#3"))
        Assert.False(p.HasValue("A\X"))
        ' Setting an existing path in another case changes it, adds nothing.
        p.Value("a\B") = "new"
        Assert.Equal("new", CStr(p.Value("A\B")))
        Assert.Equal(2, p.SubPacket("A").Count)
    End Sub

    <Fact()>
    Public Sub Value_DefaultGivesTypeAndFallback()
        Dim p As New dbPacket("Root", "N=42,Flag=1,Text=abc")
        Dim oNumber As Object = p.Value("N", 0)
        Assert.IsType(Of Integer)(oNumber)
        Assert.Equal(42, CInt(oNumber))
        Assert.IsType(Of Boolean)(p.Value("Flag", False))
        Assert.True(CBool(p.Value("Flag", False)))
        Assert.Equal(7, CInt(p.Value("Missing", 7)))
        Assert.IsType(Of Integer)(p.Value("Missing", 7))
        Assert.Equal(5, CInt(p.Value("Text", 5)))   ' not a number: the default
        Assert.IsType(Of String)(p.Value("N"))
        Assert.Equal("", CStr(p.Value("Missing")))
        Assert.Equal("x", CStr(p.Value("Missing", "x")))
    End Sub

    <Fact()>
    Public Sub Value_EmptyRemovesUnlessForced()
        Dim p As New dbPacket("Root", "A=1,B=2")
        p.Value("A") = ""
        Assert.False(p.HasValue("A"))
        p.Value("B") = Nothing
        Assert.False(p.HasValue("B"))
        p.Value("C", True) = ""
        Assert.True(p.HasValue("C"))
        Assert.Equal("", CStr(p.Value("C", "default")))
        Assert.Equal(1, p.Count)
    End Sub

    <Fact()>
    Public Sub SubPacket_CreateInvalidAndLiveViews()
        Dim p As New dbPacket("Root")
        Dim oMissing As dbPacket = p.SubPacket("Call\State")
        Assert.False(oMissing.Valid())
        Assert.Equal("", oMissing.OuterXml)
        Assert.False(p.HasSubPacket("Call"))

        Dim oCall As dbPacket = p.SubPacket("Call", True)
        Assert.True(oCall.Valid())
        Assert.True(p.HasSubPacket("Call"))
        oCall.Value("State") = "Ringing"
        Assert.Equal("Ringing", CStr(p.Value("Call\State")))

        Dim oRows As dbPacketList = p.SubPackets("Row")
        oRows.Add(New dbPacket("Row", "Id=1"))
        Dim oSecond As New dbPacket("Row", "Id=2")
        oRows.Add(oSecond)
        Assert.Equal(2, oRows.Count)
        Assert.Equal(3, p.Count)
        oSecond.Value("Name") = "Adopted"   ' an added stand-alone packet stays a view on the child
        Assert.Equal("Adopted", CStr(p.Value("#3\Name")))

        oRows(0).RemoveFromParent()
        Assert.Equal(1, oRows.Count)
        Assert.Equal("2", CStr(oRows(0).Value("Id")))
        Assert.Equal(2, p.Count)
    End Sub

    <Fact()>
    Public Sub CommaList_LiteralCommaEmptyAndDuplicates()
        Dim p As New dbPacket("X", "A=1,B=x||y,C=,Tel=1,Tel=2,Sub\D=d")
        Assert.Equal("X", p.Name)
        Assert.Equal("1", CStr(p.Value("A")))
        Assert.Equal("x,y", CStr(p.Value("B")))
        Assert.True(p.HasValue("C"))
        Assert.Equal("", CStr(p.Value("C", "default")))
        Assert.Equal(2, p.SubPackets("Tel").Count)
        Assert.Equal("2", CStr(p.SubPackets("Tel")(1).InnerText))
        Assert.Equal("d", CStr(p.Value("Sub\D")))
        Assert.Equal(6, p.Count)
    End Sub

    <Fact()>
    Public Sub Clone_IsDetachedAndRenames()
        Dim p As New dbPacket("Call", "State=Ringing,Caller\Name=Ann")
        Dim oCopy As dbPacket = p.Clone()
        oCopy.Value("State") = "Connected"
        oCopy.Value("Caller\Name") = "Bob"
        Assert.Equal("Ringing", CStr(p.Value("State")))
        Assert.Equal("Ann", CStr(p.Value("Caller\Name")))
        Assert.Equal("Call", oCopy.Name)

        Dim oSubCopy As dbPacket = p.SubPacket("Caller").Clone()
        oSubCopy.Value("Name") = "Eve"
        Assert.Equal("Ann", CStr(p.Value("Caller\Name")))

        Dim oRenamed As dbPacket = p.Clone("History")
        Assert.Equal("History", oRenamed.Name)
        Assert.Equal("Ann", CStr(oRenamed.Value("Caller\Name")))
        Assert.Equal("Call", p.Name)
    End Sub

    <Fact()>
    Public Sub Merge_SourceWinsAndMergesInDepth()
        Dim p As New dbPacket("Root", "Call\State=Ringing,Call\CallerContact\Name=Ann,Call\CallerContact\Tel=1,Keep=k")
        Dim oSource As New dbPacket("Root", "Call\CallerContact\Tel=2,Call\CallerContact\Mail=a@b,New=n")
        p.Merge(oSource)
        Assert.Equal("Ringing", CStr(p.Value("Call\State")))
        Assert.Equal("Ann", CStr(p.Value("Call\CallerContact\Name")))
        Assert.Equal("2", CStr(p.Value("Call\CallerContact\Tel")))
        Assert.Equal(1, p.SubPacket("Call\CallerContact").SubPackets("Tel").Count)
        Assert.Equal("a@b", CStr(p.Value("Call\CallerContact\Mail")))
        Assert.Equal("k", CStr(p.Value("Keep")))
        Assert.Equal("n", CStr(p.Value("New")))
        Assert.Equal(1, p.SubPackets("Call").Count)
        ' The source is left as it was.
        Assert.False(oSource.HasValue("Call\State"))
    End Sub
#End Region

#Region " dbResult "
    <Fact()>
    Public Sub Result_StatusXmlRoundTripAndPayload()
        Dim oSuccess As New dbResult("SUCCESS")
        Assert.True(oSuccess.Success)
        Assert.False(oSuccess.Pending)
        Assert.Equal("SUCCESS", oSuccess.ToString())
        Assert.True(New dbResult("pending").Pending)
        Assert.False(New dbResult("pending").Success)

        Dim oFailure As New dbResult("FAILURE", "NOTFOUND", "No such call")
        Assert.False(oFailure.Success)
        Assert.Equal("FAILURE", oFailure.Status)
        Assert.Equal("NOTFOUND", oFailure.ErrorCode)
        Assert.Equal("No such call", oFailure.ErrorText)

        Dim oPayload As New dbPacket("Packet")
        oPayload.SubPacket("Entities", True).SubPackets.Add(New dbPacket("Contact", "Id=1"))
        oPayload.SubPacket("Entities").SubPackets.Add(New dbPacket("Contact", "Id=2"))
        Dim oWithPacket As New dbResult("SUCCESS", oPayload)
        Assert.True(oWithPacket.Success)
        Assert.False(oPayload.HasValue("Result"))          ' the payload is copied, not changed
        oPayload.Value("Extra") = "x"
        Assert.False(oWithPacket.Packet.HasValue("Extra"))
        Assert.Equal(2, oWithPacket.Entities.Count)
        Assert.Equal("1", CStr(oWithPacket.FirstEntity.Value("Id")))
        Assert.Equal("Contact", oWithPacket.FirstEntity.Name)
        Assert.False(oSuccess.FirstEntity.Valid())

        Dim oBack As New dbResult(oFailure.OuterXml)
        Assert.Equal("FAILURE", oBack.Status)
        Assert.Equal("NOTFOUND", oBack.ErrorCode)
        Assert.Equal("No such call", oBack.ErrorText)
        Dim oBack2 As New dbResult(oWithPacket.OuterXml)
        Assert.True(oBack2.Success)
        Assert.Equal("2", CStr(oBack2.Value("Entities\#2\Id", "")))
        Assert.Equal("2", CStr(oBack2.Packet.SubPackets("Entities")(0).Value("#2\Id")))
    End Sub
#End Region

#Region " Translation "
    <Fact()>
    Public Sub Translation_PlaceholdersAcceleratorsAndLanguageFile()
        Dim t As New Translation()
        Assert.Equal("Call Ann at 3", t.Translate("Call <1> at <2>", False, "Ann", "3"))
        Assert.Equal("Exit", t.Translate("E&xit"))
        Assert.Equal("E&xit", t.Translate("E&xit", True))
        Assert.Equal("Save & Close", t.Translate("Save && Close"))

        Dim sFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages")
        Dim bNewFolder As Boolean = Not Directory.Exists(sFolder)
        Dim sFile As String = Path.Combine(sFolder, "xx.xml")
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(sFile, "<Translation RightToLeft=""1""><Text Id=""Exit &lt;1&gt;"">Beenden &lt;1&gt;</Text><Text Id=""&amp;Open"">Ö&amp;ffnen</Text></Translation>")
        Try
            Dim oGerman As New Translation("App", "xx")
            Assert.Equal("Beenden UCClient", oGerman.Translate("Exit <1>", False, "UCClient"))
            Assert.Equal("Beenden UCClient", oGerman.Translate("exit <1>", False, "UCClient"))
            Assert.Equal("Beenden UCClient", oGerman.Translate("E&xit <1>", False, "UCClient"))   ' found without its "&"
            Assert.Equal("Ö&ffnen", oGerman.Translate("&Open", True))
            Assert.Equal("Öffnen", oGerman.Translate("&Open"))
            Assert.Equal("Not there", oGerman.Translate("Not there"))
            Assert.Equal(Windows.Forms.RightToLeft.Yes, oGerman.RightToLeft)
            Assert.Equal(Windows.Forms.RightToLeft.No, New Translation("App", "missing-language").RightToLeft)
        Finally
            File.Delete(sFile)
            If bNewFolder AndAlso Not Directory.EnumerateFileSystemEntries(sFolder).Any() Then Directory.Delete(sFolder)
        End Try
    End Sub
#End Region

#Region " Settings "
    <Fact()>
    Public Sub Settings_SavedAndReadBack()
        Dim sAppName As String = "UCClientTest" & Guid.NewGuid().ToString("N")
        Dim sOldAppName As String = gAppName
        Try
            LoadSettings(sAppName)
            Assert.Equal("", GetSetting("User\Hint\X"))
            SaveSetting("User\Hint\X", "1")
            SaveSetting("Machine\Server", "srv")
            Assert.True(File.Exists(Path.Combine(SettingsFolder(), "User.xml")))
            Assert.True(File.Exists(Path.Combine(SettingsFolder(), "Machine.xml")))

            xUserSettings = New dbPacket("User")   ' forget the values in memory: they must come from the files
            xCombinedSettings = New dbPacket("Configuration")
            LoadSettings(sAppName)
            Assert.Equal("1", GetSetting("User\Hint\X"))
            Assert.Equal("1", CStr(xUserSettings.Value("Hint\X")))
            Assert.Equal("srv", CStr(xMachineSettings.Value("Server")))
            Assert.Equal("dflt", GetSetting("User\Missing", "dflt"))

            ' xUserSettings is a live view on Configuration\User.
            xUserSettings.Value("Live") = "yes"
            Assert.Equal("yes", GetSetting("User\Live"))

            ' A new packet assigned to xUserSettings is written by SaveSetting("User", "").
            xUserSettings = New dbPacket("User", "Theme=Dark")
            SaveSetting("User", "")
            LoadSettings(sAppName)
            Assert.Equal("Dark", GetSetting("User\Theme"))
            Assert.Equal("Dark", CStr(xUserSettings.Value("Theme")))
            Assert.Equal("", GetSetting("User\Hint\X"))
            Assert.Equal("srv", GetSetting("Machine\Server"))
        Finally
            Dim sFolder As String = SettingsFolder()
            If sFolder.Contains(sAppName) AndAlso Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
            gAppName = sOldAppName
        End Try
    End Sub
#End Region

End Class
