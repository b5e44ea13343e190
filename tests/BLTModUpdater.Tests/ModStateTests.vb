''' <summary>
''' BLTModUpdateInfo's rules and BLTMod.ModState's precedence. Install paths here name folders that
''' do not exist.
''' </summary>
Public Class ModStateTests
    Implements IDisposable

    Private ReadOnly Game As New GameFolder

    Public Sub Dispose() Implements IDisposable.Dispose
        Game.Dispose()
    End Sub

    Private Function LoadedMod(name As String, updates As String) As BLTMod
        ' Doubled braces are literal braces in the interpolated string, so the updates text is
        ' spliced in as the body of the JSON updates array.
        Dim bltMod = Game.AddMod(name, $"{{ ""name"" : ""{name}"", ""updates"" : [ {updates} ] }}")
        ' Asserting the load here makes a mod.txt parse failure fail the test at setup, not in a
        ' later assertion.
        Assert.True(bltMod.LoadModTxt())
        Return bltMod
    End Function

    <Fact>
    Public Sub UpdateInfoRules()
        ' Four entries, one per rule: main has no extra keys, file names a hash_file, and crit and
        ' plain differ only in critical, so comparing their Managed values isolates that flag.
        Dim bltMod = LoadedMod("Rules", "{ ""identifier"" : ""main"" },
            { ""identifier"" : ""file"", ""hash_file"" : ""./mods/Rules/missing.txt"" },
            { ""identifier"" : ""crit"", ""critical"" : true, ""install_dir"" : ""mods"", ""install_folder"" : ""Missing"" },
            { ""identifier"" : ""plain"", ""install_dir"" : ""mods"", ""install_folder"" : ""Missing"" }")
        Dim infos = bltMod.UpdateInfos

        ' Only an entry without hash_file and install paths is the main update, on the mod's folder.
        Assert.True(infos("main").IsMainUpdate)
        ' A main update's Path is the mod's own folder under Mods.
        Assert.Equal(Path.Combine(Game.Mods, "Rules"), infos("main").Path)
        Assert.False(infos("file").IsMainUpdate)
        Assert.False(infos("file").IsDir)
        Assert.False(infos("crit").IsMainUpdate)
        ' Critical entries start unmanaged; others start managed.
        Assert.False(infos("crit").Managed)
        Assert.Equal(ModUpdateInfoState.Unmanaged, infos("crit").UpdateState)
        Assert.True(infos("plain").Managed)
        ' Without host URLs the public service's are built from the identifier.
        Assert.Equal("https://api.paydaymods.com/updates/retrieve/?mod[0]=main", infos("main").RequestURL)
        Assert.Equal("https://download.paydaymods.com/download/latest/main", infos("main").DownloadURL)
    End Sub

    <Fact>
    Public Sub GitFolderMakesACriticalEntryGitManaged()
        ' Only an empty .git folder is made, with no repository in it, before the mod loads; the
        ' test expects that alone to set IsGitRepo and to make the critical entry managed.
        Directory.CreateDirectory(Path.Combine(Game.Mods, "Repo", ".git"))

        Dim info = LoadedMod("Repo", "{ ""identifier"" : ""repo"", ""critical"" : true }").UpdateInfos("repo")

        Assert.True(info.IsGitRepo)
        Assert.True(info.Managed)
        Assert.Equal(ModUpdateInfoState.GitManaged, info.UpdateState)
    End Sub

    <Fact>
    Public Sub ModStatePrecedence()
        Dim bltMod = LoadedMod("Mixed", "{ ""identifier"" : ""main"" },
            { ""identifier"" : ""addon"", ""install_dir"" : ""mods"", ""install_folder"" : ""Missing"" },
            { ""identifier"" : ""crit"", ""critical"" : true, ""install_dir"" : ""mods"", ""install_folder"" : ""Missing"" }")
        ' With main and addon managed but the critical entry unmanaged, the mod is expected to be
        ' PartiallyManaged.
        Assert.Equal(ModState.PartiallyManaged, bltMod.ModState)

        ' This looks the entry up by folder path; the main entry's Path is the mod folder, so main
        ' is the entry that gets marked.
        bltMod.SetUpdateAvailableByPath(Path.Combine(Game.Mods, "Mixed"), True)
        Assert.Equal(ModUpdateInfoState.UpdateAvailable, bltMod.UpdateInfos("main").UpdateState)
        Assert.Equal(ModState.UpdateAvailable, bltMod.ModState)

        ' ReadyToInstall on another entry outranks UpdateAvailable in the expected ModState.
        bltMod.SetReadyToInstallByIdentifier("addon", True)
        Assert.Equal(ModState.ReadyToInstall, bltMod.ModState)

        ' MissingDependencies outranks both ReadyToInstall and UpdateAvailable.
        bltMod.MissingDependencies = True
        Assert.Equal(ModState.MissingDependencies, bltMod.ModState)

        bltMod.MissingDependencies = False
        ' Clearing all three flags brings the mod back to PartiallyManaged, so no flag leaves
        ' state behind.
        bltMod.SetReadyToInstallByIdentifier("addon", False)
        bltMod.SetUpdateAvailableByIdentifier("main", False)
        Assert.Equal(ModState.PartiallyManaged, bltMod.ModState)

        File.WriteAllText(Path.Combine(Game.Mods, "Mixed", "mod.txt"), "{ broken")
        ' The flag is set again before the failed reload, so Broken is shown to outrank
        ' MissingDependencies.
        bltMod.MissingDependencies = True
        Assert.False(bltMod.LoadModTxt())
        Assert.Equal(ModState.Broken, bltMod.ModState)
    End Sub

    <Fact>
    Public Sub ModWithoutUpdatesIsUnmanaged()
        Dim bltMod = Game.AddMod("Plain", "{ ""name"" : ""Plain"" }")
        Assert.True(bltMod.LoadModTxt())

        Assert.Equal(ModState.Unmanaged, bltMod.ModState)
    End Sub
End Class
