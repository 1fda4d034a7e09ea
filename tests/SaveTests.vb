''' <summary>
''' Tests the save and local actions of upload.aspx with the standard style and with altered styles.
''' They check which URLs come back, what the stored image and thumbnail measure, and which reason
''' an upload is refused with. ImageSize reads a PNG's dimensions and is shared with the other test
''' classes.
''' </summary>
<Collection("site")>
Public Class SaveTests
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub Save_StoresWatermarkedImageAndThumbnail()
        Dim answer As String = _site.Upload("action=save&type=image&style=standard", "image.png", _site.Image)

        ' The two arguments are the stored image's URL and the thumbnail's URL.
        Dim saved As Match = Regex.Match(answer, "parent\.UploadSaved\('([^']+)','([^']+)'\)")
        Assert.True(saved.Success, answer)
        Dim stored As Byte() = _site.Fetch(saved.Groups(1).Value)
        Dim thumb As Byte() = _site.Fetch(saved.Groups(2).Value)
        ' The stored bytes must differ from the upload while the dimensions stay 300 x 200.
        Assert.NotEqual(_site.Image, stored)
        Assert.Equal(ImageSize(_site.Image), ImageSize(stored))
        ' 120 x 80 keeps the 3:2 shape of the 300 x 200 source.
        Assert.Equal((120, 80), ImageSize(thumb))
    End Sub

    <Fact>
    Public Sub Local_AnswersPlainUrlOfUnchangedFileInLocalFolder()
        Dim answer As String = _site.Upload("action=local&type=local&style=standard", "image.png", _site.Image)

        ' The local action answers with a bare URL, not a script.
        Assert.Matches("^/platform/apps/editor/uploadfile/\d{6}/local/\d+\.png$", answer)
        Assert.Equal(_site.Image, _site.Fetch(answer))
    End Sub

    <Fact>
    Public Sub Save_KeepsTheImageWhenTheStylesObjectMakesNoThumbnail()
        ' Object 2 is a COM component, which Mono lacks.
        _site.WithStyle("object2", New Dictionary(Of Integer, String) From {{38, "2"}, {69, "2"}},
            Sub()
                Dim answer As String = _site.Upload("action=save&type=image&style=object2", "image.png", _site.Image)
                ' An empty second argument means no thumbnail URL, and the stored file must equal
                ' the upload byte for byte.
                Assert.Contains("','')", answer)
                Assert.Equal(_site.Image, _site.Fetch(SiteFixture.SavedUrl(answer)))
            End Sub)
    End Sub

    <Theory>
    <InlineData("standard", "tool.exe", 10, "ext")>
    <InlineData("nosuch", "image.png", 10, "style")>
    <InlineData("standard", "image.png", 2049 * 1024, "size")>
    Public Sub Save_RejectsWhatTheStyleDoesNotAllow(ByVal style As String, ByVal fileName As String, ByVal size As Integer, ByVal reason As String)
        ' New Byte(size - 1) gives exactly size zero bytes; the last case is 2049 * 1024 = 2098176
        ' bytes.
        Dim answer As String = _site.Upload("action=save&type=image&style=" & style, fileName, New Byte(size - 1) {})

        Assert.Contains("parent.UploadError('" & reason & "')", answer)
    End Sub

    ''' <summary>Width and height from a PNG's header.</summary>
    Public Shared Function ImageSize(ByVal png As Byte()) As (Integer, Integer)
        ' A PNG starts with an 8-byte signature and then the IHDR chunk's length and type, so
        ' width sits at offset 16 and height at 20. Both are big-endian, hence NetworkToHostOrder.
        Return (IPAddress.NetworkToHostOrder(BitConverter.ToInt32(png, 16)), IPAddress.NetworkToHostOrder(BitConverter.ToInt32(png, 20)))
    End Function
End Class
