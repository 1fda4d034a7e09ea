''' <summary>
''' Tests where uploads land and how they are named: the cusdir subfolder, the order of the month
''' and type folders that a style sets, numbering or renaming when a name repeats, the space limit,
''' and session parameters that the sapi style takes from sparams only when their signature matches.
''' Signed builds sparams the way the site checks them.
''' </summary>
<Collection("site")>
Public Class RuleTests
    Private Const SignedStyle As String = "action=save&type=image&style=sapi&sparams="
    Private ReadOnly _site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        _site = site
    End Sub

    <Fact>
    Public Sub Folders_FollowTheCusdirAndTheStylesOrder()
        ' This is the six-digit month folder that saved URLs contain.
        Dim month As String = Now.ToString("yyyyMM")
        Dim local As String = "action=local&type=local&style="

        ' A valid cusdir is inserted between uploadfile and the month folder.
        Assert.StartsWith(SiteFixture.AppPath & "/uploadfile/a/b/" & month & "/local/", _site.Upload(local & "standard&cusdir=a/b", "image.png", _site.Image))
        ' A parent step, a leading slash and an empty segment are each refused. The upload still
        ' succeeds, just without the cusdir.
        For Each refused As String In {"../a", "/a", "a//b"}
            Assert.StartsWith(SiteFixture.AppPath & "/uploadfile/" & month & "/local/", _site.Upload(local & "standard&cusdir=" & refused, "image.png", _site.Image))
        Next
        ' The original style puts the type folder before the month folder.
        Assert.StartsWith(SiteFixture.AppPath & "/uploadfile/local/" & month & "/", _site.Upload(local & "original", "image.png", _site.Image))
    End Sub

    <Fact>
    Public Sub Names_KeepTheOriginalAndNumberOrRenameTheSameName()
        ' A fresh name keeps files from earlier runs from shifting the numbering.
        Dim name As String = "n" & Guid.NewGuid().ToString("N")
        ' The same name is saved three times with the original style, which keeps the name and
        ' appends _1 and _2.
        Dim urls As String() = Enumerable.Range(0, 3).Select(Function(i) SiteFixture.SavedUrl(_site.Upload("action=save&type=file&style=original", name & ".txt", {1, 2, 3}))).ToArray()

        Assert.EndsWith("/" & name & ".txt", urls(0))
        Assert.EndsWith("/" & name & "_1.txt", urls(1))
        Assert.EndsWith("/" & name & "_2.txt", urls(2))

        ' Items 68 and 87 of the standard style string are changed. Under this style the first
        ' save keeps the name and the second gets digits only.
        _site.WithStyle("samename", New Dictionary(Of Integer, String) From {{68, "1"}, {87, ""}},
            Sub()
                Dim save As Func(Of String) = Function() SiteFixture.SavedUrl(_site.Upload("action=save&type=file&style=samename", name & ".txt", {1, 2, 3}))
                Assert.EndsWith("/" & name & ".txt", save())
                Assert.Matches("/\d+\.txt$", save())
            End Sub)
    End Sub

    <Fact>
    Public Sub Space_AFullUploadFolderTakesNothingMore()
        Dim folder As String = Path.Combine(_site.Root, "src", "uploadfile")
        Dim before As Integer = Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Length

        ' The third field set to 0 must give the space error. The unchanged file count shows that
        ' nothing was written.
        Assert.Contains("parent.UploadError('space')", _site.Upload(SignedStyle & Signed("||0||||||"), "image.png", _site.Image))
        Assert.Equal(before, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub SessionParameters_CountOnlyWhenSigned()
        ' Going by the assertions, the first field lowers the size limit, and the seventh sets the
        ' folder under uploadfile.
        Assert.Contains("parent.UploadError('size')", _site.Upload(SignedStyle & Signed("1||||||||"), "image.png", _site.Image))
        Assert.Contains("/uploadfile/sa/dir/", SiteFixture.SavedUrl(_site.Upload(SignedStyle & Signed("||||||sa/dir||"), "image.png", _site.Image)))

        ' The same fields signed with another key must be ignored. SavedUrl also asserts success,
        ' so the size limit of 1 was not applied either.
        Dim forged As String = _site.Upload(SignedStyle & Signed("1||||||sa/dir||", "another-key"), "image.png", _site.Image)
        Assert.DoesNotContain("/sa/dir/", SiteFixture.SavedUrl(forged))

        ' Going by the assertions, the fifth field set to 2 makes the answer a full URL, expected
        ' with "HTTP" in capitals.
        Dim full As String = SiteFixture.SavedUrl(_site.Upload(SignedStyle & Signed("||||2||||"), "image.png", _site.Image))
        Assert.StartsWith("HTTP://" & _site.Client.BaseAddress.Authority & SiteFixture.AppPath & "/uploadfile/", full)
        Assert.Equal((300, 200), SaveTests.ImageSize(_site.Fetch(full)))
    End Sub

    ''' <summary>sparams for the sapi style: GetMD5(key &amp; params, 16) &amp; "|" &amp; params.</summary>
    Private Shared Function Signed(ByVal params As String, Optional ByVal key As String = "sapi-signing-key") As String
        ' The 32 lowercase hex digits of the MD5 are cut to the middle 16, from offset 8. The
        ' result is escaped because the value holds "|" and may hold "/".
        Dim hash As String = Convert.ToHexStringLower(Security.Cryptography.MD5.HashData(Encoding.UTF8.GetBytes(key & params)))
        Return Uri.EscapeDataString(hash.Substring(8, 16) & "|" & params)
    End Function
End Class
