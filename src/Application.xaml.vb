' Configures NLog file logging first, then forces TLS 1.2 and loads the app and git JSON configs.
' It then resolves the Steam and game folders and creates the mod folders beneath the game folder.
' From those paths and the saved credentials it builds the mod manager and git credentials
' provider, so the folders must be resolved before BLTModManager is created. On exit the configs
' are written back, with the git credentials replaced by the provider's cache, and the manager and
' provider are disposed.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports NLog.Targets.Wrappers

Public Class Application

  Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
  Public LogConfig As New LoggingConfiguration()

  Public Sub New()

    ' Runs outside the Try, so a failure while setting up logging escapes the constructor instead
    ' of being logged.
    InitLogFiles()

    Try
      Logger.Trace($"{NameOf(BLTModUpdater)} started.")
      ' Sets TLS 1.2 process-wide before the mod manager or credentials provider is created.
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
      LoadConfigs()
      InitFolders()
      _ModManager = New BLTModManager(ModsDirectory, DownloadsDirectory, PD2Directory, TempDirectory)
      ' The provider starts from the credentials loaded in LoadConfigs, and SaveConfigs later
      ' rebuilds that list from the provider's cache.
      _CredentialsProvider = New GitCredentialsProvider(GitConfig.Credentials)
    Catch ex As Exception
      Logger.Error(ex, ex.Message)
    End Try

  End Sub

  Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
    ' One Try covers all three steps, so an exception in SaveConfigs or the first Dispose skips
    ' the calls after it.
    Try
      SaveConfigs()
      ModManager.Dispose()
      CredentialsProvider.Dispose()
    Catch ex As Exception
      Logger.Error(ex, ex.Message)
    End Try
  End Sub

  Private Sub InitFolders()
    Logger.Trace("Getting Steam directory...")
    _SteamDirectory = SteamUtils.GetSteamPath()
    Logger.Trace(SteamDirectory)

    Logger.Trace("Getting Steam libraries...")
    _SteamLibraryFolders = SteamUtils.GetLibraryFolders(SteamDirectory)
    For Each Folder In SteamLibraryFolders
      Logger.Trace(Folder)
    Next

    Logger.Trace("Getting pd2 directory...")
    ' Every path below is derived from this folder: for a game folder G, mods is G\mods, downloads
    ' G\mods\downloads, saves G\mods\saves and mod_overrides G\assets\mod_overrides.
    _PD2Directory = SteamUtils.GetGamePath(SteamLibraryFolders, PD2_APPID, PD2_FOLDER, PD2_EXE)
    Logger.Trace(PD2Directory)

    Logger.Trace("Getting mods directory...")
    _ModsDirectory = Path.Combine(PD2Directory, "mods")
    ' The Exists check only decides whether a creation gets logged; CreateDirectory also creates
    ' any missing parent folders.
    If Not Directory.Exists(ModsDirectory) Then
      Directory.CreateDirectory(ModsDirectory)
      Logger.Trace($"{ModsDirectory} created.")
    End If
    Logger.Trace(ModsDirectory)

    Logger.Trace("Getting mod_overrides directory...")
    _ModOverridesDirectory = Path.Combine(PD2Directory, "assets", "mod_overrides")
    If Not Directory.Exists(ModOverridesDirectory) Then
      Directory.CreateDirectory(ModOverridesDirectory)
      Logger.Trace($"{ModOverridesDirectory} created.")
    End If
    Logger.Trace(ModOverridesDirectory)

    _TempDirectory = Path.Combine(PD2Directory, $"_{NameOf(BLTModUpdater)}")
    If Not Directory.Exists(TempDirectory) Then
      Directory.CreateDirectory(TempDirectory)
      Logger.Trace($"{TempDirectory} created.")
    End If

    _DownloadsDirectory = Path.Combine(ModsDirectory, "downloads")
    If Not Directory.Exists(DownloadsDirectory) Then
      Directory.CreateDirectory(DownloadsDirectory)
      Logger.Trace($"{DownloadsDirectory} created.")
    End If

    _SavesDirectory = Path.Combine(ModsDirectory, "saves")
    If Not Directory.Exists(SavesDirectory) Then
      Directory.CreateDirectory(SavesDirectory)
      Logger.Trace($"{SavesDirectory} created.")
    End If
  End Sub

  Private Sub InitLogFiles()
    If Not Directory.Exists(LOGS_FOLDER) Then
      Directory.CreateDirectory(LOGS_FOLDER)
    End If

    Dim ErrorLogFileTarget = New FileTarget With {
      .Name = "ErrorLogFileTarget",
      .Layout = "${date:universalTime=False:format=yyyy-MM-dd HH\:mm\:ss} :: ${level:uppercase=true} :: ${message}${newline}${callsite}-${callsite-linenumber}${newline}${stacktrace}",
      .FileName = Path.Combine(LOGS_FOLDER, LOGS_NAME_ERROR)
    }

    ' The async wrapper queues entries and writes them from a background thread, so logging calls
    ' do not wait on file I/O.
    Dim AsyncErrorLogFileTarget = New AsyncTargetWrapper With {
      .Name = $"Async{NameOf(ErrorLogFileTarget)}",
      .WrappedTarget = ErrorLogFileTarget
    }

    ' Error and Fatal entries, with call site and stack trace, go to the error file; the trace
    ' rule below takes every level from Trace up, so errors land in both files.
    LogConfig.AddRule(LogLevel.Error, LogLevel.Fatal, AsyncErrorLogFileTarget)

    Dim TraceLogFileTarget = New FileTarget With {
      .Name = "TraceLogFileTarget",
      .Layout = "${date:universalTime=False:format=yyyy-MM-dd HH\:mm\:ss} :: ${level:uppercase=true} :: ${message}",
      .FileName = Path.Combine(LOGS_FOLDER, LOGS_NAME_TRACE)
    }

    Dim AsyncTraceLogFileTarget = New AsyncTargetWrapper With {
      .Name = $"Async{NameOf(TraceLogFileTarget)}",
      .WrappedTarget = TraceLogFileTarget
    }

    LogConfig.AddRule(LogLevel.Trace, LogLevel.Fatal, AsyncTraceLogFileTarget)

    LogManager.Configuration = LogConfig
  End Sub

  Private Sub LoadConfigs()
    Try
      ' A missing file or invalid JSON is logged as a warning and leaves the config Nothing; the
      ' check below then substitutes defaults, as it also does when the text deserializes to null.
      _AppConfig = JsonConvert.DeserializeObject(Of AppConfig)(File.ReadAllText(Path.Combine(CONFIG_FOLDER, CONFIG_NAME_APP)))
    Catch ex As Exception
      Logger.Warn(ex)
    End Try
    If AppConfig Is Nothing Then
      _AppConfig = New AppConfig
    End If

    Try
      _GitConfig = JsonConvert.DeserializeObject(Of GitConfig)(File.ReadAllText(Path.Combine(CONFIG_FOLDER, CONFIG_NAME_GIT)))
    Catch ex As Exception
      Logger.Warn(ex)
    End Try
    If GitConfig Is Nothing Then
      _GitConfig = New GitConfig
    End If
  End Sub

  Private Sub SaveConfigs()
    If Not Directory.Exists(CONFIG_FOLDER) Then
      Directory.CreateDirectory(CONFIG_FOLDER)
    End If

    ' Each file is written in its own Try, so failing to save the app config does not stop the git
    ' config from being saved.
    Try
      File.WriteAllText(Path.Combine(CONFIG_FOLDER, CONFIG_NAME_APP), JsonConvert.SerializeObject(_AppConfig, Formatting.Indented))
    Catch ex As Exception
      Logger.Warn(ex)
    End Try

    ' The saved list becomes exactly the provider's cached credentials at exit, and loaded entries
    ' that are no longer in the cache are dropped.
    GitConfig.Credentials.Clear()

    For Each Credentials In CredentialsProvider.CredentialsCache.Values
      GitConfig.Credentials.Add(Credentials)
    Next

    Try
      File.WriteAllText(Path.Combine(CONFIG_FOLDER, CONFIG_NAME_GIT), JsonConvert.SerializeObject(_GitConfig, Formatting.Indented))
    Catch ex As Exception
      Logger.Warn(ex)
    End Try
  End Sub

  ''' <summary>
  ''' These read-only auto-properties are assigned only through their underscore-prefixed backing
  ''' fields, in the constructor, LoadConfigs and InitFolders.
  ''' </summary>
  Public ReadOnly Property AppConfig As AppConfig

  Public ReadOnly Property CredentialsProvider As GitCredentialsProvider

  Public ReadOnly Property DownloadsDirectory As String

  Public ReadOnly Property GitConfig As GitConfig

  Public ReadOnly Property ModManager As BLTModManager

  Public ReadOnly Property ModOverridesDirectory As String

  Public ReadOnly Property ModsDirectory As String

  Public ReadOnly Property PD2Directory As String

  Public ReadOnly Property SavesDirectory As String

  Public ReadOnly Property SteamDirectory As String

  Public ReadOnly Property SteamLibraryFolders As ICollection(Of String)

  Public ReadOnly Property TempDirectory As String

End Class
