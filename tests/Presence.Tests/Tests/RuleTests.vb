''' <summary>The rules the address book's advanced search rests on.</summary>
Public Class RuleTests

    <Fact()>
    Public Sub ConfigPanel_CollapsedShowsOnlyItsHeading_ExpandRestoresIt()
        Using oPanel As New UCClientUI.ctlConfigPanel With {.Height = 115}
            Dim iRaised As Integer = 0
            AddHandler oPanel.ExpandCollapse, Sub() iRaised += 1
            oPanel.Initialize("Advanced", False)
            Assert.False(oPanel.Expanded)
            Assert.InRange(oPanel.Height, 10, 40)
            oPanel.Expand()
            Assert.True(oPanel.Expanded)
            Assert.Equal(115, oPanel.Height)
            Assert.Equal(2, iRaised)
        End Using
    End Sub
End Class
