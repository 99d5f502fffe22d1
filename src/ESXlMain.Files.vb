Imports ClESNfs_x64

''' <summary>
''' The server's network file store (NFS disk).
''' </summary>
Partial Public Class ESXlMain
    ''' <summary>
    ''' Passes NFS disk requests from the add-in's public entry points to one ESNfsClient, held in
    ''' m_nfs for the life of the object. The transfer and folder methods call the client and report
    ''' through NfsResult, which copies the client's ErrDescription into errMsg on failure and
    ''' returns the client's Boolean unchanged. Listing works differently: it catches any exception
    ''' and returns an empty string with the message in errMsg. Opening a disk first makes sure the
    ''' remote folder exists and only then asks the client for its local path.
    ''' </summary>
    Private m_nfs As New ESNfsClient

    ''' <summary>
    ''' 打开网络磁盘的目录remotePath(不存在时建立): op返回其本地路径
    ''' </summary>
    Public Sub NFS_OpenDisk(ByRef op As String, ByRef errMsg As String, ByVal remotePath As String)
        ' The folder is created before LocalPath is asked for, so op is set only when creation
        ' succeeds; on failure op keeps whatever the caller passed in.
        If m_nfs.CreateFolder(remotePath) Then
            op = m_nfs.LocalPath(remotePath)
        Else
            errMsg = m_nfs.ErrDescription
        End If
    End Sub

    ''' <summary>
    ''' 网络磁盘的目录(showFile时含文件, includeSub时含子目录), 每行一个
    ''' </summary>
    Public Function NFS_listRemoteDir(ByVal showFile As Boolean, ByVal includeSub As Boolean, ByRef errMsg As String) As String
        Try
            Return m_nfs.ListDir(showFile, includeSub)
        Catch ex As Exception
            ' Instead of throwing, any exception from ListDir becomes an empty result, with its
            ' message in errMsg.
            errMsg = ex.Message
            Return ""
        End Try
    End Function

    Public Function NFS_uploadFolder(ByVal localFolder As String, ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
        Return NfsResult(m_nfs.UploadFolder(localFolder, remoteFolder), errMsg)
    End Function

    Public Function NFS_uploadFile(ByVal localFile As String, ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
        Return NfsResult(m_nfs.UploadFile(localFile, remoteFolder), errMsg)
    End Function

    Public Function NFS_downloadFolder(ByVal remoteFolder As String, ByVal localFolder As String, ByRef errMsg As String) As Boolean
        Return NfsResult(m_nfs.DownloadFolder(remoteFolder, localFolder), errMsg)
    End Function

    Public Function NFS_downloadFile(ByVal remoteFile As String, ByVal localFolder As String, ByVal newFileName As String, ByRef errMsg As String) As Boolean
        Return NfsResult(m_nfs.DownloadFile(remoteFile, localFolder, newFileName), errMsg)
    End Function

    Public Function NFS_createRemoteFolder(ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
        Return NfsResult(m_nfs.CreateFolder(remoteFolder), errMsg)
    End Function

    Private Function NfsResult(ByVal ok As Boolean, ByRef errMsg As String) As Boolean
        ' errMsg is written only on failure, so a successful call leaves any earlier message in
        ' the caller's variable as it was.
        If Not ok Then errMsg = m_nfs.ErrDescription
        Return ok
    End Function
End Class
