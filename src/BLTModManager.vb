' Tracks the mods installed under the mods directory, together with the git repositories and BLT
' update entries that those mods declare or depend on, and keeps each mod's update flags in step
' with them. The public *Async methods only hand work to PushAsyncAction, and the private methods
' below do the scanning, checking and installing. Loading runs in two passes: LoadModUpdates reads
' each mod's mod.txt and registers its repos and managed updates, then LoadModDependencies
' registers each dependency as a required update. After every check, the result is pushed onto
' each related installed mod. Errors are logged, and ThreadAbortException is swallowed.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO
Imports NLog

Partial Public Class BLTModManager
	Inherits ThreadedViewModel

#Region "Properties Declarations & Definitions"

	Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

	Private ReadOnly DownloadsDirectory As String
	Private ReadOnly GameDirectory As String
	Private ReadOnly ModsDirectory As String
	Private ReadOnly TempDirectory As String

	''' <summary>
	''' Keyed by full mod folder path as returned by Directory.GetDirectories; lookups elsewhere
	''' rebuild that key with Path.Combine(ModsDirectory, mod.Directory), so both forms must agree.
	''' </summary>
	Private _InstalledMods As New ObservableConcurrentDictionary(Of String, BLTMod)
	''' <summary>
	''' Keyed by repo.Path, so mods pointing at the same repository share one GitRepo whose
	''' RelatedMods maps mod directory to mod name.
	''' </summary>
	Private _ManagedGitRepos As New ObservableConcurrentDictionary(Of String, GitRepo)
	''' <summary>
	''' Keyed by update identifier; a single entry is shared by every mod that declares or depends
	''' on that identifier.
	''' </summary>
	Private _ManagedUpdates As New ObservableConcurrentDictionary(Of String, BLTUpdate)

#End Region

	Public Sub New(modsDirectory As String, downloadsDirectory As String, gameDirectory As String, tempDirectory As String)
		Try
			Me.DownloadsDirectory = downloadsDirectory
			Me.GameDirectory = gameDirectory
			Me.ModsDirectory = modsDirectory
			Me.TempDirectory = tempDirectory

			' HasMods and HasGitRepos have no setters, so these handlers raise their change
			' notices whenever the underlying collections change.
			AddHandler InstalledMods.CollectionChanged, AddressOf InstalledMods_CollectionChanged
			AddHandler ManagedGitRepos.CollectionChanged, AddressOf ManagedGitRepos_CollectionChanged
		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

#Region "Event Handlers & EventArgs"

	Private Sub InstalledMods_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		OnPropertyChanged("HasMods")
	End Sub

	Private Sub ManagedGitRepos_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		OnPropertyChanged("HasGitRepos")
	End Sub

#End Region

#Region "Properties"

	Public ReadOnly Property HasGitRepos As Boolean
		Get
			Return ManagedGitRepos IsNot Nothing AndAlso ManagedGitRepos.Count() > 0
		End Get
	End Property

	Public ReadOnly Property HasMods As Boolean
		Get
			Return InstalledMods IsNot Nothing AndAlso InstalledMods.Count() > 0
		End Get
	End Property

	Public ReadOnly Property InstalledMods As ObservableConcurrentDictionary(Of String, BLTMod)
		Get
			Return _InstalledMods
		End Get
	End Property

	Public ReadOnly Property ManagedGitRepos As ObservableConcurrentDictionary(Of String, GitRepo)
		Get
			Return _ManagedGitRepos
		End Get
	End Property

	Public ReadOnly Property ManagedUpdates As ObservableConcurrentDictionary(Of String, BLTUpdate)
		Get
			Return _ManagedUpdates
		End Get
	End Property

#End Region

#Region "Async Functions"

	Public Sub AddManagedGitRepoAsync(repo As GitRepo)
		' Passing True makes a newly added repo get checked for updates right away.
		PushAsyncAction(Sub() AddManagedGitRepo(repo, True))
	End Sub

	Public Sub CheckForUpdatesBLTAsync(all As Boolean)
		PushAsyncAction(Sub() CheckForUpdatesBLT(all))
	End Sub

	Public Sub CheckForUpdatesGitAsync(all As Boolean)
		PushAsyncAction(Sub() CheckForUpdatesGit(all))
	End Sub

	Public Sub LoadNewModsAsync()
		PushAsyncAction(Sub() LoadNewMods())
	End Sub

	Public Sub ReloadModsAsync()
		PushAsyncAction(Sub() ReloadMods(InstalledMods.Values))
	End Sub

	Public Sub UpdateAllBLTAsync()
		PushAsyncAction(Sub() UpdateAllBLT())
	End Sub

	Public Sub UpdateAllGitAsync()
		PushAsyncAction(Sub() UpdateAllGit())
	End Sub

	Public Sub UpdateAsync(repos As ICollection(Of GitRepo))
		PushAsyncAction(Sub() Update(repos))
	End Sub

	Public Sub UpdateAsync(updates As ICollection(Of BLTUpdate))
		PushAsyncAction(Sub() Update(updates))
	End Sub

#End Region

#Region "Private Functions"

	''' <summary>
	''' Returns True only when no repo with this path was managed yet. An existing entry is kept and
	''' the passed object is ignored, so callers must read the stored instance back by path.
	''' </summary>
	Private Function AddManagedGitRepo(repo As GitRepo, check As Boolean) As Boolean
		Try
			If Not ManagedGitRepos.ContainsKey(repo.Path) Then
				ManagedGitRepos.Add(repo.Path, repo)
				If check Then CheckForUpdate(repo)
				Return True
			End If
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
		Return False
	End Function

	''' <summary>
	''' Attaches the mod to the stored repo, which may be one registered earlier by another mod. The
	''' update check runs only on first registration; later mods just join RelatedMods.
	''' </summary>
	Private Sub AddManagedGitRepo(repo As GitRepo, bltMod As BLTMod)
		Try
			Dim notify = AddManagedGitRepo(repo, False)

			Dim storedRepo = ManagedGitRepos(repo.Path)

			If Not storedRepo.RelatedMods.ContainsKey(bltMod.Directory) Then storedRepo.RelatedMods.Add(bltMod.Directory, bltMod.Name)

			If notify Then CheckForUpdate(repo)
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' On first registration the entry is added and checked. On a repeat, the stored entry is
	''' merged: Path and IsDir are overwritten only when the new one has a path, and the URLs are
	''' replaced when they differ, which forces a re-check. Required is never reset here, so once
	''' any mod lists the identifier as a dependency it stays required.
	''' </summary>
	Private Sub AddManagedUpdate(identifier As String, update As BLTUpdate, bltMod As BLTMod, isDependency As Boolean)
		Try
			Dim notify As Boolean = False
			If Not ManagedUpdates.ContainsKey(identifier) Then
				ManagedUpdates.Add(identifier, update)
				notify = True
			End If

			Dim storedUpdate = ManagedUpdates(identifier)
			Dim urlChanged As Boolean = False
			If Not notify Then
				If update.Path IsNot Nothing Then
					storedUpdate.Path = update.Path
					storedUpdate.IsDir = update.IsDir
				End If

				If Not update.RequestURL.Equals(storedUpdate.RequestURL) Then
					storedUpdate.RequestURL = update.RequestURL
					urlChanged = True
				End If

				If Not update.DownloadURL.Equals(storedUpdate.DownloadURL) Then
					storedUpdate.DownloadURL = update.DownloadURL
					urlChanged = True
				End If
			End If

			If Not storedUpdate.RelatedMods.ContainsKey(bltMod.Directory) Then storedUpdate.RelatedMods.Add(bltMod.Directory, bltMod.Name)

			If isDependency Then storedUpdate.Required = True

			If notify OrElse urlChanged Then CheckForUpdate(storedUpdate)
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Runs the repo check, then sets the update-available flag for this repo path on each related
	''' mod still present in InstalledMods; mods that have since been removed are skipped.
	''' </summary>
	Private Sub CheckForUpdate(repo As GitRepo)
		Try
			repo.CheckForUpdate()
			For Each modRelated As String In repo.RelatedMods.Keys
				Dim modPath As String = Path.Combine(ModsDirectory, modRelated)
				If InstalledMods.ContainsKey(modPath) Then InstalledMods(modPath).SetUpdateAvailableByPath(repo.Path, repo.UpdateState.Equals(GitRepoState.UpdateAvailable))
			Next
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	''' <summary>
	''' For each related installed mod, MissingDependencies is recomputed over all of its
	''' dependencies, not only this one. Example: dependencies "a" (Required) and "b"
	''' (UpdateAvailable) give True; a dependency with no managed entry never counts.
	''' Ready-to-install and update-available flags are set only if the mod's own mod.txt declares
	''' this identifier.
	''' </summary>
	Private Sub CheckForUpdate(update As BLTUpdate)
		Try
			update.CheckForUpdate()
			For Each modRelated As String In update.RelatedMods.Keys
				Dim modPath As String = Path.Combine(ModsDirectory, modRelated)
				If InstalledMods.ContainsKey(modPath) Then
					Dim bltMod = InstalledMods(modPath)
					If bltMod.Dependencies.Contains(update.Identifier) Then bltMod.MissingDependencies = bltMod.Dependencies.Any(Function(d) ManagedUpdates.ContainsKey(d) AndAlso ManagedUpdates(d).UpdateState.Equals(BLTUpdateState.Required))
					If bltMod.UpdateInfos.ContainsKey(update.Identifier) Then
						bltMod.SetReadyToInstallByIdentifier(update.Identifier, update.UpdateState.Equals(BLTUpdateState.ReadyToInstall))
						bltMod.SetUpdateAvailableByIdentifier(update.Identifier, update.UpdateState.Equals(BLTUpdateState.UpdateAvailable))
					End If
				End If
			Next
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	Private Sub CheckForUpdatesBLT(all As Boolean)
		Try
			Logger.Info("Checking for blt updates...")
			For Each update As BLTUpdate In ManagedUpdates.Values
				' With all False, only entries whose last check failed or that were never checked
				' are rechecked.
				If all OrElse update.UpdateState = BLTUpdateState.UpdateCheckFailed OrElse update.UpdateState = BLTUpdateState.Unknown Then CheckForUpdate(update)
			Next
			Logger.Info("BLT update check done.")
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, String.Format("BLT update check cancelled: {0}", ex.Message))
		End Try
	End Sub

	Private Sub CheckForUpdatesGit(all As Boolean)
		Try
			Logger.Info("Checking for git updates...")
			For Each repo As GitRepo In ManagedGitRepos.Values
				' Same rule as the BLT check: all False limits the pass to repos in
				' UpdateCheckFailed or Unknown state.
				If all OrElse repo.UpdateState = GitRepoState.UpdateCheckFailed OrElse repo.UpdateState = GitRepoState.Unknown Then CheckForUpdate(repo)
			Next
			Logger.Info("Git update check done.")
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, String.Format("Git update check cancelled: {0}", ex.Message))
		End Try
	End Sub

	Private Sub LoadModDependencies(bltMod As BLTMod)
		Try
			' A Nothing Dependencies list yields Nothing from the comparison, which If treats as
			' False, so such mods are skipped.
			If bltMod.Dependencies?.Count > 0 Then
				For Each dependency As String In bltMod.Dependencies
					' The request and download URLs are the fixed prefixes with the escaped
					' identifier appended; isDependency True marks the entry Required.
					AddManagedUpdate(dependency, New BLTUpdate(GameDirectory, ModsDirectory, TempDirectory, DownloadsDirectory, dependency, $"{UPDATES_API_PATH}{Uri.EscapeDataString(dependency)}", $"{UPDATES_DOWNLOAD_URL}{Uri.EscapeDataString(dependency)}"), bltMod, True)
				Next
			End If
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	Private Sub LoadModUpdates(bltMod As BLTMod)
		Try
			' Non-git entries that are not Managed are ignored. If loading fails and mod.txt is
			' gone, the mod is dropped from InstalledMods; if loading fails but the file still
			' exists, the mod is left as it was.
			If bltMod.LoadModTxt() Then
				For Each info As BLTModUpdateInfo In bltMod.UpdateInfos.Values
					If info.IsGitRepo Then
						AddManagedGitRepo(New GitRepo(My.Application.CredentialsProvider.CredentialsHandler, info.Path), bltMod)
					ElseIf info.Managed Then
						AddManagedUpdate(info.Identifier, New BLTUpdate(GameDirectory, ModsDirectory, TempDirectory, DownloadsDirectory, info.Identifier, info.RequestURL, info.DownloadURL, info.Path, info.IsDir), bltMod, False)
					End If
				Next
				Logger.Info($"Loaded {bltMod.Name}.")
			ElseIf Not bltMod.ModTxtExists Then
				Dim modPath As String = Path.Combine(ModsDirectory, bltMod.Directory)
				If InstalledMods.ContainsKey(modPath) Then
					InstalledMods.Remove(modPath)
					Logger.Info($"{modPath} got removed.")
				End If
			End If
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	Private Sub LoadNewMods()
		Try
			Logger.Info("Looking for new mods...")

			Dim newMods As New Collection(Of BLTMod)
			' Only folders not yet tracked and containing a mod.txt become new mods, and only
			' those are reloaded afterwards. A missing mods directory makes GetDirectories throw,
			' which ends up logged.
			For Each modPath As String In Directory.GetDirectories(ModsDirectory)
				If Not InstalledMods.ContainsKey(modPath) Then
					Dim modTxt As New FileInfo(Path.Combine(modPath, "mod.txt"))
					If modTxt.Exists Then
						Dim bltMod As New BLTMod(GameDirectory, ModsDirectory, modTxt)
						InstalledMods.Add(modPath, bltMod)
						newMods.Add(bltMod)
					End If
				End If
			Next
			ReloadMods(newMods)
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	''' <summary>
	''' All mods' declared updates are loaded before any dependencies, so an entry declared in a
	''' mod.txt exists first and the dependency pass merges into it rather than creating it.
	''' </summary>
	Private Sub ReloadMods(mods As ICollection(Of BLTMod))
		Try
			Logger.Info("Reloading mod updates...")
			Dim reloadMods As New Text.StringBuilder(String.Empty)
			For Each bltMod As BLTMod In mods
				LoadModUpdates(bltMod)
				reloadMods.Append($"{bltMod.Directory}, ")
			Next
			' Drops the trailing separator, e.g. "a, b, " becomes "a, b"; an empty list stays
			' empty.
			If reloadMods.Length > 2 Then reloadMods.Remove(reloadMods.ToString().Length - 2, 2)

			Logger.Info("Reloading mod dependencies...")
			For Each bltMod As BLTMod In mods
				LoadModDependencies(bltMod)
			Next
			Logger.Info($"Reloaded mods: {reloadMods.ToString()}")
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Each repo is updated inside its own Try so one failure does not stop the rest. Only repos
	''' whose PerformUpdate returned True are re-checked, which refreshes their related mods' flags.
	''' </summary>
	Private Sub Update(repos As ICollection(Of GitRepo))
		Try
			Dim updated As New Collection(Of GitRepo)
			For Each repo As GitRepo In repos
				Try
					If repo.PerformUpdate() Then updated.Add(repo)
				Catch e As Threading.ThreadAbortException

				Catch ex As Exception
					Logger.Error(ex, $"Update cancelled: {ex.Message}")
				End Try
			Next

			For Each repo As GitRepo In updated
				CheckForUpdate(repo)
			Next

			Logger.Info("Update done.")
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, $"Update cancelled: {ex.Message}")
		End Try
	End Sub

	''' <summary>
	''' Works like the repo overload, then rescans the mods directory so that folders created by the
	''' installs are picked up as new mods.
	''' </summary>
	Private Sub Update(updates As ICollection(Of BLTUpdate))
		Try
			Dim updated As New Collection(Of BLTUpdate)
			For Each bltUpdate As BLTUpdate In updates
				Try
					If bltUpdate.PerformUpdate() Then updated.Add(bltUpdate)
				Catch e As Threading.ThreadAbortException

				Catch ex As Exception
					Logger.Error(ex, $"Update cancelled: {ex.Message}")
				End Try
			Next

			For Each bltUpdate As BLTUpdate In updated
				CheckForUpdate(bltUpdate)
			Next

			LoadNewMods()
			Logger.Info("Update done.")
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, $"Update cancelled: {ex.Message}")
		End Try
	End Sub

	Private Sub UpdateAllBLT()
		Try
			Dim updateAll As New Collection(Of BLTUpdate)
			For Each update As BLTUpdate In ManagedUpdates.Values
				' Required entries are collected as well, so dependencies that are not yet
				' installed get installed along with pending updates.
				If update.UpdateState = BLTUpdateState.UpdateAvailable OrElse update.UpdateState = BLTUpdateState.ReadyToInstall OrElse update.UpdateState = BLTUpdateState.Required Then updateAll.Add(update)
			Next
			Update(updateAll)
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, $"Update cancelled: {ex.Message}")
		End Try
	End Sub

	Private Sub UpdateAllGit()
		Try
			Dim updateAll As New Collection(Of GitRepo)
			For Each repo As GitRepo In ManagedGitRepos.Values
				' Only repos whose last check found an update are pulled; failed or unknown states
				' are left alone.
				If repo.UpdateState = GitRepoState.UpdateAvailable Then updateAll.Add(repo)
			Next
			Update(updateAll)
		Catch e As Threading.ThreadAbortException

		Catch ex As Exception
			Logger.Error(ex, $"Update cancelled: {ex.Message}")
		End Try
	End Sub

#End Region

End Class
