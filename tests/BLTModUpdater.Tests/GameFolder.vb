''' <summary>
''' A game folder made for one test, with the mods, temp and downloads folders the program uses;
''' removed on Dispose.
''' </summary>
Public Class GameFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "bltmu-" & Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Mods)
        Directory.CreateDirectory(Temp)
        Directory.CreateDirectory(Downloads)
    End Sub

    Public ReadOnly Property Mods As String
        Get
            Return Path.Combine(Root, "mods")
        End Get
    End Property

    Public ReadOnly Property Temp As String
        Get
            Return Path.Combine(Root, "_BLTModUpdater")
        End Get
    End Property

    Public ReadOnly Property Downloads As String
        Get
            Return Path.Combine(Mods, "downloads")
        End Get
    End Property

    ''' <summary>Writes mods/name/mod.txt and returns the mod as BLTModManager makes it.</summary>
    Public Function AddMod(name As String, modTxt As String) As BLTMod
        Dim folder = Path.Combine(Mods, name)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "mod.txt"), modTxt)
        Return New BLTMod(Root, Mods, New FileInfo(Path.Combine(folder, "mod.txt")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub
End Class
