Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The game's update hashes, hex in lower case: a file is the SHA-256 of the text of its bytes'
''' SHA-256, and a folder the SHA-256 of its files' SHA-256 texts joined in path order.
''' </summary>
Public Class HashUtils
    Public Shared Function HashDirectory(path As String) As String
        ' Files are ordered by their lower-cased path below the folder, with '/' separators.
        Dim files = IO.Directory.GetFiles(path, "*", IO.SearchOption.AllDirectories).
            OrderBy(Function(x) IO.Path.GetRelativePath(path, x).Replace("\", "/").ToLowerInvariant(), StringComparer.Ordinal)
        Dim hashes As New StringBuilder
        For Each file As String In files
            hashes.Append(Hash(IO.File.ReadAllBytes(file)))
        Next
        Return Hash(Encoding.UTF8.GetBytes(hashes.ToString()))
    End Function

    Public Shared Function HashFile(path As String) As String
        Return Hash(Encoding.UTF8.GetBytes(Hash(IO.File.ReadAllBytes(path))))
    End Function

    Private Shared Function Hash(data As Byte()) As String
        Return Convert.ToHexString(SHA256.HashData(data)).ToLowerInvariant()
    End Function
End Class
