' The tests share open forms, the UI module's state and UDP port 21059: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the dialogs that a test's call opens: a timer on the test's thread finds the
''' form once it shows and acts on it through its controls; a failure closes the form and is thrown
''' again by Check.</summary>
Public Module Dialog

    Private m_Failure As Exception

    ''' <summary>Runs oAct on the first form that oMatch picks, once it shows.</summary>
    Public Sub Answer(ByVal oMatch As Func(Of Form, Boolean), ByVal oAct As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso oMatch(f))
                                    If oForm Is Nothing Then Return
                                    oTimer.Dispose()
                                    Try
                                        oAct(oForm)
                                    Catch ex As Exception
                                        If m_Failure Is Nothing Then m_Failure = ex
                                        oForm.Close()
                                    End Try
                                End Sub
        oTimer.Start()
    End Sub

    ''' <summary>Opens the settings dialog as Connect does (UCClientUi.Configure) and runs oAct on it.</summary>
    Public Function Configure(ByVal xConfig As dbPacket, ByVal oAct As Action(Of Form)) As dbResult
        m_Failure = Nothing
        Answer(Function(f) TypeOf f Is frmConfig, oAct)
        Dim Result As dbResult = UCClientUi.Configure("", xConfig)
        If m_Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(m_Failure).Throw()
        Return Result
    End Function

    ''' <summary>Answers the next file dialog with the path: its file name, then Open or Save.</summary>
    Public Sub AnswerFile(ByVal sPath As String)
        Answer(Function(f) f.GetType().Name = "DialogForm", Sub(f)
                                                                 All(f).OfType(Of ComboBox)().First(Function(c) c.Text.EndsWith(".settings")).Text = sPath
                                                                 All(f).OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                                                             End Sub)
    End Sub

    Public Function All(ByVal oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control)().SelectMany(Function(c) (New Control() {c}).Concat(All(c)))
    End Function

    Public Function Field(Of T As Control)(ByVal oParent As Control, ByVal sName As String) As T
        Return CType(oParent.Controls.Find(sName, True).First(), T)
    End Function

    Public Sub Click(ByVal oParent As Control, ByVal sName As String)
        Field(Of Button)(oParent, sName).PerformClick()
    End Sub

    ''' <summary>Opens a page from the navigation, as a click on its item does.</summary>
    Public Sub Page(ByVal oForm As Form, ByVal sTag As String)
        All(oForm).OfType(Of ctlItem)().First(Function(i) CStr(i.Tag) = sTag).PerformClick()
    End Sub

    Public Function Wait(ByVal oCheck As Func(Of Boolean), Optional ByVal iSeconds As Integer = 15) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do
            If oCheck() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Now < dEnd
        Return oCheck()
    End Function
End Module
