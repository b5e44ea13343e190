''' <summary>
''' Expected values were computed with sha256sum: a file is sha256 of its sha256 text, and a folder
''' sha256 of its files' sha256 texts in lower-cased path order.
''' </summary>
Public Class HashUtilsTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "bltmu-" & Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "sub"))
        File.WriteAllText(Path.Combine(Folder, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(Folder, "B.txt"), "beta")
        File.WriteAllText(Path.Combine(Folder, "sub", "c.txt"), "gamma")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub HashFileHashesTheTextOfTheFilesHash()
        Assert.Equal("d737ee39d491e9c549554eb236a0c2281d9d6ed4e9baea35d3f2e6750579b450", HashUtils.HashFile(Path.Combine(Folder, "a.txt")))
    End Sub

    <Fact>
    Public Sub HashDirectoryJoinsFileHashesInLowerCasedPathOrder()
        ' Ordinal order of the names as written would put B.txt first.
        Assert.Equal("dc687059601f85648b4447d3bb072a70cacc5b056d31af3e863209b7a0ab7700", HashUtils.HashDirectory(Folder))
    End Sub

    <Fact>
    Public Sub FolderWithOneFileHashesLikeThatFile()
        Assert.Equal(HashUtils.HashFile(Path.Combine(Folder, "sub", "c.txt")), HashUtils.HashDirectory(Path.Combine(Folder, "sub")))
    End Sub
End Class
