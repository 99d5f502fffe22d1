Partial Public Class ESXlMain

    Public Sub NFS_OpenDisk(ByRef op As String, ByRef errMsg As String, ByVal remotePath As String)
    End Sub

    Public Function NFS_listRemoteDir(ByVal showFile As Boolean, ByVal includeSub As Boolean, ByRef errMsg As String) As String
        Return ""
    End Function

    Public Function NFS_uploadFolder(ByVal localFolder As String, ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
    End Function

    Public Function NFS_uploadFile(ByVal localFile As String, ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
    End Function

    Public Function NFS_downloadFolder(ByVal remoteFolder As String, ByVal localFolder As String, ByRef errMsg As String) As Boolean
    End Function

    Public Function NFS_downloadFile(ByVal remoteFile As String, ByVal localFolder As String, ByVal newFileName As String, ByRef errMsg As String) As Boolean
    End Function

    Public Function NFS_createRemoteFolder(ByVal remoteFolder As String, ByRef errMsg As String) As Boolean
    End Function
End Class
