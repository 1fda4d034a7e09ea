<Collection("site")>
Public Class JobTests
    ''' <summary>
    ''' The later block posts append blockfile and blockflag to this query.
    ''' </summary>
    Private Const Mfu As String = "action=mfu&type=file&style=standard"
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub Remote_StoresEachForeignImageOnceAndLeavesTheSitesOwnAndTheFailedOnes()
        ' This counts only the answers that carried the image. The listener's task increments it,
        ' so Interlocked is used.
        Dim served As Integer = 0
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.2:80/")
        listener.Start()
        ' The loop has no exit of its own. GetContext throws once the Finally closes the listener,
        ' and that ends the task.
        Dim server As Task = Task.Run(
            Sub()
                Do
                    Dim context As HttpListenerContext = listener.GetContext()
                    ' This image fails with a 404, so its tag must stay as written, and it is not
                    ' counted in served.
                    If context.Request.Url.AbsolutePath = "/missing.png" Then
                        context.Response.StatusCode = 404
                    Else
                        Threading.Interlocked.Increment(served)
                        context.Response.OutputStream.Write(_site.Image, 0, _site.Image.Length)
                    End If
                    context.Response.Close()
                Loop
            End Sub)
        Try
            ' There are five tags: a failing image, the same foreign image twice, one on the
            ' site's own host, and a name with an apostrophe.
            Dim html As String = "<img src=""http://127.0.0.2/missing.png""><img src=""http://127.0.0.2/a.png""><img src=""http://127.0.0.2/a.png""><img src=""http://127.0.0.1/b.png""><img src=""http://127.0.0.2/it's.png"">"
            Dim form As New FormUrlEncodedContent({New KeyValuePair(Of String, String)("eWebEditor_UploadText", html)})
            Dim answer As String = _site.Client.PostAsync(SiteFixture.AppPath & "/aspx/upload.aspx?action=remote&type=remote&style=standard", form).Result.Content.ReadAsStringAsync().Result

            ' The rewritten HTML comes back HTML-encoded in the value of the UploadText input, so
            ' it is decoded before it is matched.
            Dim text As String = WebUtility.HtmlDecode(Regex.Match(answer, "id=UploadText value=""([^""]*)""").Groups(1).Value)
            Dim stored As MatchCollection = Regex.Matches(text, "src=""(/platform/apps/editor/uploadfile/\d{6}/remote/\d+\.png)""")
            ' Three tags are expected: the two a.png tags and it's.png. The missing image and the
            ' site's own image are not stored.
            Assert.Equal(3, stored.Count)
            ' Both a.png tags must point at one stored file. With served equal to 2, this shows
            ' that a.png was downloaded only once, next to it's.png.
            Assert.Equal(stored(0).Value, stored(1).Value)
            Assert.Contains("<img src=""http://127.0.0.1/b.png"">", text)
            Assert.StartsWith("<img src=""http://127.0.0.2/missing.png"">", text)
            Assert.Equal(2, served)
            ' The stored names are joined with "|", each once, and the apostrophe is escaped for
            ' the JavaScript string.
            Assert.Contains("parent.addUploadFile('a.png|it\'s.png', ", answer)
            Assert.Equal((300, 200), SaveTests.ImageSize(_site.Fetch(stored(0).Groups(1).Value)))
        Finally
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Mfu_AssemblesTheBlocksIntoTheFileSent()
        ' The text "0,1,...,2999" has 10890 digits and 2999 commas, 13889 bytes in all.
        ' Chunk(5000) cuts it into blocks of 5000, 5000 and 3889.
        Dim data As Byte() = Encoding.ASCII.GetBytes(String.Join(",", Enumerable.Range(0, 3000)))
        Dim blocks As Byte()() = data.Chunk(5000).ToArray()

        ' The first block has no blockfile, and the answer is the numeric name that the following
        ' blocks must send.
        Dim name As String = _site.Upload(Mfu, "blocks.zip", blocks(0))
        Assert.Matches("^\d+$", name)
        _site.Upload(Mfu & "&blockfile=" & name, "blocks.zip", blocks(1))
        Dim answer As String = _site.Upload(Mfu & "&blockfile=" & name & "&blockflag=end", "blocks.zip", blocks(2))
        ' The answer is the URL followed by "::" with nothing after it, which is why
        ' Split("::")(0) gives the URL.
        Assert.Matches("^/platform/apps/editor/uploadfile/\d{6}/file/" & name & "\.zip::$", answer)
        Assert.Equal(data, _site.Fetch(answer.Split("::")(0)))

        ' A single post with blockflag=end and no blockfile must store the whole file at once.
        Dim whole As String = _site.Upload(Mfu & "&blockflag=end", "whole.zip", data)
        Assert.Equal(data, _site.Fetch(whole.Split("::")(0)))
    End Sub

    <Fact>
    Public Sub Mfu_CancelRemovesTheUnfinishedFileAndBadBlockNamesAreRefused()
        ' One block without an end leaves the part file name.zip.tmp1 somewhere under uploadfile.
        ' Assert.Single also fails if there are two.
        Dim name As String = _site.Upload(Mfu, "cancel.zip", New Byte(99) {})
        Dim part As String = Assert.Single(Directory.GetFiles(Path.Combine(_site.Root, "src", "uploadfile"), name & ".zip.tmp1", SearchOption.AllDirectories))

        ' Cancel names the file with its extension, unlike the block posts, which send the bare
        ' number.
        Assert.Equal("ok", _site.Upload(Mfu & "&blockflag=cancel&blockfile=" & name & ".zip", "cancel.zip", New Byte(0) {}))
        Assert.False(File.Exists(part))
        ' A blockfile that holds a slash gets the blockfile error script instead of being taken as
        ' a path.
        Assert.Equal("<script language=javascript>blockfile</script>", _site.Upload(Mfu & "&blockfile=a/b", "cancel.zip", New Byte(9) {}))
    End Sub
End Class
