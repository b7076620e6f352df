Imports Xunit

Public Class GlobalsTests
    <Fact>
    Public Sub JulianDateCountsDaysFromMay24th1968()
        ' From 24 May 1968 to 24 May 1999 is 31 years with 7 leap days, 11322 days, and 222 more
        ' reach 1 January 2000: 11544.
        Assert.Equal(11544, CalculateJulianDate(#1/1/2000#))
        ' The hour is ignored on the start day itself, and the day before counts as -1.
        Assert.Equal(0, CalculateJulianDate(#5/24/1968 11:00:00 PM#))
        Assert.Equal(-1, CalculateJulianDate(#5/23/1968#))

        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' Day first: 05/24/1968 would be read as the 5th of a 24th month.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            Assert.Equal(11544, CalculateJulianDate(#1/1/2000#))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub LinksSortByCaption()
        Dim links() As Link = {New Link("Parts", "p"), New Link("Fleet", "f"), New Link("Manuals", "m")}
        ' Array.Sort needs Link to compare its instances; ordering by caption (Fleet, Manuals,
        ' Parts) gives URLs f, m, p.
        Array.Sort(links)
        Assert.Equal({"f", "m", "p"}, links.Select(Function(l) l.URL))
    End Sub
End Class
