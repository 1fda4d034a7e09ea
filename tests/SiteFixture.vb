''' <summary>
''' Starts the site with the README's start command on a free loopback port, and posts to it as the
''' editor does.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Every URL the site answers with starts with this virtual path.
    ''' </summary>
    Public Const AppPath As String = "/platform/apps/editor"
    Public ReadOnly Root As String
    Public ReadOnly Client As HttpClient
    ''' <summary>A 300 x 200 PNG.</summary>
    Public ReadOnly Image As Byte()
    Private ReadOnly _site As Process

    Public Sub New()
        Root = AppContext.BaseDirectory
        ' This walks up from the test binaries to the folder that holds start.sh. TrimEnd makes
        ' "/x/bin/" step to "/x" rather than "/x/bin".
        Do Until File.Exists(Path.Combine(Root, "start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Image = File.ReadAllBytes(Path.Combine(Root, "tests", "data", "image.png"))
        ' Port 0 lets the system pick a free port. The listener is stopped again so the site can
        ' bind that port.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        _site = Process.Start(New ProcessStartInfo("bash", "start.sh " & port) With {.WorkingDirectory = Root})
        Client = New HttpClient() With {.BaseAddress = New Uri("http://127.0.0.1:" & port), .Timeout = TimeSpan.FromMinutes(2)}
        Dim deadline As Date = Now.AddMinutes(2)
        Do
            Try
                ' The page is polled until it answers with success. Refused connections surface
                ' from Result as AggregateException and are ignored.
                If Client.GetAsync(AppPath & "/aspx/upload.aspx").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
            ' The fixture fails if the process exits or two minutes pass without a successful
            ' answer.
            If _site.HasExited OrElse Now > deadline Then Throw New TimeoutException("the site did not start")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    ''' <summary>Posts a file as the multipart field uploadfile to upload.aspx?query.</summary>
    Public Function Upload(ByVal query As String, ByVal fileName As String, ByVal data As Byte()) As String
        Dim form As New MultipartFormDataContent()
        ' The site reads the file from the multipart field named uploadfile.
        form.Add(New ByteArrayContent(data), "uploadfile", fileName)
        Return Client.PostAsync(AppPath & "/aspx/upload.aspx?" & query, form).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The URL in the answer's parent.UploadSaved call.</summary>
    Public Shared Function SavedUrl(ByVal answer As String) As String
        Dim saved As Match = Regex.Match(answer, "parent\.UploadSaved\('([^']+)'")
        Assert.True(saved.Success, answer)
        Return saved.Groups(1).Value
    End Function

    Public Function Fetch(ByVal url As String) As Byte()
        Return Client.GetByteArrayAsync(url).Result
    End Function

    ''' <summary>The physical path of a URL under the application.</summary>
    Public Function LocalPath(ByVal url As String) As String
        ' This strips AppPath and its slash, so "/platform/apps/editor/uploadfile/a.png" maps to
        ' Root/src/uploadfile/a.png. The URL must start with AppPath.
        Return Path.Combine(Root, "src", url.Substring(AppPath.Length + 1))
    End Function

    ''' <summary>Runs a step while config.aspx also holds the style name: the standard style with the given items changed.</summary>
    Public Sub WithStyle(ByVal name As String, ByVal items As Dictionary(Of Integer, String), ByVal [step] As Action)
        Dim config As String = Path.Combine(Root, "src", "aspx", "config.aspx")
        Dim given As String = File.ReadAllText(config)
        ' The commented standard style line in config.aspx is split on "|||", and item 0 is the
        ' style's name.
        Dim item As String() = Regex.Match(given, "'Style = ""(standard\|\|\|.*)""").Groups(1).Value.Split("|||")
        item(0) = name
        For Each change As KeyValuePair(Of Integer, String) In items
            item(change.Key) = change.Value
        Next
        File.WriteAllText(config, given.Replace("*/ %>", "'Style = """ & String.Join("|||", item) & """" & vbLf & "*/ %>"))
        Try
            [step]()
        Finally
            File.WriteAllText(config, given)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, which takes in what bash started as well as
        ' bash.
        _site.Kill(True)
        _site.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit creates one SiteFixture for every class marked Collection("site") and runs those classes
''' one after another. This matters because tests rewrite config.aspx and App_Data files that the
''' others read.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
