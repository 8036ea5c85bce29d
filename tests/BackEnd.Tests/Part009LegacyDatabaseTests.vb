Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.LegacyMyriad4
Imports Xunit

''' <summary>
''' Part 009's legacy (v4) news database on what runs without SQL Server: the answers it gives
''' once a read of its tables has failed.
''' </summary>
Public Class Part009LegacyDatabaseTests

    <Fact>
    Public Async Function SendToLocationImageIsNotFoundOnceTheLocationsCouldNotBeRead() As Task
        Dim db As INewsDatabase = New MyriadNewsDatabase4(New SharedSettings.FileLocationsClass With {.News = Path.GetTempPath()})
        Dim locations = Await db.ReadSendToLocationsAsync()

        Dim image = Await db.ReadSendToLocationImageAsync(1)

        Assert.NotNull(locations.Exception)
        Assert.False(image.Success)
        Assert.Equal(GaldeLio.MyriadNewsDatabaseCore6.My.Resources.NewsResources.SendToLocationCouldNotBeFoundErrorText, image.ErrorMessage)
    End Function

End Class
