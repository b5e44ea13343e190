' Describes one updatable item of a mod and where it lives on disk. The first constructor covers a
' bare mod folder. The second builds the item from an update entry in the mod's metadata and
' resolves its target as a single hash file, an install folder under the game directory, or the
' mod's own folder. Both constructors set Managed and IsGitRepo from what exists on disk. Callers
' later set UpdateAvailable and ReadyToInstall, and each setter also re-announces UpdateState,
' which combines all flags into one display state.
Imports NLog

Public Class BLTModUpdateInfo
    Inherits ViewModel
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Sub New(gameDirectory As String, modsDirectory As String, modDirectory As String)
        ' A bare folder gets its name plus "-git" as identifier, for example "MyMod" becomes
        ' "MyMod-git". It stays unmanaged unless a .git folder is found below.
        _Identifier = $"{modDirectory}-git"
        _IsMainUpdate = True
        _Name = modDirectory
        _Path = IO.Path.Combine(modsDirectory, modDirectory)
        _RelativePath = Path.Replace(gameDirectory, ".")

        If IO.Directory.Exists(IO.Path.Combine(Path, ".git")) Then
            _IsGitRepo = True
            _Managed = True
        End If
    End Sub

    Sub New(gameDirectory As String, modsDirectory As String, modDirectory As String, updateJSON As JSONModTxtUpdate)
        _Identifier = updateJSON.Identifier
        _Name = If(updateJSON.DisplayName, modDirectory)
        ' If() takes the first value that is not Nothing, and Host?. yields Nothing when no host
        ' block exists, so the URL then falls back to the constant prefix followed by the
        ' identifier.
        _RequestURL = If(updateJSON.Host?.Meta, $"{UPDATES_API_PATH}{updateJSON.Identifier}")
        _DownloadURL = If(updateJSON.Host?.Download, $"{UPDATES_DOWNLOAD_URL}{Identifier}")
        ' An entry is the main update only when it names no hash file, install dir or install
        ' folder, meaning it targets the mod folder itself.
        _IsMainUpdate = (updateJSON.HashFile Is Nothing AndAlso updateJSON.InstallDir Is Nothing AndAlso updateJSON.InstallFolder Is Nothing)
        ' Critical entries start unmanaged, but the existence checks below can still set Managed
        ' to True.
        _Managed = Not updateJSON.Critical

        If updateJSON.HashFile IsNot Nothing Then
            _IsDir = False
            _Path = FixRelativePath(gameDirectory, updateJSON.HashFile)

            If FSUtils.Exists(Path, False) Then
                _Managed = True
            End If
        Else
            ' Both install_dir and install_folder are needed. With gameDirectory "C:\Game",
            ' install_dir "mods" and install_folder "./Foo", Path becomes "C:\Game\mods\Foo".
            If updateJSON.InstallFolder IsNot Nothing AndAlso updateJSON.InstallDir IsNot Nothing Then
                _Path = FixRelativePath(IO.Path.Combine(gameDirectory, updateJSON.InstallDir), updateJSON.InstallFolder)
            Else
                _Path = IO.Path.Combine(modsDirectory, modDirectory)
            End If

            If FSUtils.Exists(Path, True) Then
                _Managed = True
            End If
        End If

        ' Only exact, case-sensitive occurrences of gameDirectory are replaced, so
        ' "C:\Game\mods\Foo" becomes ".\mods\Foo".
        _RelativePath = Path.Replace(gameDirectory, ".")

        ' A .git folder marks the item managed even for critical entries and makes UpdateState
        ' report GitManaged.
        If IO.Directory.Exists(IO.Path.Combine(Path, ".git")) Then
            _IsGitRepo = True
            _Managed = True
        End If
    End Sub

    Public ReadOnly Property DownloadURL As String

    Public ReadOnly Property Identifier As String

    ''' <summary>
    ''' Only hash-file entries clear this, so existence checks then look for a file instead of a
    ''' directory.
    ''' </summary>
    Public ReadOnly Property IsDir As Boolean = True

    Public ReadOnly Property IsGitRepo As Boolean

    Public ReadOnly Property IsMainUpdate As Boolean

    Public ReadOnly Property Managed As Boolean

    Public ReadOnly Property Name As String

    Public ReadOnly Property Path As String

    Public Property ReadyToInstall As Boolean
        Set(value As Boolean)
            ' UpdateState is derived from this flag, so its change is announced too, letting bound
            ' views refresh.
            SetField(_ReadyToInstall, value, NameOf(ReadyToInstall))
            OnPropertyChanged(NameOf(UpdateState))
        End Set
        Get
            Return _ReadyToInstall
        End Get
    End Property

    Public ReadOnly Property RelativePath As String

    Public ReadOnly Property RequestURL As String

    Public Property UpdateAvailable As Boolean
        Set(value As Boolean)
            SetField(_UpdateAvailable, value, NameOf(UpdateAvailable))
            OnPropertyChanged(NameOf(UpdateState))
        End Set
        Get
            Return _UpdateAvailable
        End Get
    End Property

    ''' <summary>
    ''' Earlier checks win. An item that is both a git repository and has an update reports
    ''' UpdateAvailable.
    ''' </summary>
    Public ReadOnly Property UpdateState As ModUpdateInfoState
        Get
            If UpdateAvailable Then
                Return ModUpdateInfoState.UpdateAvailable
            ElseIf ReadyToInstall Then
                Return ModUpdateInfoState.ReadyToInstall
            ElseIf IsGitRepo Then
                Return ModUpdateInfoState.GitManaged
            ElseIf Managed Then
                Return ModUpdateInfoState.BLTManaged
            Else
                Return ModUpdateInfoState.Unmanaged
            End If
        End Get
    End Property

    Private Function FixRelativePath(rootPath As String, relativePath As String) As String
        ' Every "./" is removed and forward slashes become backslashes after combining, so
        ' ("C:\Game", "./mods/a.txt") gives "C:\Game\mods\a.txt".
        Return IO.Path.Combine(rootPath, relativePath.Replace("./", String.Empty)).Replace("/", "\")
    End Function

    Private _ReadyToInstall As Boolean

    Private _UpdateAvailable As Boolean
End Class
