Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web

Partial Public Class upload_aspx
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Upper-cased, trimmed "action" query value. Page_Load dispatches on it, and OutScript,
    ''' OutErr, GetRndFileName, MFU_GetSavePath, MFU_DoUploadAfter and the watermark switch in
    ''' InitUpload all branch on it, so it is set before InitUpload runs.
    ''' </summary>
    Private sAction As String
    ''' <summary>
    ''' Upper-cased "type" query value. InitUpload uses it to pick the allowed extensions, size
    ''' limit and type subfolder, and GetRndFileName keeps original names under file-name mode "2"
    ''' only when it equals "FILE".
    ''' </summary>
    Private sType As String
    Private sStyleName As String
    ''' <summary>
    ''' Raw "cusdir" query value. InitUpload clears it unless style item 61 is "1", or replaces it
    ''' with the session-supplied folder in mode "2". It is then rejected or normalized to forward
    ''' slashes with a trailing "/" before DoCreateNewDir creates each segment.
    ''' </summary>
    Private sCusDir As String
    ''' <summary>
    ''' The "syflag" query value resolves a watermark flag configured as 2 into 1 when it is "1",
    ''' and into 0 for anything else.
    ''' </summary>
    Private sParamSYFlag As String
    ''' <summary>
    ''' Digits appended to generated random file names. InitUpload empties it when IsInt rejects it.
    ''' </summary>
    Private sParamRnd As String

    ''' <summary>
    ''' Pipe-separated list of allowed extensions, for example "jpg|gif". It is also spliced into
    ''' the remote-URL regex as an alternation.
    ''' </summary>
    Private sAllowExt As String
    ''' <summary>
    ''' Size limit in kilobytes; every check multiplies it by 1024, so 500 allows up to 512000
    ''' bytes.
    ''' </summary>
    Private nAllowSize As Long
    ''' <summary>
    ''' Physical upload directory, kept ending in a directory separator so that file names can be
    ''' appended directly. CreateFolder extends it one segment at a time.
    ''' </summary>
    Private sUploadDir As String
    ''' <summary>
    ''' Selects the receiver used by DoSave, DoLocal and DoMFU. 1, 2 and 3 pick COM upload
    ''' components; any other value reads ASP.NET's Request.Files.
    ''' </summary>
    Private nUploadObject As Integer
    Private sAutoDir As String
    ''' <summary>
    ''' Base-URL mode from style item 19. "0" and "3" use a configured content path, "1" a
    ''' root-relative path and "2" a path with scheme and host. Mode "3" also takes the upload
    ''' directory as a physical path without Server.MapPath.
    ''' </summary>
    Private sBaseUrl As String

    ''' <summary>
    ''' URL prefix reported to the browser. CreateFolder grows it in step with sUploadDir.
    ''' sSetContentPath keeps the value from before folders were appended, and ReplaceRemoteUrl
    ''' reads the own domain from it in base mode "3".
    ''' </summary>
    Private sContentPath As String
    Private sSetContentPath As String

    '文件上传
    Private sFileExt As String
    ''' <summary>
    ''' Per-upload names filled by the receivers. During remote grabbing, ReplaceRemoteUrl joins
    ''' several values with "|" in the same order across all three fields.
    ''' </summary>
    Private sOriginalFileName As String
    Private sSaveFileName As String
    Private sPathFileName As String
    ''' <summary>
    ''' Count of remote files saved so far in ReplaceRemoteUrl; it decides when a "|" separator is
    ''' needed.
    ''' </summary>
    Private nFileNum As Integer

    '缩略图
    Private nSLTFlag As Integer
    ''' <summary>
    ''' Thumbnail settings. Mode 0 keeps both images and reports both, mode 1 keeps both but passes
    ''' an empty small path to UploadSaved, and mode 2 deletes the original and keeps only the
    ''' watermarked thumbnail. The check flag picks width (0), height (1) or the longer side (2).
    ''' The min size is the threshold to exceed, and the ok size is the target length.
    ''' </summary>
    Private nSLTMode As Integer
    Private nSLTCheckFlag As Integer
    Private nSLTMinSize As Integer
    Private nSLTOkSize As Integer

    '水印方式
    Private nSYWZFlag As Integer
    '文字的方式
    Private sSYText As String
    ''' <summary>
    ''' Colors are hex digits without a prefix. The GDI+ path prepends "#" for
    ''' ColorTranslator.FromHtml, and the COM path parses them with "&amp;H".
    ''' </summary>
    Private sSYFontColor As String
    Private nSYFontSize As Integer
    Private sSYFontName As String
    '图片的方式
    Private sSYPicPath As String
    ''' <summary>
    ''' Imaging engine: 0 uses System.Drawing; 1 and 2 use a COM image component, where 2 draws the
    ''' overlay through its PNG call. sSLTSYExt is the pipe list of extensions that may be
    ''' thumbnailed or watermarked.
    ''' </summary>
    Private nSLTSYObject As Integer
    Private sSLTSYExt As String

    '文字水印的通用参数
    Private nSYWZMinWidth As Integer
    ''' <summary>
    ''' The shadow offset both shifts the shadow copy of the text and is added to the text box size
    ''' when the watermark position is computed.
    ''' </summary>
    Private sSYShadowColor As String
    Private nSYShadowOffset As Integer

    Private nSYWZMinHeight As Integer
    ''' <summary>
    ''' Position codes 1 to 9 form a 3x3 grid decoded by getSYPosX and getSYPosY; the paddings keep
    ''' the mark away from the chosen edge.
    ''' </summary>
    Private nSYWZPosition As Integer
    Private nSYWZTextWidth As Integer
    Private nSYWZTextHeight As Integer
    Private nSYWZPaddingH As Integer
    Private nSYWZPaddingV As Integer

    '透明水印的参数
    Private nSYTPFlag As Integer
    Private nSYTPMinWidth As Integer
    Private nSYTPMinHeight As Integer
    Private nSYTPPosition As Integer
    Private nSYTPPaddingH As Integer
    Private nSYTPPaddingV As Integer
    Private nSYTPImageWidth As Integer
    Private nSYTPImageHeight As Integer
    ''' <summary>
    ''' Alpha multiplier placed in the color matrix; 0.5 halves every overlay pixel's alpha in the
    ''' GDI+ path.
    ''' </summary>
    Private nSYTPOpacity As Single

    ''' <summary>
    ''' Quota in megabytes, and an optional folder to measure instead of the upload directory; an
    ''' empty quota disables CheckSpaceSize.
    ''' </summary>
    Private sSpaceSize As String
    Private sSpacePath As String

    '拖拉上传
    Private sMFUMode As String
    ''' <summary>
    ''' Chunked-upload parameters. The block file is the saved name without its extension, returned
    ''' by the first chunk. The flag is "cancel" or "end", or anything else for a middle chunk.
    ''' </summary>
    Private sParamBlockFile As String
    Private sParamBlockFlag As String

    '文件路径格式
    Private sFileNameMode As String
    ''' <summary>
    ''' File-name mode from style item 68, plus a clash template that may contain {time}, {sn} and
    ''' {name} placeholders, used by GetRndFileName.
    ''' </summary>
    Private sFileNameSameFix As String
    '自动目录
    Private sAutoDirOrderFlag As String
    ''' <summary>
    ''' "0" creates the type folder before the date folders, "1" the reverse; any other value
    ''' creates neither.
    ''' </summary>
    Private sAutoTypeDir As String
    '水印验证
    Private sSYValidNormal As String
    ''' <summary>
    ''' Per-action watermark switches. InitUpload zeroes both watermark flags when the one for the
    ''' current action is not "1".
    ''' </summary>
    Private sSYValidLocal As String
    Private sSYValidRemote As String



#Region "Session接管文件服务器"
#Region "全局设置变量"
    ''' <summary>
    ''' Created lazily by SaveToFileService and reused for the rest of the request. A value of 1 in
    ''' f_UploadToFileService, from style item 120, moves storage to the file service.
    ''' </summary>
    Dim f_FileService As FileService = Nothing
    Dim f_UploadToFileService As Integer = 0
#End Region
#End Region

    Dim f_Preference As Preference


    ''' <summary>
    ''' The order matters. InitUpload loads the style and resolves paths and limits, then
    ''' DoCreateNewDir builds the target folders and checks the quota, and only then is the action
    ''' run. An unrecognized action produces no output.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        sAction = UCase(Trim(Request.QueryString("action")))

        If InitUpload() = False Then
            Exit Sub
        End If

        If DoCreateNewDir() = False Then
            Exit Sub
        End If

        Select Case sAction
            Case "LOCAL"
                DoLocal()
            Case "REMOTE"
                DoRemote()
            Case "SAVE"
                DoSave()
            Case "MFU"
                DoMFU()
        End Select

    End Sub

    Public Function GeteWebEditorPreference(ByVal sectionID As String) As Object
        ' A fresh Preference is built per call. InitUpload treats a Nothing result as "no
        ' preferences" and falls back to the limits in the style row.
        f_Preference = New Preference()
        Dim refValue = 0
        GeteWebEditorPreference = f_Preference.GeteWebEditorPreference(sectionID, refValue)
    End Function

    '以下为普通上传方式的实现代码。
    Private Sub DoSave()
        ' Normal form upload. It receives the file, optionally makes a thumbnail and watermarks,
        ' optionally hands files to the file service, and ends with a script that calls
        ' parent.EWIN.addUploadFile and parent.UploadSaved.
        Dim sLSResult As Boolean
        Dim sAfterSLTFileName As String
        Dim sSmallImagePath As String
        Dim sSmallImageScript As String
        Dim nResult As Integer

        ' The page shell is written before receiving, so any error script emitted by OutScript
        ' lands inside an HTML body.
        Response.Write("<html><head><title>eWebEditor</title><meta http-equiv='Content-Type' content='text/html; charset=utf-8'></head><body>")

        ' Each receiver writes its own error script and ends the response before returning False;
        ' on success it leaves sSaveFileName and sOriginalFileName set.
        Select Case nUploadObject
            Case 1
                sLSResult = DoUpload_ASPUpload()
            Case 2
                sLSResult = DoUpload_SAFileUp()
            Case 3
                sLSResult = DoUpload_LyfUpload()
            Case Else
                sLSResult = DoUpload_ASPDotNet()
        End Select

        If sLSResult = False Then
            Exit Sub
        End If

        ' Escaped once here because the name is embedded in single-quoted JavaScript literals
        ' below.
        sOriginalFileName = inJS(sOriginalFileName)

        ' Derived thumbnail name, for example "photo.jpg" becomes "photo_s.jpg", in the same
        ' folder.
        sAfterSLTFileName = getSmallImageFile(sSaveFileName)

        sSmallImagePath = ""
        sSmallImageScript = ""

        ' makeImageSLT returns False when thumbnails are off, the extension is not listed, the
        ' image does not exceed the minimum, or an error occurred; then only the main file is
        ' watermarked.
        If makeImageSLT(sUploadDir, sSaveFileName, sAfterSLTFileName) = True Then
            Select Case nSLTMode
                Case 0
                    makeImageSY(sUploadDir, sAfterSLTFileName)
                    makeImageSY(sUploadDir, sSaveFileName)
                    sSmallImagePath = sContentPath & sAfterSLTFileName
                    sSmallImageScript = "try{obj.addUploadFile('" & sOriginalFileName & "', '" & sSmallImagePath & "');} catch(e){} "
                Case 1
                    makeImageSY(sUploadDir, sAfterSLTFileName)
                    makeImageSY(sUploadDir, sSaveFileName)
                    sSmallImagePath = sContentPath & sAfterSLTFileName
                    sSmallImageScript = "try{obj.addUploadFile('" & sOriginalFileName & "', '" & sSmallImagePath & "');} catch(e){} "
                    sSmallImagePath = ""
                Case 2  '只保存有水印的小图
                    makeImageSY(sUploadDir, sAfterSLTFileName)
                    ' Mode 2 deletes the original, so every later step reports the thumbnail as
                    ' the uploaded file.
                    DelFile(sUploadDir & sSaveFileName)
                    sSaveFileName = sAfterSLTFileName
            End Select
        Else
            sAfterSLTFileName = ""
            makeImageSY(sUploadDir, sSaveFileName)
        End If

        '如果使用sessionstorage服务器的话
        sPathFileName = sContentPath & sSaveFileName
        ' With the file service, each file is pushed from the local upload folder and its returned
        ' URL replaces the local path. A Nothing result reports the error code through OutErr. The
        ' thumbnail is sent only when its path is still set, which excludes mode 1.
        If f_UploadToFileService = 1 Then
            nResult = 0
            sPathFileName = SaveToFileService(sSaveFileName, nResult)
            If sPathFileName Is Nothing Then
                OutErr(nResult)
                Exit Sub
            End If
            If sSmallImagePath <> "" Then
                sSmallImagePath = SaveToFileService(sAfterSLTFileName, nResult)
                If sSmallImagePath Is Nothing Then
                    OutErr(nResult)
                    Exit Sub
                End If
                sSmallImageScript = "try{obj.addUploadFile('" & sOriginalFileName & "', '" & sSmallImagePath & "');} catch(e){} "
            End If
        End If
        ' addUploadFile is wrapped in try/catch so that a missing editor object does not stop
        ' UploadSaved from running.
        OutScript("var obj=parent.EWIN;try{obj.addUploadFile('" & sOriginalFileName & "', '" & sPathFileName & "');} catch(e){} " & sSmallImageScript & "parent.UploadSaved('" & sPathFileName & "','" & sSmallImagePath & "');")

    End Sub

    Private Sub DoLocal()
        ' Local upload: no thumbnail. The response body is the bare saved path, and OutScript
        ' writes no markup for this action, so errors yield an empty body.
        Dim sLSResult As Boolean
        Dim nResult As Integer

        Select Case nUploadObject
            Case 1
                sLSResult = DoUpload_ASPUpload()
            Case 2
                sLSResult = DoUpload_SAFileUp()
            Case 3
                sLSResult = DoUpload_LyfUpload()
            Case Else
                sLSResult = DoUpload_ASPDotNet()
        End Select


        If sLSResult = False Then
            Exit Sub
        End If

        makeImageSY(sUploadDir, sSaveFileName)

        sPathFileName = sContentPath & sSaveFileName

        '如果用sessionstorage上传的话
        If f_UploadToFileService = 1 Then
            nResult = 0
            sPathFileName = SaveToFileService(sSaveFileName, nResult)
            If sPathFileName Is Nothing Then
                OutErr(nResult)
                Exit Sub
            End If
        End If

        Response.Write(sPathFileName)

    End Sub

    ''' <summary>
    ''' Chunked upload. Trace for "name.jpg" in three chunks: the first is stored as "name.jpg.tmp1"
    ''' and the response is "name". Later chunks send blockfile "name", are written as ".tmp2" and
    ''' appended to ".tmp1". The chunk flagged "end" renames ".tmp1" to "name.jpg", and the response
    ''' is "path::smallpath".
    ''' </summary>
    Private Sub DoMFU()
        Dim sAfterSLTFileName
        Dim sSmallImagePath
        Dim nVFlag As Boolean
        Dim nResult As Integer


        '分块上传开始
        If sParamBlockFlag = "cancel" Then
            If sParamBlockFile <> "" Then
                DelFile(sUploadDir & sParamBlockFile & ".tmp1")
            End If
            Response.Write("ok")
            Response.End()
            Exit Sub
        End If

        Select Case nUploadObject
            Case 1
                nVFlag = DoUpload_ASPUpload()
            Case 2
                nVFlag = DoUpload_SAFileUp()
            Case 3
                nVFlag = DoUpload_LyfUpload()
            Case Else
                nVFlag = DoUpload_ASPDotNet()
        End Select

        If nVFlag = False Then
            Exit Sub
        End If


        '分块上传结束
        If sParamBlockFlag = "end" Then
            ' Post-processing runs only after the final chunk, once the merged file exists under
            ' its real name.
            sAfterSLTFileName = getSmallImageFile(sSaveFileName)
            sSmallImagePath = ""
            If makeImageSLT(sUploadDir, sSaveFileName, sAfterSLTFileName) = True Then
                Select Case nSLTMode
                    Case 0
                        makeImageSY(sUploadDir, sAfterSLTFileName)
                        makeImageSY(sUploadDir, sSaveFileName)
                        sSmallImagePath = sContentPath & sAfterSLTFileName
                    Case 1
                        makeImageSY(sUploadDir, sAfterSLTFileName)
                        makeImageSY(sUploadDir, sSaveFileName)
                        sSmallImagePath = ""
                    Case 2  '只保存有水印的小图
                        makeImageSY(sUploadDir, sAfterSLTFileName)
                        DelFile(sUploadDir & sSaveFileName)
                        sSaveFileName = sAfterSLTFileName
                End Select
            Else
                makeImageSY(sUploadDir, sSaveFileName)
            End If


            sPathFileName = sContentPath & sSaveFileName

            '如果使用sessionstorage服务器的话
            If f_UploadToFileService = 1 Then
                nResult = 0
                sPathFileName = SaveToFileService(sSaveFileName, nResult)
                If sPathFileName Is Nothing Then
                    OutErr(nResult)
                    Exit Sub
                End If
                If sSmallImagePath <> "" Then
                    sSmallImagePath = SaveToFileService(sAfterSLTFileName, nResult)
                    If sSmallImagePath Is Nothing Then
                        OutErr(nResult)
                        Exit Sub
                    End If
                End If
            End If
            Response.Write(sPathFileName & "::" & sSmallImagePath)
        Else
            Dim n
            n = InStrRev(sSaveFileName, ".")
            ' Intermediate chunks return the saved name without its extension; the client sends it
            ' back as blockfile. GetRndFileName always adds ".ext", so a dot is present.
            Response.Write(Left(sSaveFileName, n - 1))
        End If

    End Sub

    '图片的水印
    Private Sub makeImageSY(ByVal s_Path As String, ByVal s_File As String)
        ' Overwrites the image in place with a text watermark (shadow first, then text) and/or a
        ' translucent picture watermark. Errors are swallowed by On Error Resume Next, so a failed
        ' watermark leaves the file as it was.
        Dim sMaxWidth, sMaxHeight
        Dim sx, sy
        Dim Jpeg2

        ' Nothing to do when both watermark kinds are off, including when InitUpload zeroed them
        ' for this action.
        If nSYWZFlag = 0 And nSYTPFlag = 0 Then
            Exit Sub
        End If

        If isValidSLTSYExt(s_File) = False Then
            Exit Sub
        End If

        On Error Resume Next
        Select Case nSLTSYObject
            Case 0 'asp.net
                Dim Img = Image.FromFile(s_Path & s_File)
                Dim oFormat As ImageFormat = Img.RawFormat
                sMaxWidth = Img.Width
                sMaxHeight = Img.Height

                ' Drawing onto a separate 32bpp bitmap lets the source Image be disposed before
                ' saving. Image.FromFile keeps the file open, so the same path could not otherwise
                ' be overwritten.
                Dim Map As New Bitmap(Img.Width, Img.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Dim g As Graphics = Graphics.FromImage(Map)

                g.DrawImage(Img, 0, 0, Img.Width, Img.Height)

                If nSYWZFlag = 1 Then
                    Dim f As Font
                    Dim ss As Brush

                    ' Returning here also skips the picture watermark and leaves the file
                    ' untouched.
                    If sMaxWidth < nSYWZMinWidth Or sMaxHeight < nSYWZMinHeight Then
                        g.Dispose()
                        Img.Dispose()
                        Map.Dispose()
                        Exit Sub
                    End If

                    ' The text box is widened by the shadow offset. For position 9 on an 800-wide
                    ' image with text width 100, offset 2 and padding 10: x = 800 - 10 - 102 =
                    ' 688.
                    sx = getSYPosX(nSYWZPosition, sMaxWidth, (nSYWZTextWidth + nSYShadowOffset), nSYWZPaddingH)
                    sy = getSYPosY(nSYWZPosition, sMaxHeight, (nSYWZTextHeight + nSYShadowOffset), nSYWZPaddingV)
                    f = New Font(sSYFontName, nSYFontSize, GraphicsUnit.Pixel)
                    ss = New SolidBrush(ColorTranslator.FromHtml("#" & sSYShadowColor))
                    g.DrawString(sSYText, f, ss, (sx + nSYShadowOffset), (sy + nSYShadowOffset))
                    ss = New SolidBrush(ColorTranslator.FromHtml("#" & sSYFontColor))
                    g.DrawString(sSYText, f, ss, sx, sy)
                End If

                If nSYTPFlag = 1 Then
                    '透明水印
                    If sMaxWidth < nSYTPMinWidth Or sMaxHeight < nSYTPMinHeight Then
                        g.Dispose()
                        Img.Dispose()
                        Map.Dispose()
                        Exit Sub
                    End If
                    sx = getSYPosX(nSYTPPosition, sMaxWidth, nSYTPImageWidth, nSYTPPaddingH)
                    sy = getSYPosY(nSYTPPosition, sMaxHeight, nSYTPImageHeight, nSYTPPaddingV)

                    ' Identity color matrix except the alpha row, which scales each overlay
                    ' pixel's alpha by the configured opacity.
                    Dim colorItems(4)() As Single
                    colorItems(0) = New Single() {1, 0, 0, 0, 0}
                    colorItems(1) = New Single() {0, 1, 0, 0, 0}
                    colorItems(2) = New Single() {0, 0, 1, 0, 0}
                    colorItems(3) = New Single() {0, 0, 0, nSYTPOpacity, 0}
                    colorItems(4) = New Single() {0, 0, 0, 0, 1}
                    Dim cm As ColorMatrix = New ColorMatrix(colorItems)

                    Dim iAtt As ImageAttributes = New ImageAttributes()
                    iAtt.SetColorMatrix(cm, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                    Dim pImage As Image = Image.FromFile(Server.MapPath(sSYPicPath))
                    g.DrawImage(pImage, New Rectangle(sx, sy, pImage.Width, pImage.Height), 0, 0, pImage.Width, pImage.Height, GraphicsUnit.Pixel, iAtt)
                    pImage.Dispose()
                End If

                g.Dispose()
                Img.Dispose()
                ' Saved in the source's raw format, read before the source was disposed.
                Map.Save(s_Path & s_File, oFormat)
                Map.Dispose()

            ' COM engine: the text and picture passes each open and save the file, so the second
            ' pass reopens an image that already carries the text.
            Case 1, 2
                If IsObjInstalled("Persits.Jpeg") = False Then
                    Exit Sub
                End If
                Dim Jpeg = Server.CreateObject("Persits.Jpeg")
                If nSYWZFlag = 1 Then
                    Jpeg.Open(s_Path & s_File)
                    sMaxWidth = Jpeg.OriginalWidth
                    sMaxHeight = Jpeg.OriginalHeight
                    ' As in the GDI+ branch, returning here also skips the picture watermark.
                    If sMaxWidth < nSYWZMinWidth Or sMaxHeight < nSYWZMinHeight Then
                        Exit Sub
                    End If

                    sx = getSYPosX(nSYWZPosition, sMaxWidth, (nSYWZTextWidth + nSYShadowOffset), nSYWZPaddingH)
                    sy = getSYPosY(nSYWZPosition, sMaxHeight, (nSYWZTextHeight + nSYShadowOffset), nSYWZPaddingV)

                    ' Hex digits such as "FF0000" become CInt("&HFF0000").
                    Jpeg.Canvas.Font.Color = CInt("&H" & sSYFontColor)
                    Jpeg.Canvas.Font.Family = sSYFontName
                    Jpeg.Canvas.Font.Size = nSYFontSize
                    Jpeg.Canvas.Font.ShadowColor = CInt("&H" & sSYShadowColor)
                    Jpeg.Canvas.Font.ShadowXOffset = nSYShadowOffset
                    Jpeg.Canvas.Font.ShadowYOffset = nSYShadowOffset
                    Jpeg.Canvas.Print(sx, sy, sSYText)
                    Jpeg.Save(s_Path & s_File)
                End If


                If nSYTPFlag = 1 Then
                    '透明水印
                    Jpeg.Open(s_Path & s_File)
                    sMaxWidth = Jpeg.OriginalWidth
                    sMaxHeight = Jpeg.OriginalHeight

                    If sMaxWidth < nSYTPMinWidth Or sMaxHeight < nSYTPMinHeight Then
                        Exit Sub
                    End If

                    sx = getSYPosX(nSYTPPosition, sMaxWidth, nSYTPImageWidth, nSYTPPaddingH)
                    sy = getSYPosY(nSYTPPosition, sMaxHeight, nSYTPImageHeight, nSYTPPaddingV)

                    ' Engine 1 opens the overlay as a second image and draws it with the
                    ' configured opacity; engine 2 draws the PNG file by path.
                    If nSLTSYObject = 1 Then
                        Jpeg2 = Server.CreateObject("Persits.Jpeg")
                        Jpeg2.Open(Server.MapPath(sSYPicPath))
                        Jpeg.Canvas.DrawImage(sx, sy, Jpeg2, nSYTPOpacity, &HFFFFFF)
                    Else
                        Jpeg.Canvas.DrawPNG(sx, sy, Server.MapPath(sSYPicPath))
                    End If
                    Jpeg.Save(s_Path & s_File)
                    Jpeg2 = Nothing

                End If

                Jpeg = Nothing
        End Select
    End Sub

    '得到水印的X坐标
    Private Function getSYPosX(ByVal posFlag, ByVal originalW, ByVal syW, ByVal paddingH)
        ' Column of the 3x3 grid: 1-3 left at the padding, 4-6 centered with integer division
        ' ((800 - 100) \ 2 = 350), 7-9 right at the padding. Codes outside 1-9 leave the result
        ' unset.
        Dim pX
        Select Case posFlag
            Case 1, 2, 3
                pX = paddingH
            Case 4, 5, 6
                pX = ((originalW - syW) \ 2)
            Case 7, 8, 9
                pX = (originalW - paddingH - syW)
        End Select
        Return pX
    End Function

    '得到水印的Y坐标
    Private Function getSYPosY(ByVal posFlag, ByVal originalH, ByVal syH, ByVal paddingV)
        ' Row of the same grid: 1, 4 and 7 top; 2, 5 and 8 middle; 3, 6 and 9 bottom.
        Dim pY
        Select Case posFlag
            Case 1, 4, 7
                pY = paddingV
            Case 2, 5, 8
                pY = ((originalH - syH) \ 2)
            Case 3, 6, 9
                pY = (originalH - paddingV - syH)
        End Select
        Return pY
    End Function

    '生成缩略图
    Private Function makeImageSLT(ByVal s_Path As String, ByVal s_File As String, ByVal s_SmallFile As String)
        ' Writes a scaled copy to s_SmallFile and returns True only when the copy was made and no
        ' error was recorded. Example with check flag 0, min 300 and ok size 200 on an 800x600
        ' image: width 200, height 200 / 800 * 600 = 150. Assigning to Integer rounds fractional
        ' results.
        Dim aOldW, aOldH As Integer
        Dim aTempH, aTempW As Integer
        Dim aResult
        aResult = False

        If nSLTFlag <> 1 Then
            Return aResult
        End If

        If isValidSLTSYExt(s_File) = False Then
            Return aResult
        End If

        On Error Resume Next
        Select Case nSLTSYObject
            Case 0 'asp.net
                Dim Img = Image.FromFile(s_Path & s_File)
                aOldW = Img.Width
                aOldH = Img.Height

                Select Case nSLTCheckFlag
                    Case 0
                        If aOldW <= nSLTMinSize Then
                            Img.Dispose()
                            Return aResult
                        End If
                        aTempW = nSLTOkSize
                        aTempH = nSLTOkSize / aOldW * aOldH
                    Case 1
                        If aOldH <= nSLTMinSize Then
                            Img.Dispose()
                            Return aResult
                        End If
                        aTempH = nSLTOkSize
                        aTempW = nSLTOkSize / aOldH * aOldW
                    Case 2
                        ' Flag 2 skips only when both sides are within the minimum, then scales
                        ' the longer side to the target; a square image goes through the height
                        ' branch.
                        If aOldW <= nSLTMinSize And aOldH <= nSLTMinSize Then
                            Img.Dispose()
                            Return aResult
                        End If
                        If aOldW > aOldH Then
                            aTempW = nSLTOkSize
                            aTempH = nSLTOkSize / aOldW * aOldH
                        Else
                            aTempH = nSLTOkSize
                            aTempW = nSLTOkSize / aOldH * aOldW
                        End If
                End Select

                Dim Map As New Bitmap(aTempW, aTempH, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Dim g As Graphics = Graphics.FromImage(Map)

                ' The canvas is cleared to transparent before drawing, so formats with alpha keep
                ' transparent margins.
                g.Clear(Color.Transparent)
                g.DrawImage(Img, New Rectangle(0, 0, aTempW, aTempH))
                Img.Dispose()


                Dim sType As String
                Dim sMime As String
                ' The encoder is picked by extension; anything other than png, tif/tiff or bmp is
                ' written as JPEG, with quality 90 requested.
                sType = LCase(Mid(s_File, InStrRev(s_File, ".") + 1))
                Select Case sType
                    Case "png"
                        sMime = "image/png"
                    Case "tif", "tiff"
                        sMime = "image/tiff"
                    Case "bmp"
                        sMime = "image/bmp"
                    Case Else
                        sMime = "image/jpeg"
                End Select
                Dim encoderParams = New EncoderParameters(1)
                encoderParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 90&)
                Map.Save(s_Path & s_SmallFile, GetCodecInfo(sMime), encoderParams)
                encoderParams.Dispose()

                g.Dispose()
                Map.Dispose()

            Case 1, 2
                If IsObjInstalled("Persits.Jpeg") = False Then
                    Return aResult
                End If

                Dim Jpeg = Server.CreateObject("Persits.Jpeg")
                Jpeg.Open(s_Path & s_File)
                aOldW = Jpeg.OriginalWidth
                aOldH = Jpeg.OriginalHeight

                Select Case nSLTCheckFlag
                    Case 0
                        If aOldW <= nSLTMinSize Then
                            Return aResult
                        End If
                        aTempW = nSLTOkSize
                        aTempH = nSLTOkSize / aOldW * aOldH
                    Case 1
                        If aOldH <= nSLTMinSize Then
                            Return aResult
                        End If
                        aTempH = nSLTOkSize
                        aTempW = nSLTOkSize / aOldH * aOldW
                    Case 2
                        If aOldW <= nSLTMinSize And aOldH <= nSLTMinSize Then
                            Return aResult
                        End If
                        If aOldW > aOldH Then
                            aTempW = nSLTOkSize
                            aTempH = nSLTOkSize / aOldW * aOldH
                        Else
                            aTempH = nSLTOkSize
                            aTempW = nSLTOkSize / aOldH * aOldW
                        End If
                End Select
                Jpeg.Width = aTempW
                Jpeg.Height = aTempH
                Jpeg.Save(s_Path & s_SmallFile)
                Jpeg = Nothing
        End Select
        ' Err persists under On Error Resume Next, so any failure in either branch makes the
        ' result False.
        aResult = (Err.Number = 0)
        makeImageSLT = aResult

    End Function

    Private Function GetCodecInfo(ByVal s_Mime As String)
        ' Returns the installed encoder whose MIME type matches exactly. A later match overwrites
        ' an earlier one, and with no match the result stays Nothing.
        Dim encoders() As System.Drawing.Imaging.ImageCodecInfo
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()

        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In encoders
            If codec.MimeType = s_Mime Then
                GetCodecInfo = codec
            End If
        Next codec
    End Function

    Private Function isValidSLTSYExt(ByVal s_File)
        ' Compares the lower-cased text after the last dot with the lower-cased pipe list. A name
        ' without a dot is compared whole, because InStrRev returns 0.
        Dim aExt
        Dim sThisExt
        Dim i
        isValidSLTSYExt = False
        sThisExt = LCase(Mid(s_File, InStrRev(s_File, ".") + 1))
        aExt = Split(LCase(sSLTSYExt), "|")

        For i = 0 To UBound(aExt)
            If aExt(i) = sThisExt Then
                isValidSLTSYExt = True
                Exit Function
            End If
        Next
    End Function

    '返回小图名称
    Private Function getSmallImageFile(ByVal s_File)
        ' Inserts "_s" before the last extension: "a.b.png" becomes "a.b_s.png".
        Dim p
        p = InStrRev(s_File, ".")
        getSmallImageFile = Left(s_File, p - 1) & "_s." & Mid(s_File, p + 1)
    End Function

    Private Sub DoRemote()
        ' Remote grabbing. It takes posted HTML, downloads the foreign media URLs it contains,
        ' rewrites them to local paths, and hands the new HTML back to the parent window.
        Dim sHTML
        sHTML = Request.Form("eWebEditor_UploadText")

        If sAllowExt <> "" Then
            sHTML = ReplaceRemoteUrl(sHTML, sAllowExt)
            ' ReplaceRemoteUrl returns Nothing only after OutErr has already ended the response.
            If sHTML Is Nothing Then Exit Sub
        End If

        ' The rewritten HTML travels through the hidden input's value, escaped by inHTML, rather
        ' than through a script literal; only the names and paths below need JavaScript escaping.
        Response.Write("<html><head><meta http-equiv='Content-Type' content='text/html; charset=utf-8'></head><body><title>eWebEditor</title><input type=hidden id=UploadText value=""" & inHTML(sHTML) & """>" & "</body></html>")

        sOriginalFileName = inJS(sOriginalFileName)

        OutScript("parent.setHTML(document.getElementById('UploadText').value);try{parent.addUploadFile('" & sOriginalFileName & "', '" & sPathFileName & "');} catch(e){} parent.remoteUploadOK();")
    End Sub

    Private Function DoCreateNewDir() As Boolean
        ' Builds the target folder chain: custom segments first, then the quota check, then type
        ' and date folders in the configured order. Each CreateFolder nests under the previous
        ' one, for example upload/a/b/image/<date parts>/.
        Dim aArray
        Dim i
        DoCreateNewDir = False

        If sCusDir <> "" Then
            aArray = Split(sCusDir, "/")
            For i = 0 To UBound(aArray)
                If aArray(i) <> "" Then
                    CreateFolder(aArray(i))
                End If
            Next
        End If

        ' The quota is measured after the custom folders have been appended to sUploadDir, so with
        ' no space path it measures that custom folder.
        If CheckSpaceSize() = False Then
            Exit Function
        End If

        Select Case sAutoDirOrderFlag
            Case "0" '目录   类型
                DoCreateNewTypeDir()
                DoCreateNewDateDir()
            Case "1"
                DoCreateNewDateDir()
                DoCreateNewTypeDir()
        End Select

        DoCreateNewDir = True
    End Function

    Private Sub CreateFolder(ByVal s_Folder As String)
        ' Directory.CreateDirectory does nothing if the folder exists. The physical path and the
        ' URL prefix advance together, so a saved file's URL is sContentPath plus its name.
        Directory.CreateDirectory(sUploadDir & s_Folder)
        sUploadDir = sUploadDir & s_Folder & Path.DirectorySeparatorChar
        sContentPath = sContentPath & s_Folder & "/"
    End Sub

    Private Sub DoCreateNewDateDir()
        ' Passes the current time and the template to ReplaceTime, then creates one folder per
        ' non-empty "/" segment of the result.
        Dim sDateDir
        Dim aArray
        Dim i
        If sAutoDir = "" Then
            Exit Sub
        End If
        sDateDir = ReplaceTime(Now(), sAutoDir)

        aArray = Split(sDateDir, "/")
        For i = 0 To UBound(aArray)
            If aArray(i) <> "" Then
                CreateFolder(aArray(i))
            End If
        Next
    End Sub

    Private Sub DoCreateNewTypeDir()
        ' Empty segments are skipped, so leading, trailing or doubled slashes in the type folder
        ' produce no extra folders.
        Dim aArray
        Dim i
        If sAutoTypeDir = "" Then
            Exit Sub
        End If
        aArray = Split(sAutoTypeDir, "/")
        For i = 0 To UBound(aArray)
            If aArray(i) <> "" Then
                CreateFolder(aArray(i))
            End If
        Next
    End Sub


    Private Function CheckSpaceSize() As Boolean
        ' Returns True when no quota is set. Otherwise the folder's total bytes are converted to
        ' megabytes and compared: 52428800 bytes is exactly 50, which already fails a quota of
        ' "50" because the test is >=. On failure the error script ends the response.
        CheckSpaceSize = True
        Dim sSpaceDir
        If sSpaceSize = "" Then
            Exit Function
        End If
        If sSpacePath = "" Then
            sSpaceDir = sUploadDir
        Else
            sSpaceDir = sSpacePath
        End If

        If GetFolderSize(sSpaceDir) / 1024 / 1024 >= sSpaceSize Then

            OutScript("parent.UploadError('space')")
            CheckSpaceSize = False
        End If


    End Function

    Private Function GetFolderSize(ByVal physicalPath As String) As Double
        ' Sums the file lengths in the folder and, recursively, in every subfolder.
        Dim nSize As Double = 0
        Dim currentDirectory As New DirectoryInfo(physicalPath)
        Dim fiArr As Array, diArr As Array
        Dim iFile As FileInfo, iDire As DirectoryInfo
        fiArr = currentDirectory.GetFiles()
        diArr = currentDirectory.GetDirectories()
        For Each iFile In fiArr
            nSize += iFile.Length
        Next
        For Each iDire In diArr
            nSize += GetFolderSize(iDire.FullName)
        Next
        Return nSize
    End Function

    Private Function DoUpload_LyfUpload() As Boolean
        ' COM receiver. The original name is taken after the last backslash, and SaveFile's state
        ' string maps to errors: "0" size, empty no file, "1" extension. This receiver does not go
        ' through MFU_GetSavePath or MFU_DoUploadAfter.
        Dim oUpload, sFile, state
        DoUpload_LyfUpload = False

        On Error Resume Next

        oUpload = Server.CreateObject("LyfUpload.UploadFile")
        oUpload.ExtName = Replace(sAllowExt, "|", ",")
        oUpload.MaxSize = nAllowSize * 1024

        sFile = oUpload.Request("originalfile")

        sOriginalFileName = Mid(sFile, InStrRev(sFile, "\") + 1)

        sFileExt = LCase(Mid(sOriginalFileName, InStrRev(sOriginalFileName, ".") + 1))

        If CheckValidExt(sFileExt) = False Then
            Exit Function
        End If

        sSaveFileName = GetRndFileName(sFileExt)

        state = oUpload.SaveFile("uploadfile", sUploadDir, True, sSaveFileName)

        Select Case state
            Case "0"
                OutScript("parent.UploadError('size')")
                Exit Function
            Case ""
                OutScript("parent.UploadError('file')")
                Exit Function
            Case "1"
                OutScript("parent.UploadError('ext')")
                Exit Function
        End Select

        oUpload = Nothing

        DoUpload_LyfUpload = True

    End Function

    Private Function DoUpload_SAFileUp() As Boolean
        ' COM receiver. Size is checked before emptiness, and Err.Clear discards any error left by
        ' the size probe. The write target comes from MFU_GetSavePath, while MFU_DoUploadAfter
        ' gets the final name without a chunk suffix.
        Dim oUpload, oriFilename
        Dim sFullName As String
        Dim sAfterUploadFile As String
        DoUpload_SAFileUp = False

        On Error Resume Next

        oUpload = Server.CreateObject("SoftArtisans.FileUp")
        oUpload.Path = sUploadDir

        If oUpload.Form("uploadfile").TotalBytes > nAllowSize * 1024 Then
            Err.Clear()
            OutScript("parent.UploadError('size')")
            Exit Function
        End If

        If oUpload.Form("uploadfile").IsEmpty Then
            OutScript("parent.UploadError('file')")
            Exit Function
        End If

        oriFilename = oUpload.Form("uploadfile").ShortFileName
        sFileExt = LCase(Mid(oriFilename, InStrRev(oriFilename, ".") + 1))
        If CheckValidExt(sFileExt) = False Then
            Exit Function
        End If

        sOriginalFileName = oriFilename
        sSaveFileName = GetRndFileName(sFileExt)
        sFullName = sUploadDir & sSaveFileName
        sAfterUploadFile = MFU_GetSavePath(sFullName)

        If sAfterUploadFile = "" Then
            Exit Function
        End If

        oUpload.Form("uploadfile").SaveAs(sAfterUploadFile)

        oUpload = Nothing

        DoUpload_SAFileUp = True

        MFU_DoUploadAfter(sFullName)

    End Function

    Private Function DoUpload_ASPUpload() As Boolean
        ' COM receiver. Save returns the number of files received, so below 1 means no file. Error
        ' number 8 after a successful Save is treated as exceeding the limit set by SetMaxSize.
        Dim oFileUp, oFile, nResult
        Dim sFileName As String
        Dim sAfterUploadFile As String
        DoUpload_ASPUpload = False

        On Error Resume Next

        oFileUp = Server.CreateObject("Persits.Upload")

        oFileUp.SetMaxSize(nAllowSize * 1024, True)
        nResult = oFileUp.Save

        If nResult < 1 Then
            OutScript("parent.UploadError('file')")
            Exit Function
        Else

            If Err.Number = 8 Then
                Err.Clear()
                OutScript("parent.UploadError('size')")
                Exit Function
            End If
        End If

        oFile = oFileUp.Files("uploadfile")

        ' The component's extension includes the leading dot, which Mid(..., 2) drops.
        sFileExt = LCase(Mid(oFile.Ext, 2))

        If CheckValidExt(sFileExt) = False Then
            Exit Function
        End If

        sOriginalFileName = oFile.FileName

        sSaveFileName = GetRndFileName(sFileExt)
        sFileName = sUploadDir & sSaveFileName
        sAfterUploadFile = MFU_GetSavePath(sFileName)
        If sAfterUploadFile = "" Then
            Exit Function
        End If
        oFile.SaveAs(sAfterUploadFile)

        oFile = Nothing
        oFileUp = Nothing

        DoUpload_ASPUpload = True

        MFU_DoUploadAfter(sFileName)

    End Function

    Private Function DoUpload_ASPDotNet() As Boolean
        ' Built-in receiver. It reads the first posted file; the extension is checked on the
        ' original name and again on the generated full name before the write target is chosen.
        Dim HttpFiles As HttpFileCollection = System.Web.HttpContext.Current.Request.Files
        Dim File1 As HttpPostedFile = HttpFiles(0)
        Dim sFullName As String
        Dim sAfterUploadFile As String
        DoUpload_ASPDotNet = False

        sOriginalFileName = Path.GetFileName(File1.FileName)
        sFileExt = Path.GetExtension(sOriginalFileName)
        sFileExt = LCase(Mid(sFileExt, 2))

        If CheckValidExt(sFileExt) = False Then
            Exit Function
        End If
        sSaveFileName = GetRndFileName(sFileExt)

        ' The division is floating point, so with a 500 KB limit a 512001-byte file (about 500.001
        ' KB) is rejected.
        If File1.ContentLength / 1024 > nAllowSize Then
            OutScript("parent.UploadError('size')")
            Exit Function
        End If

        sFullName = sUploadDir & sSaveFileName

        sFileExt = LCase(Mid(sFullName, InStrRev(sFullName, ".") + 1))
        If CheckValidExt(sFileExt) = False Then
            Exit Function
        End If

        sAfterUploadFile = MFU_GetSavePath(sFullName)
        If sAfterUploadFile = "" Then
            Exit Function
        End If
        File1.SaveAs(sAfterUploadFile)

        HttpFiles = Nothing

        DoUpload_ASPDotNet = True

        MFU_DoUploadAfter(sFullName)
    End Function

    Private Function MFU_GetSavePath(ByVal s_Path As String) As String
        ' Maps the final path to where this request's bytes are written. Outside MFU it is
        ' unchanged. With no block file, the first chunk goes to ".tmp1", or to the final name
        ' when it is also the end. With a block file, ".tmp1" must already exist and the chunk
        ' goes to ".tmp2"; otherwise the script "file" ends the response.
        Dim sTrue
        If sAction <> "MFU" Then
            MFU_GetSavePath = s_Path
            Exit Function
        End If

        If sParamBlockFile = "" Then
            If sParamBlockFlag = "end" Then
                sTrue = s_Path
            Else
                sTrue = s_Path & ".tmp1"
            End If
        Else
            If IsFileExists(s_Path & ".tmp1") = False Then
                MFU_GetSavePath = ""
                OutScript("file")
                Exit Function
            Else
                sTrue = s_Path & ".tmp2"
            End If
        End If
        MFU_GetSavePath = sTrue
    End Function

    Private Sub MFU_DoUploadAfter(ByVal s_Path)
        ' Runs after the chunk is written. Chunks after the first are merged into ".tmp1", and the
        ' chunk flagged "end" renames ".tmp1" to the real name.
        If sAction <> "MFU" Then
            Exit Sub
        End If

        If sParamBlockFile <> "" Then
            If sMFUMode = "1" Then
                MFU_DoMergeFile_Adv(s_Path)
            Else
                MFU_DoMergeFile_Normal(s_Path)
            End If

            If sParamBlockFlag = "end" Then
                File.Move(s_Path & ".tmp1", s_Path)
            End If
        End If

    End Sub

    Private Sub MFU_DoMergeFile_Adv(ByVal s_File)
        ' Hands the base path to a COM object's Merge method, then deletes the ".tmp2" chunk.
        Dim oAssembly
        Dim oObject
        oAssembly = Server.CreateObject("eWebSoft.eWebEditorMFUServer")
        oObject = oAssembly.Merge(s_File)
        oAssembly = Nothing
        DelFile(s_File & ".tmp2")
    End Sub

    Private Sub MFU_DoMergeFile_Normal(ByVal s_File As String)
        ' Appends the entire ".tmp2" chunk, read into memory in one call, to the end of ".tmp1"
        ' (FileMode.Append), closes both streams, and deletes the chunk.
        Dim sF0 As String = s_File & ".tmp1"
        Dim sF2 As String = s_File & ".tmp2"
        Dim fsF0 As New System.IO.FileStream(sF0, System.IO.FileMode.Append)
        Dim bwF0 As New System.IO.BinaryWriter(fsF0)
        Dim fsF2 As New System.IO.FileStream(sF2, System.IO.FileMode.Open)
        Dim brF2 As New System.IO.BinaryReader(fsF2)
        bwF0.Write(brF2.ReadBytes(fsF2.Length))
        brF2.Close()
        fsF2.Close()
        bwF0.Close()
        fsF0.Close()
        DelFile(s_File & ".tmp2")
    End Sub

    Private Sub MFU_DoMergeFile_Normal1(ByVal s_File)
        ' ADO stream variant of the same merge. Mode 3 is read/write and Type 1 is binary. The
        ' position moves to the end before writing, and SaveToFile option 2 overwrites ".tmp1"
        ' with the combined bytes.
        Dim oSF As Object
        Dim oSF2

        Dim S_File0, S_File2

        S_File0 = s_File & ".tmp1"
        S_File2 = s_File & ".tmp2"

        oSF = Server.CreateObject("adodb.stream")
        oSF.Mode = 3
        oSF.Type = 1
        oSF.Open()

        oSF.LoadFromFile(S_File0)
        oSF.Position = oSF.Size

        oSF2 = Server.CreateObject("adodb.stream")
        oSF2.Mode = 3
        oSF2.Type = 1
        oSF2.Open()
        oSF2.LoadFromFile(S_File2)

        oSF.Write(oSF2.Read(-1))
        oSF.SaveToFile(S_File0, 2)

        oSF.Close()
        oSF2.Close()

        oSF = Nothing
        oSF2 = Nothing

        DelFile(S_File2)
    End Sub

    Private Function GetRndFileName(ByVal s_Ext) As Object
        Dim sFileName, sRndName, sTmpFileName
        Dim sOriginalFileNamePre
        Dim i
        Dim ssFileName


        ' Later chunks must land on the name chosen by the first chunk, so the block file name is
        ' returned as is, without an existence check.
        If sAction = "MFU" And sParamBlockFile <> "" Then
            'return param fileName 
            GetRndFileName = sParamBlockFile & "." & s_Ext
            Exit Function
        Else
            '返回一个随机文件名
            Randomize()
            ' Int(900 * Rnd) + 100 yields 100 to 999, followed by the request's rnd digits.
            sRndName = Int(900 * Rnd) + 100 & sParamRnd
            sTmpFileName = FormatTime(Now(), 5) & sRndName
            sFileName = sTmpFileName & "." & s_Ext

            '如果保存的时候，按原文件名，则返回该文件名
            If sAction = "SAVE" Or sAction = "MFU" Then
                sOriginalFileNamePre = GetOriginalFileNamePre(sOriginalFileName, s_Ext)
                If sOriginalFileNamePre <> "" Then
                    ' Original names are kept when mode is "1", or when mode is "2" and the type
                    ' is FILE. A clash is resolved through the template only when one is
                    ' configured.
                    If sFileNameMode = "1" Or (sFileNameMode = "2" And sType = "FILE") Then
                        sFileName = sOriginalFileNamePre & "." & s_Ext
                        If sFileNameSameFix <> "" Then
                            If IsFileExists(sUploadDir & sFileName) = True Then
                                '存在了该名称文件，用sFileNameSameFix的模板来生成一个新名称
                                sFileName = Replace(sFileNameSameFix, "{time}", sTmpFileName, 1, -1, CompareMethod.Text)
                                ' {sn} counts up from 1 until a free name is found. With template
                                ' "{name}_{sn}", where "report.pdf" and "report_1.pdf" exist, the
                                ' result is "report_2.pdf".
                                If InStr(sFileName, "{sn}") > 0 Then
                                    i = 0
                                    Do While True
                                        i = i + 1
                                        ssFileName = Replace(sFileName, "{sn}", i, 1, -1, CompareMethod.Text)
                                        ssFileName = Replace(ssFileName, "{name}", sOriginalFileNamePre, 1, -1, CompareMethod.Text)
                                        If IsFileExists(sUploadDir & ssFileName & "." & s_Ext) = False Then
                                            sFileName = ssFileName
                                            Exit Do
                                        End If
                                    Loop
                                Else
                                    sFileName = Replace(sFileName, "{name}", sOriginalFileNamePre, 1, -1, CompareMethod.Text)
                                End If
                                sFileName = sFileName & "." & s_Ext
                            End If
                        End If
                    End If
                End If
            End If

            '如果生成的文件名存在，先改用随机文件名
            If IsFileExists(sUploadDir & sFileName) = True Then
                sFileName = sTmpFileName & "." & s_Ext
            End If
            If IsFileExists(sUploadDir & sFileName) = True Then
                '返回一个随机文件名
                GetRndFileName = GetRndFileName(s_Ext)
            Else
                GetRndFileName = sFileName
            End If
        End If

    End Function

    Private Function GetOriginalFileNamePre(ByVal s_FileName, ByVal s_OkExt)
        ' Returns the original stem only when it is usable. %20 is decoded, the path is stripped,
        ' and the extension must equal s_OkExt case-insensitively. Names without a dot or starting
        ' with one are rejected, as are stems with characters refused by IsFileNameFormat.
        ' Example: "C:\docs\My Report.PDF" with "pdf" gives "My Report".
        Dim p
        Dim sPreName
        Dim sExt
        GetOriginalFileNamePre = ""
        s_FileName = Replace(s_FileName, "%20", " ")
        s_FileName = Trim(s_FileName)
        If s_FileName = "" Then
            Exit Function
        End If
        s_FileName = Replace(s_FileName, "/", "\")
        p = InStrRev(s_FileName, "\")
        If p > 0 Then
            s_FileName = Mid(s_FileName, p + 1)
        End If

        p = InStrRev(s_FileName, ".")
        If p <= 1 Then
            Exit Function
        End If

        sExt = Mid(s_FileName, p + 1)
        If LCase(sExt) <> LCase(s_OkExt) Then
            Exit Function
        End If
        sPreName = Left(s_FileName, p - 1)

        If IsFileNameFormat(sPreName) = False Then
            sPreName = ""
        End If

        GetOriginalFileNamePre = Trim(sPreName)

    End Function

    Private Sub OutScript(ByVal sText)
        ' The LOCAL action gets no markup, only the ended response. Response.End makes this the
        ' last output of the request.
        If sAction <> "LOCAL" Then
            Response.Write("<script language=javascript>" & sText & "</s" & "cript>")
        End If
        Response.End()
    End Sub

    Private Function CheckValidExt(ByVal sExt) As Boolean
        ' Compares the extension against the pipe list lower-cased; callers pass the extension
        ' already lower-cased. On a mismatch the "ext" error script ends the response.
        Dim aAllowExt
        Dim i
        Dim bTrue

        '判断是否是，合法类型
        CheckValidExt = False
        bTrue = False
        aAllowExt = Split(sAllowExt, "|")
        For i = 0 To UBound(aAllowExt)
            aAllowExt(i) = LCase(aAllowExt(i))

            If aAllowExt(i) = sExt Then
                bTrue = True
                Exit For
            End If

        Next
        If bTrue = False Then
            OutScript("parent.UploadError('ext')")
            Exit Function
        End If

        CheckValidExt = True
    End Function


    Private Function GetPreferencesSize(ByVal data As String, ByVal preflist As Object) As Integer
        ' Scans all section preferences and keeps the value of the last key that matches; with no
        ' match the Integer result stays 0.
        Dim sKey As String
        Dim i
        For i = 0 To preflist.SectionPreferences.Count - 1
            sKey = preflist.SectionPreferences(i).key.ToString()
            If sKey = data Then
                GetPreferencesSize = preflist.SectionPreferences(i).value
            End If
        Next

    End Function

    Private Function GetPreferencesExt(ByVal data As String, ByVal preflist As Object) As String
        ' Same scan for extension lists; with no match the result is Nothing.
        Dim sKey As String
        Dim i
        For i = 0 To preflist.SectionPreferences.Count - 1
            sKey = preflist.SectionPreferences(i).key.ToString()
            If sKey = data Then
                GetPreferencesExt = preflist.SectionPreferences(i).value
            End If
        Next
    End Function

    Private Function InitUpload() As Boolean
        ' Loads the style row named by the "style" query, applies optional per-session overrides,
        ' resolves the physical upload folder and URL prefix, and copies limits, thumbnail and
        ' watermark settings into fields. It returns False after an error script has ended the
        ' response.
        Dim aStyleItem
        Dim i
        Dim bTrue
        Dim sSAKey, sSAParams
        Dim aSAParams
        Dim nFileSize
        Dim sFileBrowse
        Dim nPathMode
        Dim sPathUpload
        Dim sPathCusDir
        Dim sPathCode
        Dim sPathView
        Dim nSpaceSize
        Dim sSASpacePath

        InitUpload = False

        sType = UCase(Trim(Request.QueryString("type")))
        sStyleName = Trim(Request.QueryString("style"))
        sCusDir = Trim(Request.QueryString("cusdir"))
        sParamSYFlag = Trim(Request.QueryString("syflag"))
        sParamRnd = Trim(Request.QueryString("rnd"))

        sSAKey = Trim(Request.QueryString("skey"))
        sSAParams = Trim(Request.QueryString("sparams"))

        sParamBlockFile = Trim(Request.QueryString("blockfile"))
        sParamBlockFlag = Trim(Request.QueryString("blockflag"))

        ' The block file is later used as a file name, so it must pass IsFileNameFormat before
        ' anything else runs.
        If sParamBlockFile <> "" Then
            If IsFileNameFormat(sParamBlockFile) = False Then
                OutScript("blockfile")
                Exit Function
            End If
        End If

        '读取样式源数据
        Dim config As myConfig
        config = New myConfig()
        aStyle = config.getConfigArray("Style")
        config = Nothing

        bTrue = False
        ' The search starts at index 1, and the style name is compared case-insensitively against
        ' the first "|||" field of each row.
        For i = 1 To UBound(aStyle)
            aStyleItem = Split(aStyle(i), "|||")
            If LCase(sStyleName) = LCase(aStyleItem(0)) Then
                bTrue = True
                Exit For
            End If
        Next

        If bTrue = False Then
            OutScript("parent.UploadError('style')")
            Exit Function
        End If

        '****标签
        If aStyleItem(61) <> "1" Then
            sCusDir = ""
        End If
        ' Mode "2" takes overrides either from a session key or from a pipe-separated "sparams"
        ' string checked by IsOkSParams against style item 70.
        If aStyleItem(61) = "2" And (sSAKey <> "" Or IsOkSParams(sSAParams, aStyleItem(70)) = True) Then
            'SA的必须逻辑
            If sSAKey <> "" Then
                '已通过SessionStorage，用SessionStorage
                nFileSize = GetSAPIvalue(sSAKey, "FileSize")
                sFileBrowse = GetSAPIvalue(sSAKey, "FileBrowse")
                nSpaceSize = GetSAPIvalue(sSAKey, "SpaceSize")
                sSASpacePath = GetSAPIvalue(sSAKey, "SpacePath")
                nPathMode = GetSAPIvalue(sSAKey, "PathMode")
                sPathUpload = GetSAPIvalue(sSAKey, "PathUpload")
                sPathCusDir = GetSAPIvalue(sSAKey, "PathCusDir")
                sPathCode = GetSAPIvalue(sSAKey, "PathCode")
                sPathView = GetSAPIvalue(sSAKey, "PathView")
            Else
                '未通过SessionStorage，用特殊参数
                aSAParams = Split(sSAParams, "|")
                ' Positions 1 to 9 of the parameter string carry the overrides; position 0 is not
                ' read here.
                nFileSize = aSAParams(1)
                sFileBrowse = aSAParams(2)
                nSpaceSize = aSAParams(3)
                sSASpacePath = aSAParams(4)
                nPathMode = aSAParams(5)
                sPathUpload = aSAParams(6)
                sPathCusDir = aSAParams(7)
                sPathCode = aSAParams(8)
                sPathView = aSAParams(9)
            End If

            ' A numeric file size replaces the limit for every upload type (items 11-15) and for
            ' local uploads (item 45). Non-numeric values are dropped.
            If IsNumeric(nFileSize) = True Then
                aStyleItem(11) = nFileSize
                aStyleItem(12) = nFileSize
                aStyleItem(13) = nFileSize
                aStyleItem(14) = nFileSize
                aStyleItem(15) = nFileSize

                aStyleItem(45) = nFileSize '本地
            Else
                nFileSize = ""
            End If

            If sFileBrowse = "0" Or sFileBrowse = "1" Then
                aStyleItem(43) = sFileBrowse
            Else
                sFileBrowse = ""
            End If

            If IsNumeric(nSpaceSize) = True Then
                aStyleItem(78) = nSpaceSize
            Else
                nSpaceSize = ""
            End If

            If nPathMode <> "" Then
                aStyleItem(19) = nPathMode
            End If
            If sPathUpload <> "" Then
                aStyleItem(3) = sPathUpload
            End If
            If sPathCode <> "" Then
                aStyleItem(23) = sPathCode
            End If
            If sPathView <> "" Then
                aStyleItem(22) = sPathView
            End If

            sCusDir = sPathCusDir
            sSpacePath = sSASpacePath

        Else
            sSpacePath = ""

            '没有通过SessionStorage
        End If

        sBaseUrl = aStyleItem(19)
        nUploadObject = aStyleItem(20)
        sAutoDir = aStyleItem(71)

        sUploadDir = aStyleItem(3)

        ' Outside mode "3", a relative upload folder is taken one level above this page's folder,
        ' and Server.MapPath resolves it later.
        If sBaseUrl <> "3" Then
            If Left(sUploadDir, 1) <> "/" Then
                sUploadDir = "../" & sUploadDir
            End If
        End If


        ' Example for a page at /editor/upload.aspx with upload folder "uploadfile/": it becomes
        ' "../uploadfile/", mode "1" gives "/uploadfile/", and mode "2" prefixes the scheme and
        ' host.
        Select Case sBaseUrl
            Case "0", "3"
                sContentPath = aStyleItem(23)
            Case "1"
                sContentPath = RelativePath2RootPath(sUploadDir)
            Case "2"
                sContentPath = RootPath2DomainPath(RelativePath2RootPath(sUploadDir))
        End Select

        sSetContentPath = sContentPath

        If sBaseUrl <> "3" Then
            sUploadDir = Server.MapPath(sUploadDir)
        End If

        If Right(sUploadDir, 1) <> Path.DirectorySeparatorChar Then
            sUploadDir = sUploadDir & Path.DirectorySeparatorChar
        End If

        Dim preferenceName As String
        Dim objPreference
        preferenceName = "VALRELIO.eWebEditor"
        objPreference = GeteWebEditorPreference(preferenceName)
        ' Without a preference object, the limits come from the style row. With one, extensions
        ' and sizes come from preferences, while type folders still come from the row.
        If objPreference Is Nothing Then
            Select Case sType

                Case "REMOTE"
                    sAllowExt = aStyleItem(10)
                    nAllowSize = aStyleItem(15)
                    sAutoTypeDir = aStyleItem(93)
                Case "FILE"
                    sAllowExt = aStyleItem(6)
                    nAllowSize = aStyleItem(11)
                    sAutoTypeDir = aStyleItem(92)
                Case "MEDIA"
                    sAllowExt = aStyleItem(9)
                    nAllowSize = aStyleItem(14)
                    sAutoTypeDir = aStyleItem(91)
                Case "FLASH"
                    sAllowExt = aStyleItem(7)
                    nAllowSize = aStyleItem(12)
                    sAutoTypeDir = aStyleItem(90)
                Case "LOCAL"
                    sAllowExt = aStyleItem(44)
                    nAllowSize = aStyleItem(45)
                    sAutoTypeDir = aStyleItem(94)
                Case Else
                    sAllowExt = aStyleItem(8)
                    nAllowSize = aStyleItem(13)
                    sAutoTypeDir = aStyleItem(89)
            End Select
        Else
            Select Case sType
                Case "REMOTE"
                    sAllowExt = GetPreferencesExt("AllowRemoteExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowRemoteSize", objPreference)
                    sAutoTypeDir = aStyleItem(93)
                Case "FILE"
                    sAllowExt = GetPreferencesExt("AllowFileExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowFileSize", objPreference)
                    sAutoTypeDir = aStyleItem(92)
                Case "MEDIA"
                    sAllowExt = GetPreferencesExt("AllowMediaExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowMediaSize", objPreference)
                    sAutoTypeDir = aStyleItem(91)
                Case "FLASH"
                    sAllowExt = GetPreferencesExt("AllowFlashExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowFlashSize", objPreference)
                    sAutoTypeDir = aStyleItem(90)
                Case "LOCAL"
                    sAllowExt = GetPreferencesExt("AllowLocalExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowLocalSize", objPreference)
                    sAutoTypeDir = aStyleItem(94)
                Case Else
                    sAllowExt = GetPreferencesExt("AllowImageExt", objPreference)
                    nAllowSize = GetPreferencesSize("AllowImageSize", objPreference)
                    sAutoTypeDir = aStyleItem(89)
            End Select

        End If

        nSLTFlag = aStyleItem(29)
        nSLTMode = aStyleItem(69)
        nSLTCheckFlag = aStyleItem(77)
        nSLTMinSize = aStyleItem(30)
        nSLTOkSize = aStyleItem(31)

        nSYWZFlag = aStyleItem(32)
        sSYText = aStyleItem(33)
        sSYFontColor = aStyleItem(34)
        nSYFontSize = aStyleItem(35)
        sSYFontName = aStyleItem(36)
        sSYPicPath = aStyleItem(37)
        nSLTSYObject = aStyleItem(38)
        sSLTSYExt = aStyleItem(39)
        nSYWZMinWidth = aStyleItem(40)
        sSYShadowColor = aStyleItem(41)
        nSYShadowOffset = aStyleItem(42)

        nSYWZMinHeight = aStyleItem(46)
        nSYWZPosition = aStyleItem(47)
        nSYWZTextWidth = aStyleItem(48)
        nSYWZTextHeight = aStyleItem(49)
        nSYWZPaddingH = aStyleItem(50)
        nSYWZPaddingV = aStyleItem(51)

        nSYTPFlag = aStyleItem(52)
        nSYTPMinWidth = aStyleItem(53)
        nSYTPMinHeight = aStyleItem(54)
        nSYTPPosition = aStyleItem(55)
        nSYTPPaddingH = aStyleItem(56)
        nSYTPPaddingV = aStyleItem(57)
        nSYTPImageWidth = aStyleItem(58)
        nSYTPImageHeight = aStyleItem(59)
        nSYTPOpacity = Convert.ToSingle(aStyleItem(60))

        sSpaceSize = aStyleItem(78)
        sMFUMode = aStyleItem(79)

        sFileNameMode = aStyleItem(68)
        sFileNameSameFix = aStyleItem(87)

        sAutoDirOrderFlag = aStyleItem(88)

        sSYValidNormal = aStyleItem(99)
        sSYValidLocal = aStyleItem(100)
        sSYValidRemote = aStyleItem(101)

        '水印标识
        If (sAction = "SAVE" Or sAction = "MFU") And sSYValidNormal <> "1" Or sAction = "LOCAL" And sSYValidLocal <> "1" Or sAction = "REMOTE" And sSYValidRemote <> "1" Then
            nSYWZFlag = 0
            nSYTPFlag = 0
        End If

        ' A flag of 2 means the request decides, through syflag.
        If nSYWZFlag = 2 Then
            If sParamSYFlag = "1" Then
                nSYWZFlag = 1
            Else
                nSYWZFlag = 0
            End If
        End If

        If nSYTPFlag = 2 Then
            If sParamSYFlag = "1" Then
                nSYTPFlag = 1
            Else
                nSYTPFlag = 0
            End If
        End If

        ' Non-digit rnd values are discarded so that generated names contain only digits before
        ' the extension.
        If IsInt(sParamRnd) = False Then
            sParamRnd = ""
        End If

        If sCusDir <> "" Then
            sCusDir = Replace(sCusDir, "\", "/")
            ' Backslashes become "/". A leading "/" or ".", a trailing ".", or any "./", "/.",
            ' "//" or ".." clears the folder; otherwise a trailing "/" is ensured, for example
            ' "a\b" becomes "a/b/".
            If Left(sCusDir, 1) = "/" Or Left(sCusDir, 1) = "." Or Right(sCusDir, 1) = "." Or InStr(sCusDir, "./") > 0 Or InStr(sCusDir, "/.") > 0 Or InStr(sCusDir, "//") > 0 Or InStr(sCusDir, "..") > 0 Then
                sCusDir = ""
            Else
                If Right(sCusDir, 1) <> "/" Then
                    sCusDir = sCusDir & "/"
                End If
            End If
        End If

        '初始化session接管文件服务器

        If aStyleItem.length > 120 Then
            f_UploadToFileService = aStyleItem(120)
        End If

        If f_UploadToFileService = 1 Then

            ' File-service mode replaces the folder and prefix resolved above with a fixed
            ' directory and a URL built four levels above this page.
            sUploadDir = GetValrelioEWebEditorUploadDir()
            sContentPath = RelativePath2RootPath("../../../../") + GetValrelioEWebEditorContentPath()
            sSetContentPath = sContentPath

        End If

        InitUpload = True
    End Function

    Private Function RelativePath2RootPath(ByVal url)
        Dim sPath

        ' Root-relative input is returned unchanged. Otherwise each leading "../" removes one
        ' segment from the script's folder: with script /editor/upload.aspx, "../uploadfile/"
        ' becomes "/uploadfile/".
        RelativePath2RootPath = url
        If Left(url, 1) = "/" Then Exit Function

        sPath = Request.ServerVariables("SCRIPT_NAME")
        sPath = Left(sPath, InStrRev(sPath, "/") - 1)
        Do While Left(url, 3) = "../"
            url = Mid(url, 4)
            sPath = Left(sPath, InStrRev(sPath, "/") - 1)
        Loop

        RelativePath2RootPath = sPath & "/" & url
    End Function


    Private Function RootPath2DomainPath(ByVal url)
        Dim sFor
        sFor = Split(Request.ServerVariables("SERVER_PROTOCOL"), "/")(0) & "://" & Request.ServerVariables("HTTP_HOST")
        RootPath2DomainPath = sFor & url
    End Function

    Private Function ReplaceRemoteUrl(ByVal sHTML, ByVal sExt)
        ' Finds absolute http, https, ftp, rtsp and mms URLs whose path ends in an allowed
        ' extension. URLs on the own domain are skipped, and repeats are removed
        ' case-insensitively. Each remaining URL is downloaded and watermarked, and every
        ' occurrence in the HTML is replaced with its new path.
        Dim aRemoteExt()
        Dim sSetDomain
        Dim i
        Dim sThisFileName
        Dim sThisExt
        Dim sFSPathFileName As String

        ReplaceRemoteUrl = sHTML


        Dim myRegMC As MatchCollection
        Dim myRegM As Match
        Dim sRegPattern As String
        ' The allowed list is inserted as a regex alternation, so "jpg|gif" becomes the group
        ' "\.(jpg|gif)".
        sRegPattern = "((http|https|ftp|rtsp|mms):(\/\/|\\\\){1}(([A-Za-z0-9_-])+[.]){1,}([A-Za-z0-9]{1,5})" & "\/(\S+\.(" & sExt & ")))"
        myRegMC = Regex.Matches(sHTML, sRegPattern, RegexOptions.IgnoreCase)


        ' The own domain is taken from the configured content path in mode "3", and from
        ' SERVER_NAME otherwise.
        If sBaseUrl = "3" Then
            sSetDomain = GetDomainFromUrl(sSetContentPath)
        Else
            sSetDomain = LCase(Request.ServerVariables("SERVER_NAME"))
        End If

        Dim nRemoteFound
        nRemoteFound = 0

        For Each myRegM In myRegMC
            Dim bSame
            bSame = False
            If GetDomainFromUrl(myRegM.Value.ToString()) = sSetDomain Then
                bSame = True
            End If

            If bSame = False Then
                If nRemoteFound = 0 Then
                    nRemoteFound = nRemoteFound + 1
                    ' aRemoteExt is used from index 1; index 0 stays empty.
                    ReDim aRemoteExt(nRemoteFound)
                    aRemoteExt(nRemoteFound) = myRegM.Value.ToString()
                Else
                    Dim bExtSame
                    bExtSame = False
                    For i = 1 To UBound(aRemoteExt)
                        If UCase(myRegM.Value.ToString()) = UCase(aRemoteExt(i)) Then
                            bExtSame = True
                            Exit For
                        End If
                    Next

                    If bExtSame = False Then
                        nRemoteFound = nRemoteFound + 1
                        ReDim Preserve aRemoteExt(nRemoteFound)
                        aRemoteExt(nRemoteFound) = myRegM.Value.ToString()
                    End If
                End If
            End If
        Next

        nFileNum = 0

        For i = 1 To nRemoteFound
            ' The extension is taken after the URL's last dot; GetRndFileName receives it
            ' unchanged.
            sThisExt = Mid(aRemoteExt(i), InStrRev(aRemoteExt(i), ".") + 1)

            sThisFileName = GetRndFileName(sThisExt)
            If SaveRemoteFile(sThisFileName, aRemoteExt(i)) = True Then
                makeImageSY(sUploadDir, sThisFileName)
                nFileNum = nFileNum + 1
                ' From the second saved file on, "|" separates entries so the three name lists
                ' stay aligned.
                If nFileNum > 1 Then
                    sOriginalFileName = sOriginalFileName & "|"
                    sSaveFileName = sSaveFileName & "|"
                    sPathFileName = sPathFileName & "|"
                End If
                Dim nResult As Integer
                '如果使用sessionstorage上传的话
                If f_UploadToFileService = 1 Then
                    nResult = 0
                    sFSPathFileName = SaveToFileService(sThisFileName, nResult)
                    If sFSPathFileName Is Nothing Then
                        OutErr(nResult)
                        ReplaceRemoteUrl = Nothing
                        Exit Function
                    End If

                    sOriginalFileName = sOriginalFileName & Mid(aRemoteExt(i), InStrRev(aRemoteExt(i), "/") + 1)
                    sSaveFileName = sSaveFileName & sThisFileName
                    sPathFileName = sPathFileName & sFSPathFileName
                    ' CompareMethod.Text with count -1 replaces every occurrence regardless of
                    ' case.
                    ReplaceRemoteUrl = Replace(ReplaceRemoteUrl, aRemoteExt(i), sFSPathFileName, 1, -1, CompareMethod.Text)

                Else
                    sOriginalFileName = sOriginalFileName & Mid(aRemoteExt(i), InStrRev(aRemoteExt(i), "/") + 1)
                    sSaveFileName = sSaveFileName & sThisFileName
                    sPathFileName = sPathFileName & sContentPath & sThisFileName
                    ReplaceRemoteUrl = Replace(ReplaceRemoteUrl, aRemoteExt(i), sContentPath & sThisFileName, 1, -1, CompareMethod.Text)
                End If

            End If
        Next
    End Function

    '抓取远程文件并保存
    Private Function SaveRemoteFile(ByVal s_LocalFileName, ByVal s_RemoteFileUrl)
        ' Rejects the file early when Content-Length already exceeds the limit; -1, meaning
        ' unknown, passes. It then streams 32 KB blocks and stops once the saved total passes the
        ' limit. Any error or oversize deletes the partial file and returns False.
        On Error Resume Next
        Dim resF As HttpWebResponse
        Dim reqF As HttpWebRequest
        Dim bytesReceived(32768) As Byte
        Dim s_F As Stream
        Dim fsF As FileStream
        Dim numBytesRead As Integer
        Dim nBytesSaved As Long
        Dim bTooBig As Boolean
        bTooBig = False
        '定义返回值
        SaveRemoteFile = False

        reqF = WebRequest.Create(s_RemoteFileUrl)
        resF = CType(reqF.GetResponse(), HttpWebResponse)
        If resF.ContentLength > nAllowSize * 1024 Then
            bTooBig = True
        Else
            s_F = resF.GetResponseStream()
            fsF = New FileStream(sUploadDir & s_LocalFileName, FileMode.Create, FileAccess.Write)
            numBytesRead = s_F.Read(bytesReceived, 0, 32768)
            While numBytesRead > 0 And Err.Number = 0 And bTooBig = False
                fsF.Write(bytesReceived, 0, numBytesRead)
                nBytesSaved = nBytesSaved + numBytesRead
                bTooBig = nBytesSaved > nAllowSize * 1024
                numBytesRead = s_F.Read(bytesReceived, 0, 32768)
            End While

            fsF.Close()
            s_F.Close()
        End If

        resF.Close()
        reqF = Nothing

        If Err.Number = 0 And bTooBig = False Then
            SaveRemoteFile = True
        Else
            Err.Clear()
            DelFile(sUploadDir & s_LocalFileName)
        End If

    End Function

    Private Function IsObjInstalled(ByVal strClassString)
        ' Probes a ProgID by creating it with errors suppressed; Err is reset on both entry and
        ' exit.
        On Error Resume Next
        IsObjInstalled = False
        Err.Number = 0
        Dim xTestObj = Server.CreateObject(strClassString)
        If 0 = Err.Number Then IsObjInstalled = True
        xTestObj = Nothing
        Err.Number = 0
    End Function

    Private Function inHTML(ByVal sText)
        ' "&" is replaced first so that the entities produced by later replacements are not
        ' escaped again. DBNull yields an empty string.
        Dim s
        s = sText
        inHTML = ""
        If IsDBNull(s) Then Exit Function
        s = Replace(s, "&", "&amp;")
        s = Replace(s, "<", "&lt;")
        s = Replace(s, ">", "&gt;")
        s = Replace(s, """", "&quot;")
        inHTML = s
    End Function

    Private Function inJS(ByVal sText)
        ' The backslash is doubled first so that the escapes added for quotes keep a single
        ' backslash.
        Dim s
        s = Replace(sText, "\", "\\")
        s = Replace(s, "'", "\'")
        s = Replace(s, """", "\""")
        inJS = s
    End Function

    Private Function IsInt(ByVal sText) As Boolean
        ' True only for a non-empty string whose every character passes IsNumeric on its own, such
        ' as "123".
        Dim i
        IsInt = False
        If sText = "" Then Exit Function
        For i = 1 To Len(sText)
            If IsNumeric(Mid(sText, i, 1)) = False Then Exit Function
        Next
        IsInt = True
    End Function

    Private Sub DelFile(ByVal s_MapFile)
        ' Errors are ignored, including a missing file.
        On Error Resume Next
        System.IO.File.Delete(s_MapFile)
    End Sub

    Private Function IsFileExists(ByVal s_MapFile As String) As Boolean
        On Error Resume Next
        Return System.IO.File.Exists(s_MapFile)
    End Function

    Private Function GetDomainFromUrl(ByVal s_Url)
        Dim p
        s_Url = LCase(s_Url)
        p = InStr(s_Url, "://")
        If p > 0 Then
            s_Url = Mid(s_Url, p + 3)
        End If
        p = InStr(s_Url, "/")
        If p > 0 Then
            s_Url = Left(s_Url, p - 1)
        End If
        p = InStr(s_Url, ":")
        If p > 0 Then
            s_Url = Left(s_Url, p - 1)
        End If
        GetDomainFromUrl = s_Url
    End Function

    Private Function IsFileNameFormat(ByVal s_Name)
        ' Rejects a leading dot and any slash, backslash, colon, *, ?, quote, angle bracket, pipe,
        ' CR, LF or tab.
        IsFileNameFormat = False
        If Left(s_Name, 1) = "." Then
            Exit Function
        End If
        If System.Text.RegularExpressions.Regex.IsMatch(s_Name, "[\/\\\:\*\?\""\<\>\|\r\n\t]+") Then
            Exit Function
        End If
        IsFileNameFormat = True
    End Function


    '*************************************************
    '** 名称: SaveToFileService
    '** 传入参数: s_SaveFileName 保存的文件名(不用路径)
    '*************************************************
    Private Function SaveToFileService(ByVal s_SaveFileName As String, ByRef o_err As Integer) As String
        ' The file already written to sUploadDir is passed by path to FileService.UploadFile,
        ' which also receives the request. A non-empty result is returned and the local copy is
        ' deleted. An empty string compares equal to Nothing here, so the local copy is then kept.
        Dim localPath As String

        If f_FileService Is Nothing Then
            f_FileService = New FileService
        End If

        '增加本地保存功能，保存在local_path
        localPath = sUploadDir + s_SaveFileName
        SaveToFileService = f_FileService.UploadFile(Request, "VALRELIO.WebEditor.UploadFile", "", localPath, "", "", o_err)
        '未产生错误时删除本地文件
        If SaveToFileService <> Nothing Then
            DelFile(localPath)
        End If
    End Function

#Region "发生错误，返回"
    Private Sub OutErr(ByVal nErrCode As Integer)
        ' Same output rule as OutScript: markup is skipped for LOCAL, and the response always
        ' ends.
        Dim Script
        Script = "parent.UploadError('" & "FileService ErrorCode:" & nErrCode & "')"
        If sAction <> "LOCAL" Then
            Response.Write("<script language=javascript>" & Script & "</s" & "cript>")
        End If
        Response.End()
    End Sub
#End Region

#Region "eWebEditor.config配置"
    Private Function GetValrelioEWebEditorContentPath() As String
        ' Relative URL path under which file-service uploads are reported;
        ' GetValrelioEWebEditorUploadDir reuses it as a folder path.
        Return "FileStorage/DataFiles/Temp/eWebEditor/uploadfiles/"
    End Function

    Private Function GetValrelioEWebEditorUploadDir() As String
        ' Goes three folders above the application base. If a config file named in the code exists
        ' there, its data subfolder is used; otherwise the application base is used. The content
        ' path, with separators converted, is appended and the folder is created if missing.
        Dim dataBasePath As String = String.Empty
        Dim webDir As DirectoryInfo = New DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory)
        If webDir.Exists Then
            webDir = webDir.Parent
            If webDir.Exists Then
                webDir = webDir.Parent
                If webDir.Exists Then
                    webDir = webDir.Parent
                    If webDir.Exists And File.Exists(Path.Combine(webDir.FullName, "valrelio.config")) Then
                        dataBasePath = Path.Combine(webDir.FullName, "data", "valrelio-default")
                    End If
                End If
            End If
        End If
        If dataBasePath = String.Empty Then
            dataBasePath = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        Dim uploadPath As Object = GetValrelioEWebEditorContentPath().Replace("/", Path.DirectorySeparatorChar)
        Dim fullUploadPath As Object = Path.Combine(dataBasePath, uploadPath)

        If Not (Directory.Exists(fullUploadPath)) Then
            Directory.CreateDirectory(fullUploadPath)
        End If
        Return fullUploadPath
    End Function
#End Region

End Class
