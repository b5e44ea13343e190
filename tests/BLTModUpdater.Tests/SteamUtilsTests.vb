''' <summary>
''' A Steam folder with one extra library that holds the game and one listed library that is gone.
''' </summary>
Public Class SteamUtilsTests
    Implements IDisposable

    ''' <summary>
    ''' A random name under the temp folder keeps each test instance's files apart; Dispose deletes
    ''' the whole Root.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "bltmu-" & Path.GetRandomFileName())
    Private ReadOnly Steam As String = Path.Combine(Root, "Steam")
    Private ReadOnly Library As String = Path.Combine(Root, "Library")
    Private ReadOnly Game As String = Path.Combine(Library, "SteamApps", "common", "PAYDAY 2 folder")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Steam, "SteamApps"))
        Directory.CreateDirectory(Game)
        ' The vdf holds a comment line, a non-numbered key, Library, and a Gone path that is never
        ' created; only Steam and Library are expected back.
        File.WriteAllText(Path.Combine(Steam, "SteamApps", "libraryfolders.vdf"),
            $"""LibraryFolders""
{{
	// extra libraries
	""TimeNextStatsReport""		""1700000000""
	""1""		""{Library}""
	""2""		""{Path.Combine(Root, "Gone")}""
}}")
        ' The installdir names the game folder under the library's SteamApps/common, and the file
        ' name carries the same id that FindGame passes.
        File.WriteAllText(Path.Combine(Library, "SteamApps", "appmanifest_218620.acf"),
            """AppState""
{
	""appid""		""218620""
	""name""		""PAYDAY 2""
	""UserConfig""
	{
		""language""		""english""
	}
	""installdir""		""PAYDAY 2 folder""
}")
        File.WriteAllText(Path.Combine(Game, "payday2_win32_release.exe"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Function FindGame() As String
        Return SteamUtils.GetGamePath(SteamUtils.GetLibraryFolders(Steam), 218620, "PAYDAY 2", "payday2_win32_release.exe")
    End Function

    <Fact>
    Public Sub FindsTheGameInTheLibraryNamedByItsManifest()
        ' The Steam folder itself comes first, then the extra library that exists.
        Assert.Equal({Steam, Library}, SteamUtils.GetLibraryFolders(Steam))
        Assert.Equal(Game, FindGame())
    End Sub

    <Fact>
    Public Sub MissingManifestGameFolderOrExeIsAnApplicationException()
        ' Each step removes one more piece, going from the exe up to the manifest, so each error
        ' message is checked while everything above it is still in place.
        File.Delete(Path.Combine(Game, "payday2_win32_release.exe"))
        Assert.Contains("payday2_win32_release.exe not found", Assert.Throws(Of ApplicationException)(AddressOf FindGame).Message)

        Directory.Delete(Game, True)
        Assert.Contains("Invalid path", Assert.Throws(Of ApplicationException)(AddressOf FindGame).Message)

        File.Delete(Path.Combine(Library, "SteamApps", "appmanifest_218620.acf"))
        Assert.Contains("No app-manifest file", Assert.Throws(Of ApplicationException)(AddressOf FindGame).Message)
    End Sub
End Class
