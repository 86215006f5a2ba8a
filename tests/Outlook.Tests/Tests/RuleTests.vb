''' <summary>The rule of a search by number (TestContact): digits only; from 7 digits on the first two are dropped
''' and the rest may stand anywhere in a phone field; a shorter number must start one, unless a country calling code
''' longer than two characters is given.</summary>
Public Class RuleTests
    <Fact()>
    Public Sub NumberMatching()
        Using d As New OutlookDevice()
            Dim Found As Func(Of String, String) =
                Function(sFilter) If(d.Device.Search("CONTACT", New dbPacket("Filter", sFilter)).FirstEntity.Value("ContactName"), "")
            Assert.Equal("Carol Jones", Found("Telephone=(0123) 456-789"))
            Assert.Equal("Carol Jones", Found("Telephone=+49 23 456789"))
            Assert.Equal("Dave Smith", Found("Telephone=0044 113 4960222"))
            Assert.Equal("", Found("Telephone=0123 456780"))
            Assert.Equal("Eve Brown", Found("Telephone=204"))
            Assert.Equal("", Found("Telephone=04"))
            Assert.Equal("Eve Brown", Found("Telephone=04,CountryCallingCode=+44"))
            Assert.Equal("Carol Jones", Found("Who=jones ltd"))
            Assert.Equal("Carol Jones", Found("Where=leeds"))
            Assert.Equal("", Found("Telephone=0123 456789,Where=York"))
        End Using
    End Sub
End Class
