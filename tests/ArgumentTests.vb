Imports GaldeLio.Common6

''' <summary>
''' How every action reads its command line.
''' </summary>
Public Class ArgumentTests

    <Fact>
    Public Sub AnOptionIsFoundOnlyUnderItsWholeName()
        Dim args As String() = {"GaldeLio.exe", "/lastModifiedAfterGroup=Nightly", "/FILENAME=""C:\Work\a b.wav""", "/silent"}

        ' "/lastModifiedAfter" is a prefix of an option that is present, but it still finds
        ' nothing.
        Assert.Equal("", GetArgStringSection(args, "/lastModifiedAfter"))
        Assert.Equal("Nightly", GetArgStringSection(args, "/lastModifiedAfterGroup"))
        ' The match ignores case, and the surrounding quotes are removed.
        Assert.Equal("C:\Work\a b.wav", GetArgStringSection(args, "/filename"))
        ' An option that has no value gives "", the same as an absent one.
        Assert.Equal("", GetArgStringSection(args, "/silent"))
    End Sub

    <Fact>
    Public Sub DatesAreReadInTheFormsTheHelpShows()
        Assert.Equal(New Date(2019, 3, 1, 23, 59, 59), ParseDate("2019-03-01T23:59:59"))
        Assert.Equal(New Date(2016, 10, 17), ParseDate("2016-10-17"))
        ' "nowday+1" means tomorrow at the given time.
        Assert.Equal(Date.Today.AddDays(1).AddHours(11).AddMinutes(59).AddSeconds(59), ParseDate("nowday+1T11:59:59"))
        ' "nowhour+1" means today at the next hour.
        Dim hourAhead As Date = ParseDate("nowdayTnowhour+1")
        Assert.Equal(Date.Today.AddHours(Date.Now.Hour + 1), hourAhead)
    End Sub

End Class
