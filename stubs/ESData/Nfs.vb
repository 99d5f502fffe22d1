' Stands in for the maker's network file store client (ClESNfs_x64): the server's NFS disk is a folder, named by
' the line "Nfs=path" of ESData.ini beside this library (default: the folder "nfs" beside the store). Remote
' paths are "/"-separated and relative to that folder.
Imports System.IO

Namespace ClESNfs_x64
    Public Class ESNfsClient
        Private m_root As String

        Public Property ErrDescription As String = ""

        ''' <summary>The disk's folder, made when missing.</summary>
        Public ReadOnly Property Root As String
            Get
                If m_root Is Nothing Then
                    Dim store = Path.GetFullPath(ESIntefaces.DBHelper.StorePath)
                    m_root = Path.Combine(Path.GetDirectoryName(store), "nfs")
                    Dim ini = Path.Combine(Path.GetDirectoryName(New Uri(GetType(ESNfsClient).Assembly.CodeBase).LocalPath), "ESData.ini")
                    If File.Exists(ini) Then
                        For Each line In File.ReadAllLines(ini)
                            If line.StartsWith("Nfs=", StringComparison.OrdinalIgnoreCase) Then m_root = Path.Combine(Path.GetDirectoryName(ini), line.Substring(4).Trim())
                        Next
                    End If
                    Directory.CreateDirectory(m_root)
                End If
                Return m_root
            End Get
        End Property

        ''' <summary>The local path of a remote path; an error when it leads out of the disk.</summary>
        Public Function LocalPath(ByVal remotePath As String) As String
            Dim full = Path.GetFullPath(Path.Combine(Root, CStr(If(remotePath, "")).Replace("\", "/").TrimStart("/"c)))
            If Not (full & Path.DirectorySeparatorChar).StartsWith(Path.GetFullPath(Root) & Path.DirectorySeparatorChar) Then Throw New IOException(remotePath & " is not on the disk")
            Return full
        End Function

        ''' <summary>Folders (and files with showFile) under the root, one remote path a line, folders ending in "/".</summary>
        Public Function ListDir(ByVal showFile As Boolean, ByVal includeSub As Boolean) As String
            Dim lines As New List(Of String)
            ListFolder(Root, showFile, includeSub, lines)
            Return String.Join(vbLf, lines)
        End Function
        Private Sub ListFolder(ByVal dir As String, ByVal showFile As Boolean, ByVal includeSub As Boolean, ByVal lines As List(Of String))
            For Each d In Directory.GetDirectories(dir).OrderBy(Function(x) x)
                lines.Add(Remote(d) & "/")
                If includeSub Then ListFolder(d, showFile, includeSub, lines)
            Next
            If showFile Then lines.AddRange(Directory.GetFiles(dir).OrderBy(Function(x) x).Select(Function(f) Remote(f)))
        End Sub
        Private Function Remote(ByVal local As String) As String
            Return "/" & local.Substring(Path.GetFullPath(Root).Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c)
        End Function

        Public Function CreateFolder(ByVal remoteFolder As String) As Boolean
            Return Run(Sub() Directory.CreateDirectory(LocalPath(remoteFolder)))
        End Function
        Public Function UploadFile(ByVal localFile As String, ByVal remoteFolder As String) As Boolean
            Return Run(Sub()
                           Dim dest = LocalPath(remoteFolder)
                           Directory.CreateDirectory(dest)
                           File.Copy(localFile, Path.Combine(dest, Path.GetFileName(localFile)), True)
                       End Sub)
        End Function
        Public Function UploadFolder(ByVal localFolder As String, ByVal remoteFolder As String) As Boolean
            Return Run(Sub() CopyFolder(localFolder, Path.Combine(LocalPath(remoteFolder), Path.GetFileName(localFolder.TrimEnd(Path.DirectorySeparatorChar)))))
        End Function
        Public Function DownloadFile(ByVal remoteFile As String, ByVal localFolder As String, ByVal newFileName As String) As Boolean
            Return Run(Sub()
                           Dim src = LocalPath(remoteFile)
                           Directory.CreateDirectory(localFolder)
                           File.Copy(src, Path.Combine(localFolder, If(String.IsNullOrEmpty(newFileName), Path.GetFileName(src), newFileName)), True)
                       End Sub)
        End Function
        Public Function DownloadFolder(ByVal remoteFolder As String, ByVal localFolder As String) As Boolean
            Return Run(Sub()
                           Dim src = LocalPath(remoteFolder)
                           CopyFolder(src, Path.Combine(localFolder, Path.GetFileName(src)))
                       End Sub)
        End Function

        Private Shared Sub CopyFolder(ByVal src As String, ByVal dest As String)
            If Not Directory.Exists(src) Then Throw New DirectoryNotFoundException(src)
            Directory.CreateDirectory(dest)
            For Each f In Directory.GetFiles(src)
                File.Copy(f, Path.Combine(dest, Path.GetFileName(f)), True)
            Next
            For Each d In Directory.GetDirectories(src)
                CopyFolder(d, Path.Combine(dest, Path.GetFileName(d)))
            Next
        End Sub
        Private Function Run(ByVal action As Action) As Boolean
            ErrDescription = ""
            Try
                action()
                Return True
            Catch ex As Exception
                ErrDescription = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
