Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The BLT update jobs against the update service's stand-in (stubs/UpdateServer), with the mod
''' "MyMod" (identifier "mymod") installed at version 1 and served at version 2.
''' </summary>
Public Class BLTUpdateTests
    Implements IDisposable

    Private ReadOnly Game As New GameFolder
    ''' <summary>
    ''' Field initializers run in the order written, before the constructor body, so Game.Root
    ''' already exists as a path when Served and Server are built from it.
    ''' </summary>
    Private ReadOnly Served As String = Path.Combine(Game.Root, "served")
    ''' <summary>
    ''' Serves the zips found in Served on a port from FreePort, but listens only after Server.Start
    ''' in the constructor.
    ''' </summary>
    Private ReadOnly Server As New UpdateServer(Served, FreePort())
    Private ReadOnly ModTxt As String

    Public Sub New()
        ' Must come before the zip is written below: ZipFile.CreateFromDirectory writes the
        ' archive file but does not make its folder.
        Directory.CreateDirectory(Served)
        Server.Start()
        ' Doubled braces give literal braces in the interpolated string. The meta and download
        ' URLs point at this test's server, and the same text goes into both the served zip and
        ' the installed mod.
        ModTxt = $"{{ ""name"" : ""My Mod"", ""updates"" : [ {{ ""identifier"" : ""mymod"", ""host"" : {{
            ""meta"" : ""{ServerURL}/updates/retrieve/?mod[0]=mymod"", ""download"" : ""{ServerURL}/download/latest/mymod"" }} }} ] }}"
        Dim build = Path.Combine(Game.Root, "build", "MyMod")
        Directory.CreateDirectory(build)
        File.WriteAllText(Path.Combine(build, "mod.txt"), ModTxt)
        File.WriteAllText(Path.Combine(build, "main.lua"), "version 2")
        ' With the base folder included, every entry sits under MyMod/, so the zip's hash is that
        ' of a MyMod folder holding mod.txt and main.lua.
        ZipFile.CreateFromDirectory(build, Path.Combine(Served, "mymod.zip"), CompressionLevel.Optimal, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        ' The server goes first, so it stops listening before the folder that holds its zips is
        ' deleted.
        Game.Dispose()
    End Sub

    Private ReadOnly Property ServerURL As String
        Get
            Return $"http://127.0.0.1:{Server.Port}"
        End Get
    End Property

    Private ReadOnly Property ModFolder As String
        Get
            Return Path.Combine(Game.Mods, "MyMod")
        End Get
    End Property

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port. It is read and released at once, so
        ' nothing listens on it when it is returned, and the silent check below relies on that.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Installs version 1 and builds its update as BLTModManager.LoadModUpdates does.</summary>
    Private Function InstalledUpdate() As BLTUpdate
        Dim bltMod = Game.AddMod("MyMod", ModTxt)
        ' Version 1 differs from the served main.lua, and old.lua is absent from the zip, so the
        ' installed and served hashes differ.
        File.WriteAllText(Path.Combine(ModFolder, "main.lua"), "version 1")
        File.WriteAllText(Path.Combine(ModFolder, "old.lua"), "dropped in version 2")
        bltMod.LoadModTxt()
        Dim info = bltMod.UpdateInfos("mymod")
        Return New BLTUpdate(Game.Root, Game.Mods, Game.Temp, Game.Downloads, info.Identifier, info.RequestURL, info.DownloadURL, info.Path, info.IsDir)
    End Function

    ''' <summary>An update known by identifier only, as LoadModDependencies builds it.</summary>
    Private Function DependencyUpdate(identifier As String) As BLTUpdate
        ' The path and folder flag that InstalledUpdate passes are left out here.
        Return New BLTUpdate(Game.Root, Game.Mods, Game.Temp, Game.Downloads, identifier, $"{ServerURL}/updates/retrieve/?mod[0]={identifier}", $"{ServerURL}/download/latest/{identifier}")
    End Function

    <Fact>
    Public Sub CheckOfAModNotInstalledGivesReadyToInstallOrRequired()
        Dim update = DependencyUpdate("mymod")
        update.CheckForUpdate()
        ' Not installed and not required gives ReadyToInstall. Setting Required and checking again
        ' turns the same result into Required.
        Assert.Equal(BLTUpdateState.ReadyToInstall, update.UpdateState)

        update.Required = True
        update.CheckForUpdate()
        Assert.Equal(BLTUpdateState.Required, update.UpdateState)
    End Sub

    <Fact>
    Public Sub CheckOfChangedFilesGivesUpdateAvailable()
        Dim update = InstalledUpdate()

        update.CheckForUpdate()

        Assert.Equal(BLTUpdateState.UpdateAvailable, update.UpdateState)
        ' Both expected hashes are computed by the rules the update must match, so a change to
        ' either hashing scheme fails here.
        Assert.Equal(UpdateServer.HashZip(Path.Combine(Served, "mymod.zip")), update.RemoteHash)
        Assert.Equal(HashUtils.HashDirectory(ModFolder), update.LocalHash)
    End Sub

    <Fact>
    Public Sub PerformUpdateReplacesTheModKeepsTheOldOneInTempAndIsThenUpToDate()
        Dim update = InstalledUpdate()
        update.CheckForUpdate()

        Assert.True(update.PerformUpdate())

        Assert.Equal("version 2", File.ReadAllText(Path.Combine(ModFolder, "main.lua")))
        Assert.False(File.Exists(Path.Combine(ModFolder, "old.lua")))
        ' The replaced folder is kept whole under Temp, still with its version 1 files.
        Assert.Equal("version 1", File.ReadAllText(Path.Combine(Game.Temp, "MyMod", "main.lua")))
        update.CheckForUpdate()
        Assert.Equal(BLTUpdateState.UpToDate, update.UpdateState)
    End Sub

    <Fact>
    Public Sub PerformUpdateOfAModNotInstalledExtractsIntoTheModsFolder()
        Assert.True(DependencyUpdate("mymod").PerformUpdate())

        Assert.Equal("version 2", File.ReadAllText(Path.Combine(ModFolder, "main.lua")))
        ' Nothing was installed before, so nothing is moved aside and Temp stays empty.
        Assert.Empty(Directory.GetFileSystemEntries(Game.Temp))
    End Sub

    <Fact>
    Public Sub BrokenZipPutsTheOldFilesBackAndThrows()
        Dim update = InstalledUpdate()
        ' Only the download route sees the broken file. PerformUpdate runs without a check, and
        ' the retrieve route could not hash the file anyway and would answer 500.
        File.WriteAllText(Path.Combine(Served, "mymod.zip"), "not a zip")

        Assert.ThrowsAny(Of Exception)(Sub() update.PerformUpdate())

        Assert.Equal("version 1", File.ReadAllText(Path.Combine(ModFolder, "main.lua")))
        Assert.True(File.Exists(Path.Combine(ModFolder, "old.lua")))
    End Sub

    <Fact>
    Public Sub CheckFailsForAnUnknownIdentifierAndWhereNothingAnswers()
        Dim unknown = DependencyUpdate("unknown")
        unknown.CheckForUpdate()
        Assert.Equal(BLTUpdateState.UpdateCheckFailed, unknown.UpdateState)

        ' Nothing listens on the port FreePort returns, so the request is refused rather than
        ' answered. A check needs no download URL.
        Dim silent As New BLTUpdate(Game.Root, Game.Mods, Game.Temp, Game.Downloads, "mymod", $"http://127.0.0.1:{FreePort()}/updates/retrieve/?mod[0]=mymod", Nothing)
        silent.CheckForUpdate()
        Assert.Equal(BLTUpdateState.UpdateCheckFailed, silent.UpdateState)
    End Sub

    <Fact>
    Public Sub ARecheckedInstalledDependencyKeepsAnotherMissingOneShown()
        ' "other" is served but not installed, so as a dependency it is Required; "mymod" is installed.
        File.Copy(Path.Combine(Served, "mymod.zip"), Path.Combine(Served, "other.zip"))
        Dim installed = InstalledUpdate()
        Dim missing = DependencyUpdate("other")
        Dim needy = Game.AddMod("Needy", "{ ""name"" : ""Needy"", ""dependencies"" : [ ""other"", ""mymod"" ] }")
        Assert.True(needy.LoadModTxt())
        Dim manager As New BLTModManager(Game.Mods, Game.Downloads, Game.Root, Game.Temp)
        ' Wired as LoadModUpdates and LoadModDependencies do, without the public service they name.
        manager.InstalledMods.Add(Path.Combine(Game.Mods, "Needy"), needy)
        For Each update In {missing, installed}
            update.Required = True
            update.RelatedMods.Add("Needy", "Needy")
            manager.ManagedUpdates.Add(update.Identifier, update)
        Next

        ' Checks every managed update, then updates only the installed one. The asserts show that
        ' this recheck leaves the other update Required and Needy still missing a dependency.
        manager.CheckForUpdatesBLTAsync(True)
        manager.UpdateAsync({installed})
        manager.Dispose()

        Assert.Equal(BLTUpdateState.Required, missing.UpdateState)
        Assert.Equal(BLTUpdateState.UpToDate, installed.UpdateState)
        Assert.True(needy.MissingDependencies)
    End Sub

    <Fact>
    Public Sub ManagerUpdateAsyncInstallsAndRechecks()
        Dim update = InstalledUpdate()
        Dim manager As New BLTModManager(Game.Mods, Game.Downloads, Game.Root, Game.Temp)

        manager.UpdateAsync({update})
        ' Dispose waits until the queued work is done.
        manager.Dispose()

        ' The new content and the UpToDate state together show that the install was followed by a
        ' recheck.
        Assert.Equal("version 2", File.ReadAllText(Path.Combine(ModFolder, "main.lua")))
        Assert.Equal(BLTUpdateState.UpToDate, update.UpdateState)
    End Sub
End Class
