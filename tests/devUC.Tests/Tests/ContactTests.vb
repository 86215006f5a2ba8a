''' <summary>Contacts: the search in the shared address book, and the contact form that creates,
''' shows, changes and deletes a COMPANY row on the server.</summary>
Public Class ContactTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly m_Server As ServerFixture

    Public Sub New(ByVal oServer As ServerFixture)
        m_Server = oServer
    End Sub

    <Fact()>
    Public Sub Search_ByTelephoneAndByName_GetContactDataNotSupported()
        Using a As New UCDevice(m_Server.Server, "201")
            Dim Result As dbResult = a.Contacts.Search("CONTACT", New dbFilter("Telephone=01632 960123"))
            Assert.True(Result.Success)
            Assert.Equal("Acme Widgets Ltd", CStr(Assert.Single(Result.Entities).Value("DisplayName")))
            Result = a.Contacts.Search("CONTACT", New dbFilter("Who=Dan Brown"))
            Assert.Equal("Northwind Parts", CStr(Assert.Single(Result.Entities).Value("DisplayName")))
            Assert.Equal("COMMANDNOTSUPPORTED", a.Contacts.GetContactData("CONTACT", Assert.Single(Result.Entities).Id).ErrorCode)
        End Using
    End Sub

    Private Shared Function OpenForm(ByVal sName As String) As Form
        Dim oForm As Form = Nothing
        Assert.True(UCDevice.Wait(Function()
                                      oForm = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = sName)
                                      Return oForm IsNot Nothing
                                  End Function), sName & " is not open")
        Return oForm
    End Function

    Private Shared Function Field(ByVal oForm As Form, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True).Single()
    End Function

    Private Shared Function Company(ByVal a As UCDevice, ByVal sId As String) As dbPacket
        Return a.Session.dbGet("COMPANY", New dbFilter("Id", sId)).FirstEntity
    End Function

    <Fact()>
    Public Sub ContactForm_CreateShowChangeDelete()
        Using a As New UCDevice(m_Server.Server, "201")
            ' The call history tab lists the number's calls under their day, with no translation too.
            a.Device.SetProperty("Translation", Nothing)
            Assert.True(a.Contacts.DoAction("CreateContact", "", New dbPacket("Values", "Tel=01632 960123")).Success)
            Dim oForm As Form = OpenForm("frmContact")
            CType(Field(oForm, "Tabs"), TabControl).SelectedIndex = 1
            Dim oCalls As DataGridView = CType(Field(oForm, "grdCalls"), DataGridView)
            Assert.Equal("Missed", CStr(oCalls.Rows(1).Cells(5).Value))
            Assert.NotEqual("", CStr(oCalls.Rows(0).Cells(2).Value))
            oForm.Close()

            Assert.True(a.Contacts.DoAction("CreateContact", "", New dbPacket("Values", "Tel=0118 496 0000")).Success)
            oForm = OpenForm("frmContact")
            Assert.Equal("0118 496 0000", Field(oForm, "txtPhone1").Text)
            Field(oForm, "txtName").Text = "Eve Green"
            Field(oForm, "txtCompany").Text = "Green Gardens"
            Field(oForm, "txtTown").Text = "Oxford"
            CType(Field(oForm, "btnSave"), Button).PerformClick()
            Dim sId As String = a.WaitFor("CONTACTUPDATE").Id
            Assert.True(oForm.IsDisposed)
            Assert.Equal("Oxford", CStr(Company(a, sId).Value("Address\Main\Town")))
            Assert.Equal("Eve Green", CStr(Company(a, sId).Value("Contact")))

            ' Shown again it holds the row; a change is saved over it.
            Assert.True(a.Contacts.DoAction("ShowContact", sId).Success)
            oForm = OpenForm("frmContact")
            Assert.Equal("Green Gardens", Field(oForm, "txtCompany").Text)
            Field(oForm, "txtTown").Text = "Bath"
            CType(Field(oForm, "btnSave"), Button).PerformClick()
            Assert.Equal(sId, a.WaitFor("CONTACTUPDATE").Id)
            Assert.Equal("Bath", CStr(Company(a, sId).Value("Address\Main\Town")))

            ' Delete asks first; the answer Yes removes the row.
            a.Contacts.DoAction("ShowContact", sId)
            oForm = OpenForm("frmContact")
            Dim bAsked As Boolean = False
            Dim oYes As New Timer With {.Interval = 200}
            AddHandler oYes.Tick, Sub()
                                      For Each oBox As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot oForm).ToList()
                                          bAsked = True
                                          oBox.DialogResult = DialogResult.Yes
                                      Next
                                  End Sub
            oYes.Start()
            CType(Field(oForm, "btnDelete"), Button).PerformClick()
            oYes.Stop()
            Assert.True(bAsked)
            Assert.Equal(sId, a.WaitFor("CONTACTREMOVE").Id)
            Assert.False(Company(a, sId).Valid())

            ' A save or a delete that the server fails keeps the form open.
            a.Contacts.DoAction("ShowContact", "C0C0C0C0-0000-4000-8000-000000000001")
            oForm = OpenForm("frmContact")
            a.Session.Close()
            oYes.Start()
            CType(Field(oForm, "btnSave"), Button).PerformClick()
            Assert.False(oForm.IsDisposed)
            CType(Field(oForm, "btnDelete"), Button).PerformClick()
            oYes.Stop()
            Assert.False(oForm.IsDisposed)
            oForm.Close()
        End Using
    End Sub
End Class
