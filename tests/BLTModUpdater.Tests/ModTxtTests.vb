''' <summary>
''' Checks how BLTMod.LoadModTxt reads a mod.txt that GameFolder.AddMod writes into a mod folder,
''' and what name, update entries, dependencies and ModState come out of it. The cases are a full
''' file, update objects with no comma between them, unreadable JSON and a JSON null, a .git folder
''' with no updates listed, and a folder whose mod.txt was deleted.
''' </summary>
Public Class ModTxtTests
    Implements IDisposable

    Private ReadOnly Game As New GameFolder

    Public Sub Dispose() Implements IDisposable.Dispose
        Game.Dispose()
    End Sub

    <Fact>
    Public Sub LoadModTxtReadsNameAuthorUpdatesAndDependencies()
        Dim bltMod = Game.AddMod("MyMod", "{ ""name"" : ""My Mod"", ""author"" : ""Someone"",
            ""updates"" : [ { ""identifier"" : ""mymod"" } ],
            ""dependencies"" : [ ""libmod"", ""othermod"" ],
            ""persist_scripts"" : [ { ""global"" : ""MyModLoaded"", ""script_path"" : ""persist.lua"" } ] }")

        Assert.True(bltMod.LoadModTxt())

        Assert.Equal("My Mod", bltMod.Name)
        Assert.Equal("Someone", bltMod.Author)
        Dim info = bltMod.UpdateInfos("mymod")
        Assert.True(info.IsMainUpdate)
        Assert.True(info.Managed)
        Assert.Equal(Path.Combine(Game.Mods, "MyMod"), info.Path)
        Assert.Equal({"libmod", "othermod"}, bltMod.Dependencies.ToArray())
        Assert.True(bltMod.HasDependencies)
        Assert.Equal(ModState.Managed, bltMod.ModState)
        Assert.Equal("MyModLoaded", bltMod.ModTxt.PersistScripts.Single().Global)
    End Sub

    <Fact>
    Public Sub UpdateEntriesWithoutCommaAreReadThroughTheWorkaround()
        ' The two update objects have no comma between them and the second ends in a trailing
        ' comma; both are expected to load and the mod not to be Broken.
        Dim bltMod = Game.AddMod("Two", "{ ""name"" : ""Two"", ""updates"" : [ { ""identifier"" : ""first"" } { ""identifier"" : ""second"", ""display_name"" : ""The second"", } ] }")

        Assert.True(bltMod.LoadModTxt())

        Assert.Equal({"first", "second"}, bltMod.UpdateInfos.Keys.OrderBy(Function(x) x).ToArray())
        Assert.Equal("The second", bltMod.UpdateInfos("second").Name)
        Assert.NotEqual(ModState.Broken, bltMod.ModState)
    End Sub

    <Fact>
    Public Sub UnreadableJsonMakesTheModBroken()
        Dim bltMod = Game.AddMod("Bad", "{ ""name"" : ""Bad"", ""updates"" : [ { ""identifier"" ")

        Assert.False(bltMod.LoadModTxt())

        Assert.Equal(ModState.Broken, bltMod.ModState)
        ' Name is expected to read Bad even though the JSON could not be parsed.
        Assert.Equal("Bad", bltMod.Name)

        ' A JSON null reads without an error but holds no mod.
        Dim nullMod = Game.AddMod("Null", "null")
        Assert.False(nullMod.LoadModTxt())
        Assert.Equal(ModState.Broken, nullMod.ModState)
    End Sub

    <Fact>
    Public Sub GitFolderWithoutUpdatesGetsTheGitUpdateInfo()
        Dim bltMod = Game.AddMod("GitMod", "{ ""name"" : ""Git Mod"" }")
        Directory.CreateDirectory(Path.Combine(Game.Mods, "GitMod", ".git"))

        Assert.True(bltMod.LoadModTxt())

        Dim info = Assert.Single(bltMod.UpdateInfos.Values)
        ' With no updates listed, there is exactly one entry, whose identifier is the folder name
        ' followed by -git.
        Assert.Equal("GitMod-git", info.Identifier)
        Assert.True(info.IsGitRepo)
        Assert.Equal(ModUpdateInfoState.GitManaged, info.UpdateState)
        Assert.Equal(ModState.Managed, bltMod.ModState)
    End Sub

    <Fact>
    Public Sub ModWithoutModTxtDoesNotLoad()
        Dim bltMod = Game.AddMod("Gone", "{}")
        ' AddMod writes a mod.txt, so it is deleted afterwards to leave a mod folder without one.
        File.Delete(Path.Combine(Game.Mods, "Gone", "mod.txt"))

        Assert.False(bltMod.LoadModTxt())
        Assert.False(bltMod.ModTxtExists)
    End Sub
End Class
