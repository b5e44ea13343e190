' Thin wrappers over the Visual Basic FileSystem class that pick the file or the directory form of
' copy, delete and exists. Each overload without isDir probes the path through IsDirectory and
' forwards to the explicit overload.
Imports Microsoft.VisualBasic.FileIO

Public Class FSUtils
    Public Shared Sub Copy(source As String, target As String, overwrite As Boolean)
        Copy(source, target, IsDirectory(source), overwrite)
    End Sub

    Public Shared Sub Copy(source As String, target As String, isDir As Boolean, overwrite As Boolean)
        If isDir Then
            FileSystem.CopyDirectory(source, target, overwrite)
        Else
            FileSystem.CopyFile(source, target, overwrite)
        End If
    End Sub

    Public Shared Sub Delete(path As String)
        Delete(path, IsDirectory(path))
    End Sub

    Public Shared Sub Delete(path As String, isDir As Boolean)
        If isDir Then
            ' DeleteAllContents removes nested files and subdirectories instead of failing on a
            ' non-empty directory.
            FileSystem.DeleteDirectory(path, DeleteDirectoryOption.DeleteAllContents)
        Else
            FileSystem.DeleteFile(path)
        End If
    End Sub

    ''' <summary>
    ''' IsDirectory reads attributes, which throws when the path does not exist. Callers that may
    ''' pass a missing path should use the two-argument overload, as BLTModUpdateInfo does.
    ''' </summary>
    Public Shared Function Exists(path As String) As Boolean
        Return Exists(path, IsDirectory(path))
    End Function

    Public Shared Function Exists(path As String, isDir As Boolean) As Boolean
        If isDir Then
            Return FileSystem.DirectoryExists(path)
        Else
            Return FileSystem.FileExists(path)
        End If
    End Function

    Public Shared Function IsDirectory(path As String) As Boolean
        Return (IO.File.GetAttributes(path) And IO.FileAttributes.Directory) = IO.FileAttributes.Directory
    End Function
End Class
