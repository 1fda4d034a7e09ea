' Stand-in for the platform's file service, which is not had here. It keeps each uploaded file in
' FileStore/ under the application's folder, named by a new ViewGuid, and records
' Id|ViewGuid|EditGuid|stored name a line in FileStore/index.txt, so that any later client finds it.
Namespace GTP.Services.FileService.Core.Client

    Public Interface IFileServiceClient
        Function UploadFile(ByVal parameter As UploadFileParameterInfo) As UploadFileResultInfo
        Function GetDownloadUrl(ByVal parameter As DownloadFileParameterInfo) As String
    End Interface

    Public Class FileServiceClientFactory
        Public Shared Function CreateClient() As IFileServiceClient
            Return New FileServiceClient()
        End Function
    End Class

    Public Class UploadFileParameterInfo
        Public Property AppNamespace As String
        Public Property FieldName As String
        Public Property FileName As String
        Public Property FileExtentAttribute As String
        Public Property FileDesc As String
    End Class

    Public Class DownloadFileParameterInfo
        Public Property Id As String
        Public Property ViewGuid As String
    End Class

    Public Class UploadFileDataInfo
        Public Property Id As String
        Public Property ViewGuid As String
        Public Property EditGuid As String
    End Class

    Public Class UploadFileResultInfo
        Public Property IsSuccess As Boolean
        Public Property Data As UploadFileDataInfo
    End Class

    Friend Class FileServiceClient
        Implements IFileServiceClient

        Private Const STORE_FOLDER As String = "FileStore"
        Private Shared ReadOnly IndexLock As New Object()

        Private Shared ReadOnly Property StoreFolder As String
            Get
                Return Path.Combine(HttpRuntime.AppDomainAppPath, STORE_FOLDER)
            End Get
        End Property

        Private Shared ReadOnly Property IndexFile As String
            Get
                Return Path.Combine(StoreFolder, "index.txt")
            End Get
        End Property

        Public Function UploadFile(ByVal parameter As UploadFileParameterInfo) As UploadFileResultInfo Implements IFileServiceClient.UploadFile
            Dim result As New UploadFileResultInfo()
            If Not File.Exists(parameter.FileName) Then Return result
            Dim data As New UploadFileDataInfo With {.Id = Guid.NewGuid().ToString("N"), .ViewGuid = Guid.NewGuid().ToString("N"), .EditGuid = Guid.NewGuid().ToString("N")}
            Dim storedName As String = data.ViewGuid & Path.GetExtension(parameter.FileName)
            SyncLock IndexLock
                Directory.CreateDirectory(StoreFolder)
                File.Copy(parameter.FileName, Path.Combine(StoreFolder, storedName))
                File.AppendAllText(IndexFile, String.Join("|", data.Id, data.ViewGuid, data.EditGuid, storedName) & vbLf)
            End SyncLock
            result.Data = data
            result.IsSuccess = True
            Return result
        End Function

        Public Function GetDownloadUrl(ByVal parameter As DownloadFileParameterInfo) As String Implements IFileServiceClient.GetDownloadUrl
            If Not File.Exists(IndexFile) Then Return Nothing
            For Each sLine As String In File.ReadAllLines(IndexFile)
                Dim aRecord() As String = sLine.Split("|"c)
                If aRecord(0) = parameter.Id AndAlso aRecord(1) = parameter.ViewGuid Then
                    Return VirtualPathUtility.AppendTrailingSlash(HttpRuntime.AppDomainAppVirtualPath) & STORE_FOLDER & "/" & aRecord(3)
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
