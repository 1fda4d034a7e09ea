Option Explicit On

Imports System.Reflection
Imports System.Web
''' <summary>
''' Calls into the file-storage assembly by name at runtime, so that assembly is not needed at
''' compile time. Members on Object values are late bound, so a renamed member fails only when the
''' line runs.
''' </summary>
Public Class FileService
    ''' <summary>
    ''' ServiceCore assembly 名称
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_SERVICE_ASSEMBLY As String = "GTP.Services.FileService.Core"

    ''' <summary>
    ''' ServiceCore client 命名空间
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_SERVICE_CLIENT As String = "GTP.Services.FileService.Core.Client."

    ''' <summary>
    ''' Service Core Client 工厂
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_SERVICE_CLIENT_FACTORY As String = "GTP.Services.FileService.Core.Client.FileServiceClientFactory"

    ''' <summary>
    ''' 上传文件参数
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_SERVICE_UPLOAD_FILE_PARAMETER_INFO As String = "GTP.Services.FileService.Core.Client.UploadFileParameterInfo"

    ''' <summary>
    ''' 下载文件参数
    ''' </summary>
    ''' <remarks></remarks>
    Private Const FILE_SERVICE_DOWNLOAD_FILE_PARAMETER_INFO As String = "GTP.Services.FileService.Core.Client.DownloadFileParameterInfo"

    ''' <summary>
    ''' Service Core Client 接口
    ''' </summary>
    ''' <remarks></remarks>
    Private Const INTERFACE_FILE_SERVICE_CLIENT As String = "IFileServiceClient"

    ''' <summary>
    ''' 生成客户端的方法名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const METHOD_CREATE_CLIENT As String = "CreateClient"

    ''' <summary>
    ''' 上传文件的方法名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const METHOD_UPLOAD_FILE As String = "UploadFile"

    ''' <summary>
    ''' 下载文件的方法名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const METHOD_GET_DOWNLOAD_URL As String = "GetDownloadUrl"

    ''' <summary>
    ''' 反射加载的 Assembly
    ''' </summary>
    ''' <remarks></remarks>
    Private _fileService As Assembly

    ''' <summary>
    ''' Client 工厂实例
    ''' </summary>
    ''' <remarks></remarks>
    Private _fileServiceClient As Object

    ''' <summary>
    ''' IFileServiceClient 的 Type
    ''' </summary>
    ''' <remarks></remarks>
    Private _fileServiceClientInterface As Type

    ''' <summary>
    ''' 错误码（0 表示没有错误,100-199为初始化的错误、200-299为上传文件的错误、300-399为下载文件的错误）
    ''' </summary>
    ''' <remarks></remarks>
    Private _errCode As Integer = 0

    ''' <summary>
    ''' 是否已经初始化（Init() 只会实质性的执行一次）
    ''' </summary>
    ''' <remarks></remarks>
    Private _initialized As Boolean = False

    ''' <summary>
    ''' 初始化 Assembly、创建客户端、检测 client type
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Init()
        '如果已经初始化，则直接返回
        If _initialized Then
            ' Init does its work at most once per instance. The Finally block marks it done even
            ' after a failure, so it never retries, and every later call sees the same _errCode.
            Return
        End If
        '初始化
        Try
            '反射加载 ServiceCore assembly
            _fileService = AppDomain.CurrentDomain.Load(FILE_SERVICE_ASSEMBLY)
            '如果没有加载到 assembly
            If _fileService Is Nothing Then
                ' A missing assembly normally throws FileNotFoundException and is recorded as 101
                ' below, not here.
                _errCode = 102
                Return
            End If
            '获取客户端工厂 Type
            Dim fileServiceClientFactoryType As Type = _fileService.GetType(FILE_SERVICE_CLIENT_FACTORY)
            '如果没有获取到客户端工厂 Type
            If fileServiceClientFactoryType Is Nothing Then
                ' Assembly.GetType returns Nothing for an unknown type name instead of throwing.
                _errCode = 103
                Return
            End If
            '获取生成客户端的方法
            Dim createClientMethodInfo As MethodInfo = fileServiceClientFactoryType.GetMethod(METHOD_CREATE_CLIENT)
            '如果没有获取到生成客户端的方法
            If createClientMethodInfo Is Nothing Then
                ' GetMethod matches by name only. If the name is overloaded it throws
                ' AmbiguousMatchException, which is recorded as 100.
                _errCode = 104
                Return
            End If
            '生成客户端
            _fileServiceClient = createClientMethodInfo.Invoke(Nothing, New Object() {})
            '如果创建客户端失败
            If _fileServiceClient Is Nothing Then
                ' The Invoke call above passes no target and no arguments, so CreateClient must be
                ' static and take no parameters.
                _errCode = 105
                Return
            End If
            '获取 IFileServiceClient 的 Type
            _fileServiceClientInterface = _fileServiceClient.GetType().GetInterface(INTERFACE_FILE_SERVICE_CLIENT)
            '如果没有获取到 IFileServiceClient 的 Type
            If _fileServiceClientInterface Is Nothing Then
                ' GetInterface matches the simple name, so the interface's namespace is not
                ' checked.
                _errCode = 106
                Return
            End If
        Catch ex As System.IO.FileNotFoundException '没有找到程序集
            ' A missing assembly only sets the code, and the caller sees it through errCode.
            _errCode = 101
        Catch ex As Exception
            ' Any other failure raises an Err, and later calls on this instance then return 100
            ' without raising.
            _errCode = 100
            Err.Raise(_errCode)
        Finally
            '设置已经初始化的标识
            _initialized = True
        End Try
    End Sub

    ''' <summary>
    ''' 上传文件
    ''' </summary>
    ''' <param name="request">HttpRequest</param>
    ''' <param name="appNamespace">应用命名空间</param>
    ''' <param name="fieldName">表单的名称</param>
    ''' <param name="fileName">文件名称</param>
    ''' <param name="fileExtentAttribute">文件的拓展属性</param>
    ''' <param name="fileDesc">文件的描述</param>
    ''' <param name="errCode">错误码（0 表示没有错误,100-199为初始化的错误、200-299为上传文件的错误、300-399为下载文件的错误）</param>
    ''' <returns>下载地址</returns>
    ''' <remarks></remarks>
    Public Function UploadFile(ByRef request As System.Web.HttpRequest, ByRef appNamespace As String, ByRef fieldName As String, ByRef fileName As String, ByRef fileExtentAttribute As String, ByRef fileDesc As String, ByRef errCode As Integer) As String
        '如果没有初始化、创建客户端、检查 client type，则调用一下
        Init()
        '如果初始化、创建客户端、检查 client type 的过程中有错误
        If _errCode <> 0 Then
            ' Copies the stored init error into the caller's ByRef errCode.
            errCode = _errCode
            Return Nothing
        End If
        '创建上传文件参数实例
        Dim uploadFileParameterInfo As Object = _fileService.CreateInstance(FILE_SERVICE_UPLOAD_FILE_PARAMETER_INFO)
        '如果创建上传文件参数实例失败
        If uploadFileParameterInfo Is Nothing Then
            ' CreateInstance returns Nothing when the type is absent. The type needs a public
            ' parameterless constructor.
            errCode = 201
            Return Nothing
        End If
        '设置参数
        uploadFileParameterInfo.AppNamespace = appNamespace
        ' These property names must match the parameter type exactly, since they are resolved at
        ' runtime.
        uploadFileParameterInfo.FieldName = fieldName
        uploadFileParameterInfo.FileName = fileName
        uploadFileParameterInfo.FileExtentAttribute = fileExtentAttribute
        uploadFileParameterInfo.FileDesc = fileDesc
        '获取上传文件的方法
        Dim uploadFileMethodInfo As MethodInfo = _fileServiceClientInterface.GetMethod(METHOD_UPLOAD_FILE)
        ' The method is looked up on the interface and invoked on the client instance that
        ' implements it.
        If uploadFileMethodInfo Is Nothing Then
            errCode = 202
            Return Nothing
        End If
        Try
            '执行上传
            Dim uploadFileResultInfo As Object = uploadFileMethodInfo.Invoke(_fileServiceClient, New Object() {uploadFileParameterInfo})
            If uploadFileResultInfo Is Nothing Then
                errCode = 203
                Return Nothing
            End If
            Dim sWebDownload As String = ""
            ' When IsSuccess is false, the result is an empty string and errCode stays 0. Callers
            ' must check for the empty string as well as errCode.
            If uploadFileResultInfo.IsSuccess Then
                Dim sScriptName As Object = request.ServerVariables("SCRIPT_NAME")
                ' For example, SCRIPT_NAME "/ed/upload.aspx" with Id 5 gives
                ' "/ed/download.aspx?Id=5&ViewGuid=…&EditGuid=…". Replace changes every "upload."
                ' and is case-sensitive.
                sWebDownload = Replace(sScriptName, "upload.", "download.") & "?Id=" & uploadFileResultInfo.Data.Id & "&ViewGuid=" & uploadFileResultInfo.Data.ViewGuid & "&EditGuid=" & uploadFileResultInfo.Data.EditGuid
            End If
            Return sWebDownload
        Catch ex As Exception
            errCode = 200
            Err.Raise(errCode)
        End Try
    End Function

    ''' <summary>
    ''' 下载文件
    ''' </summary>
    ''' <param name="request">HttpRequest</param>
    ''' <param name="errCode">错误码（0 表示没有错误,100-199为初始化的错误、200-299为上传文件的错误、300-399为下载文件的错误）</param>
    ''' <returns>下载地址</returns>
    ''' <remarks></remarks>
    Public Function DownloadFile(ByRef request As HttpRequest, ByRef errCode As Integer) As String
        '如果没有初始化、创建客户端、检查 client type，则调用一下
        Init()
        '如果初始化、创建客户端、检查 client type 的过程中有错误
        If _errCode <> 0 Then
            errCode = _errCode
            Return Nothing
        End If
        '创建下载文件参数实例
        Dim downloadFileParameterInfo As Object = _fileService.CreateInstance(FILE_SERVICE_DOWNLOAD_FILE_PARAMETER_INFO)
        '如果创建下载文件参数实例失败
        If downloadFileParameterInfo Is Nothing Then
            errCode = 301
            Return Nothing
        End If
        '设置参数
        downloadFileParameterInfo.Id = request.Params("Id")
        ' Params searches the query string, form, cookies and server variables. An absent key
        ' gives Nothing. EditGuid is not sent.
        downloadFileParameterInfo.ViewGuid = request.Params("ViewGuid")
        '获取下载文件的方法
        Dim downloadFileMethodInfo As MethodInfo = _fileServiceClientInterface.GetMethod(METHOD_GET_DOWNLOAD_URL)
        If downloadFileMethodInfo Is Nothing Then
            errCode = 302
            Return Nothing
        End If
        Try
            '获取下载地址
            Dim downloadFileResultInfo As Object = downloadFileMethodInfo.Invoke(_fileServiceClient, New Object() {downloadFileParameterInfo})
            ' The service's return value is handed back as the download address.
            Return downloadFileResultInfo
        Catch ex As Exception
            errCode = 300
            Err.Raise(errCode)
        End Try
    End Function

End Class
