' On load, asks FileService for a download address built from the request's Id and ViewGuid
' parameters and redirects there, answering 404 if an error code is set or no address comes back.
Imports System.Web

Public Class download_aspx
    Inherits System.Web.UI.Page

    '''<summary>
    '''Web 表单设计器所必需的。
    '''</summary>
    '''<remarks></remarks>
    Private designerPlaceholderDeclaration As System.Object

    Dim fileService As FileService

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: 该方法调用是 Web 表单设计器所必需的。
        '不要使用代码编辑器修改它。
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A new instance per request means FileService's one-time Init runs again on every page
        ' load.
        fileService = New FileService()
        Dim errCode As Integer = 0
        Dim result As String = Nothing
        '下载文件
        result = fileService.DownloadFile(Request, errCode)
        '没有下载地址时返回 404
        If errCode <> 0 Or result Is Nothing Then
            Response.StatusCode = 404
            Exit Sub
        End If
        '跳转
        Response.Redirect(result)
    End Sub

End Class
