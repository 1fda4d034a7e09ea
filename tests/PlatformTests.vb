''' <summary>
''' Tests the editor against the platform services. The filesvc style hands a saved image to the
''' file service, and the answer links to download.aspx by Id, ViewGuid and EditGuid. Preferences
''' for the section are read from App_Data/VALRELIO.eWebEditor.txt, and they override the style's
''' allowed types and sizes while the file exists.
''' </summary>
<Collection("site")>
Public Class PlatformTests
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    Private Function SaveToFileService() As Match
        Dim answer As String = _site.Upload("action=save&type=image&style=filesvc", "image.png", _site.Image)
        ' Group 1 is the first link up to "ViewGuid=", group 2 is the ViewGuid, and group 3 is
        ' "&EditGuid=" with its value. The second argument must be another download.aspx link.
        Dim saved As Match = Regex.Match(answer, "parent\.UploadSaved\('([^']+/aspx/download\.aspx\?Id=\w+&ViewGuid=)(\w+)(&EditGuid=\w+)','[^']+/aspx/download\.aspx\?Id=[^']+'\)")
        Assert.True(saved.Success, answer)
        Return saved
    End Function

    <Fact>
    Public Sub FileService_LinkLeadsToTheStoredFileAndNoLocalCopyStays()
        Dim saved As Match = SaveToFileService()

        ' No file may remain under src/FileStorage after the save. Directory.GetFiles throws if
        ' the folder is missing, so the folder must exist.
        Assert.Empty(Directory.GetFiles(Path.Combine(_site.Root, "src", "FileStorage"), "*", SearchOption.AllDirectories))
        ' Splitting on "'" gives the first quoted argument as element 1: the full download link.
        Assert.Equal(_site.Image, _site.Fetch(saved.Value.Split("'")(1)))
    End Sub

    <Fact>
    Public Sub FileService_WrongViewGuidGetsNoFile()
        Dim saved As Match = SaveToFileService()

        ' Only the ViewGuid is replaced, keeping Id and EditGuid. The file service matches Id and
        ' ViewGuid together, so no record fits.
        Dim response As HttpResponseMessage = _site.Client.GetAsync(saved.Groups(1).Value & Guid.NewGuid().ToString("N") & saved.Groups(3).Value).Result
        Assert.Equal(HttpStatusCode.NotFound, response.StatusCode)
    End Sub

    <Fact>
    Public Sub Preferences_SetTheAllowedTypesAndSizesWhileTheyExist()
        ' The stub reads this file on each call, so rewriting it between saves takes effect at
        ' once.
        Dim preferences As String = Path.Combine(_site.Root, "src", "App_Data", "VALRELIO.eWebEditor.txt")
        Dim save As Func(Of String) = Function() _site.Upload("action=save&type=image&style=standard", "image.png", _site.Image)
        Directory.CreateDirectory(Path.GetDirectoryName(preferences))
        Try
            ' A size limit of 1 is below the test image and 4096 is above it, so only the size
            ' decides the first two saves, and the third is decided by the extension.
            File.WriteAllText(preferences, "AllowImageExt=png" & vbLf & "AllowImageSize=1")
            Assert.Contains("parent.UploadError('size')", save())
            File.WriteAllText(preferences, "AllowImageExt=png" & vbLf & "AllowImageSize=4096")
            Assert.Contains("parent.UploadSaved(", save())
            File.WriteAllText(preferences, "AllowImageExt=gif" & vbLf & "AllowImageSize=4096")
            Assert.Contains("parent.UploadError('ext')", save())
        Finally
            File.Delete(preferences)
        End Try
        ' With the file deleted there are no preferences, and the standard style lets the png
        ' through again.
        Assert.Contains("parent.UploadSaved(", save())
    End Sub
End Class
