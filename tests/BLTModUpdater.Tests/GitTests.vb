Imports LibGit2Sharp

''' <summary>
''' Git jobs on a bare repository "origin.git" as remote, fed from a clone "work", and the mod
''' "mods/GitMod" cloned from it; all made with the git command line.
''' </summary>
Public Class GitTests
    Implements IDisposable

    ''' <summary>
    ''' Every path comes from the per-test GameFolder: the bare origin and the work clone sit at its
    ''' root, and the mod clone sits under its Mods folder.
    ''' </summary>
    Private ReadOnly Game As New GameFolder
    Private ReadOnly Origin As String = Path.Combine(Game.Root, "origin.git")
    Private ReadOnly Work As String = Path.Combine(Game.Root, "work")
    Private ReadOnly ModRepo As String = Path.Combine(Game.Mods, "GitMod")

    ''' <summary>
    ''' Order matters: the bare origin must exist before work can clone it, and the first commit is
    ''' pushed before the mod clone, so ModRepo starts on the same commit as origin's main.
    ''' </summary>
    Public Sub New()
        Git(Game.Root, "init", "--bare", "-b", "main", Origin)
        Git(Game.Root, "clone", Origin, Work)
        Commit("mod.txt", "{ ""name"" : ""Git Mod"" }")
        Git(Game.Root, "clone", Origin, ModRepo)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Game.Dispose()
    End Sub

    Private Shared Sub Git(folder As String, ParamArray args As String())
        Dim start As New ProcessStartInfo("git") With {.WorkingDirectory = folder, .RedirectStandardError = True, .RedirectStandardOutput = True}
        ' The -c options give each call an author identity, so commits need no global git config;
        ' they go before the subcommand, as git requires for -c.
        For Each arg In {"-c", "user.name=Tester", "-c", "user.email=tester@example.com"}.Concat(args)
            start.ArgumentList.Add(arg)
        Next
        Using git = Process.Start(start)
            ' Standard error is read asynchronously while standard output is drained, so neither
            ' redirected pipe can fill up and stall git before WaitForExit returns.
            Dim errors = git.StandardError.ReadToEndAsync()
            git.StandardOutput.ReadToEnd()
            git.WaitForExit()
            ' The message lists only the caller's arguments, without the -c identity options.
            If git.ExitCode <> 0 Then Throw New Exception($"git {String.Join(" ", args)}: {errors.Result}")
        End Using
    End Sub

    ''' <summary>Commits a file in "work" and pushes it to the origin.</summary>
    Private Sub Commit(name As String, text As String)
        File.WriteAllText(Path.Combine(Work, name), text)
        Git(Work, "add", "-A")
        Git(Work, "commit", "-m", name)
        Git(Work, "push", "origin", "main")
    End Sub

    Private Function CheckedRepo(folder As String) As GitRepo
        ' CheckForUpdate fills UpdateState and the head and count properties that the tests read
        ' afterwards.
        Dim repo As New GitRepo(Nothing, folder)
        repo.CheckForUpdate()
        Return repo
    End Function

    Private Shared Sub WaitUntil(condition As Func(Of Boolean))
        ' Polls every 20 ms for up to 60 seconds while the manager works in the background; on
        ' timeout it throws instead of hanging the test.
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do Until condition()
            If DateTime.Now > deadline Then Throw New TimeoutException()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub RecheckOfACurrentCloneIsUpToDate()
        Dim repo = CheckedRepo(ModRepo)

        Assert.Equal(GitRepoState.UpToDate, repo.UpdateState)
        Assert.Equal("main", repo.Head)
        Assert.Equal(repo.LocalHead, repo.OriginHead)
        Assert.Equal("origin", repo.RemotesString)
    End Sub

    <Fact>
    Public Sub RecheckAfterTheOriginMovedOnIsUpdateAvailable()
        ' One commit is pushed after the mod was cloned, so BehindBy is expected to be 1 and
        ' AheadBy 0.
        Commit("main.lua", "version 2")

        Dim repo = CheckedRepo(ModRepo)

        Assert.Equal(GitRepoState.UpdateAvailable, repo.UpdateState)
        Assert.Equal(1, repo.BehindBy)
        Assert.Equal(0, repo.AheadBy)
        Assert.NotEqual(repo.LocalHead, repo.OriginHead)
    End Sub

    <Fact>
    Public Sub RecheckOfAChangedFileIsDirty()
        ' A tracked file that is changed but not committed is expected to read IsDirty.
        File.WriteAllText(Path.Combine(ModRepo, "mod.txt"), "changed")

        Assert.Equal(GitRepoState.IsDirty, CheckedRepo(ModRepo).UpdateState)
    End Sub

    <Fact>
    Public Sub RecheckOfARepositoryWithoutRemotesIsNoRemotes()
        Dim local = Path.Combine(Game.Mods, "Local")
        ' A plain init with no remote ever added; the single commit gives it a head to check.
        Git(Game.Root, "init", "-b", "main", local)
        File.WriteAllText(Path.Combine(local, "mod.txt"), "{}")
        Git(local, "add", "-A")
        Git(local, "commit", "-m", "local")

        Assert.Equal(GitRepoState.NoRemotes, CheckedRepo(local).UpdateState)
    End Sub

    <Fact>
    Public Sub RecheckFailsWhenTheOriginIsGone()
        ' With the bare origin deleted, the clone's remote URL points at nothing.
        Directory.Delete(Origin, True)

        Assert.Equal(GitRepoState.UpdateCheckFailed, CheckedRepo(ModRepo).UpdateState)
    End Sub

    <Fact>
    Public Sub ManagerRechecksOnlyRepositoriesWhoseCheckFailed()
        ' The second clone's origin does not exist yet, so its first check fails.
        Dim later = Path.Combine(Game.Root, "later.git")
        Dim failing = Path.Combine(Game.Mods, "Failing")
        Git(Game.Root, "clone", Origin, failing)
        Git(failing, "remote", "set-url", "origin", later)
        Dim good As New GitRepo(Nothing, ModRepo)
        Dim failed As New GitRepo(Nothing, failing)
        Using manager As New BLTModManager(Game.Mods, Game.Downloads, Game.Root, Game.Temp)
            manager.AddManagedGitRepoAsync(good)
            manager.AddManagedGitRepoAsync(failed)
            ' Both first checks run in the background, so the test polls until both results are
            ' in.
            WaitUntil(Function() good.UpdateState = GitRepoState.UpToDate AndAlso failed.UpdateState = GitRepoState.UpdateCheckFailed)
            Assert.True(manager.HasGitRepos)

            ' This commit also reaches the origin that good tracks, so a recheck would turn good
            ' UpdateAvailable; its staying UpToDate shows that it was skipped.
            Commit("main.lua", "version 2")
            ' The bare copy, taken after the commit, makes failing's remote exist and leaves
            ' failing one commit behind it.
            Git(Game.Root, "clone", "--bare", Origin, later)
            manager.CheckForUpdatesGitAsync(False)
            WaitUntil(Function() failed.UpdateState = GitRepoState.UpdateAvailable)
        End Using

        ' The repository checked fine before was not rechecked.
        Assert.Equal(GitRepoState.UpToDate, good.UpdateState)
    End Sub

    <Fact>
    Public Sub PullFastForwardsACloneThatIsBehind()
        Commit("main.lua", "version 2")

        Using repo As New Repository(ModRepo)
            ' With no local commits the merge is expected to be a fast-forward; the Using block
            ' disposes the LibGit2Sharp Repository before the file and recheck asserts.
            Dim result = GitUtils.Pull(Nothing, repo, "Tester", "tester@example.com")
            Assert.Equal(MergeStatus.FastForward, result.Status)
        End Using

        Assert.Equal("version 2", File.ReadAllText(Path.Combine(ModRepo, "main.lua")))
        Assert.Equal(GitRepoState.UpToDate, CheckedRepo(ModRepo).UpdateState)
    End Sub

    <Fact>
    Public Sub CloneCopiesTheOrigin()
        Dim target = Path.Combine(Game.Mods, "Cloned")

        ' Clone creates the target folder from the bare origin's path.
        GitUtils.Clone(Nothing, Origin, target)

        Assert.True(File.Exists(Path.Combine(target, "mod.txt")))
        Assert.Equal(GitRepoState.UpToDate, CheckedRepo(target).UpdateState)
    End Sub
End Class
