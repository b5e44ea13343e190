' Represents one installed mod found through its mod.txt. It reads and parses that JSON file,
' builds the mod's update sources and dependency list from it, and derives a single ModState for
' display. The constructor only records paths and wires collection events, so ModTxt and the text
' properties built on it stay Nothing until LoadModTxt succeeds. Changes to the UpdateInfos and
' Dependencies collections become PropertyChanged notices for the derived properties. Edits to
' single update entries go through the Set... methods, which raise ModState themselves.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports Newtonsoft.Json
Imports NLog

Public Class BLTMod
    Inherits ViewModel

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger() ' Logger for this class

    Private ReadOnly GameDirectoryPath As String
    Private ReadOnly ModsDirectoryPath As String
    Private ReadOnly ModTxtPath As String

    Public Sub New(gameDirectory As String, modsDirectory As String, modTxt As IO.FileInfo)
        GameDirectoryPath = gameDirectory

        ModsDirectoryPath = modsDirectory
        ModTxtPath = modTxt.FullName
        ' The mod's folder name, taken from the folder that holds mod.txt: for mods\MyMod\mod.txt
        ' it is MyMod. LoadModTxt later joins it back onto ModsDirectoryPath to find the mod's
        ' folder.
        _Directory = IO.Path.GetFileName(modTxt.DirectoryName)

        ' Only the two collections are observed, not the BLTModUpdateInfo objects inside them, so
        ' a change to one entry's state is not seen by these handlers.
        AddHandler UpdateInfos.CollectionChanged, AddressOf UpdateInfos_CollectionChanged
        AddHandler UpdateInfos.PropertyChanged, AddressOf UpdateInfos_PropertyChanged
        AddHandler Dependencies.CollectionChanged, AddressOf Dependencies_CollectionChanged
    End Sub

    Private Sub Dependencies_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged(NameOf(HasDependencies))
    End Sub

    Private Sub UpdateInfos_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged(NameOf(ManagedUpdates))
        OnPropertyChanged(NameOf(HasUpdates))
        OnPropertyChanged(NameOf(ModState))
    End Sub

    Private Sub UpdateInfos_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        OnPropertyChanged(NameOf(ManagedUpdates))
        OnPropertyChanged(NameOf(HasUpdates))
        OnPropertyChanged(NameOf(ModState))
    End Sub

    Public ReadOnly Property Author As String
        Get
            Return ModTxt?.Author
        End Get
    End Property

    Public ReadOnly Property Contact As String
        Get
            Return ModTxt?.Contact
        End Get
    End Property

    ''' <summary>
    ''' Set only by LoadModTxt, when mod.txt can't be parsed or is empty. Nothing in this class
    ''' resets it, and it outranks every other state in ModState.
    ''' </summary>
    Private Broken As Boolean

    Private ReadOnly _Dependencies As New ObservableConcurrentCollection(Of String)
    Public ReadOnly Property Dependencies As ObservableConcurrentCollection(Of String)
        Get
            Return _Dependencies
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return ModTxt?.Description
        End Get
    End Property

    Private ReadOnly _Directory As String
    Public ReadOnly Property Directory As String
        Get
            Return _Directory
        End Get
    End Property

    Public ReadOnly Property HasDependencies As Boolean
        Get
            Return _Dependencies.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasUpdates As Boolean
        Get
            Return _UpdateInfos.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Counts only entries flagged Managed. A git-repo entry that is not Managed is left out here,
    ''' although ModState treats it as managed.
    ''' </summary>
    Public ReadOnly Property ManagedUpdates As Integer
        Get
            Dim Mods As Integer = 0
            For Each Info As BLTModUpdateInfo In UpdateInfos.Values()
                If Info.Managed Then Mods += 1
            Next
            Return Mods
        End Get
    End Property

    Private _MissingDependencies As Boolean
    Public Property MissingDependencies As Boolean
        Get
            Return _MissingDependencies
        End Get

        Set
            SetField(_MissingDependencies, Value, NameOf(MissingDependencies))
            OnPropertyChanged(NameOf(ModState))
        End Set
    End Property

    ''' <summary>
    ''' States are checked in a fixed order: Broken, MissingDependencies, then ReadyToInstall and
    ''' UpdateAvailable (from managed entries only), then the managed/unmanaged mix. Example: one
    ''' managed entry in UpdateAvailable plus one unmanaged entry gives UpdateAvailable, not
    ''' PartiallyManaged. No entries at all gives Unmanaged.
    ''' </summary>
    Public ReadOnly Property ModState As ModState
        Get
            If Broken Then Return ModState.Broken
            If MissingDependencies Then Return ModState.MissingDependencies

            Dim HasManagedUpdates As Boolean = False
            Dim HasUnmanagedUpdates As Boolean = False
            Dim HasUpdateAvailable As Boolean = False
            Dim HasReadyToInstall As Boolean = False

            For Each Info As BLTModUpdateInfo In UpdateInfos.Values()
                If Info.Managed Then
                    HasManagedUpdates = True

                    If Info.UpdateState = ModUpdateInfoState.ReadyToInstall Then
                        HasReadyToInstall = True
                    ElseIf Info.UpdateState = ModUpdateInfoState.UpdateAvailable Then
                        HasUpdateAvailable = True
                    End If
                ElseIf Info.IsGitRepo Then
                    HasManagedUpdates = True
                Else
                    HasUnmanagedUpdates = True
                End If
            Next

            If HasReadyToInstall Then
                Return ModState.ReadyToInstall
            ElseIf HasUpdateAvailable Then
                Return ModState.UpdateAvailable
            ElseIf HasManagedUpdates And HasUnmanagedUpdates Then
                Return ModState.PartiallyManaged
            ElseIf HasManagedUpdates And Not HasUnmanagedUpdates Then
                Return ModState.Managed
            Else
                Return ModState.Unmanaged
            End If
        End Get
    End Property

    Private _ModTxt As JSONModTxt
    Public ReadOnly Property ModTxt As JSONModTxt
        Get
            Return _ModTxt
        End Get
    End Property

    Public ReadOnly Property ModTxtExists As Boolean
        Get
            Return IO.File.Exists(ModTxtPath)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            ' Falls back to the folder name when mod.txt is not loaded or has no name.
            Return If(ModTxt?.Name, Directory)
        End Get
    End Property


    Private ReadOnly _UpdateInfos As New ObservableConcurrentDictionary(Of String, BLTModUpdateInfo)
    Public ReadOnly Property UpdateInfos As ObservableConcurrentDictionary(Of String, BLTModUpdateInfo)
        Get
            Return _UpdateInfos
        End Get
    End Property


    ''' <summary>
    ''' Returns True once ModTxt is set, and False when mod.txt is missing, invalid or empty. It can
    ''' be called again to reload.
    ''' </summary>
    Public Function LoadModTxt() As Boolean
        ' A missing file gives False without marking the mod Broken.
        If Not IO.File.Exists(ModTxtPath) Then Return False

        Logger.Trace($"Loading mod info from {ModTxtPath}...")

        Using TextReader As IO.TextReader = New IO.StreamReader(ModTxtPath)
            Dim Json As String = TextReader.ReadToEnd
            ' A thread abort is not reported as bad json. The runtime raises it again at the end
            ' of its empty Catch.
            Try
                SetField(_ModTxt, JsonConvert.DeserializeObject(Of JSONModTxt)(Json), NameOf(ModTxt))
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                Logger.Warn(ex, $"Detected invalid json formatting in mod.txt of {Directory}.")
                Logger.Info(ex, "Trying to work around ...")

                Try
                    ' Strips whitespace outside double-quoted strings: the first group keeps each
                    ' string, including escaped quotes, and bare whitespace matches with an empty
                    ' group, so it is dropped. The next lines remove a trailing comma after a
                    ' string value, add a comma between a closing }] and the next key, and add one
                    ' between back-to-back objects. Example: {"name" : "x" ,} becomes
                    ' {"name":"x",} and then {"name":"x"}.
                    Json = Text.RegularExpressions.Regex.Replace(Json, "(""(?:[^""\\]|\\.)*"")|\s+", "$1")
                    Json = Json.Replace(""",}", """}")
                    Json = Json.Replace("""}]""", """}],""")
                    Json = Json.Replace("}{", "},{")
                    SetField(_ModTxt, JsonConvert.DeserializeObject(Of JSONModTxt)(Json), NameOf(ModTxt))
                    Logger.Info("OK.")
                Catch ex2 As Threading.ThreadAbortException
                Catch ex2 As Exception
                    ' The message logged is that of the first parse error, not the repaired
                    ' attempt.
                    Logger.Warn($"Could not fix: '{ex.Message}'. {Directory} will be ignored")
                    Broken = True
                    Return False
                End Try
            End Try

        End Using

        ' An empty mod.txt or a JSON null parses to Nothing without an error; the mod is ignored
        ' like one with invalid json.
        If ModTxt Is Nothing Then
            Broken = True
            Return False
        End If

        ' When mod.txt has no updates list, entries from an earlier load stay in place. A git
        ' entry added before is kept, and the count check below then adds no second one.
        If ModTxt.Updates IsNot Nothing Then
            ' Add updates defined in mod.txt
            For Each Key As String In UpdateInfos.Keys()
                UpdateInfos.Remove(Key)
            Next
            For Each Update As JSONModTxtUpdate In ModTxt.Updates
                UpdateInfos.Add(Update.Identifier, New BLTModUpdateInfo(GameDirectoryPath, ModsDirectoryPath, Directory, Update))
            Next
        End If

        Dim ModPath As String = IO.Path.Combine(ModsDirectoryPath, Directory)

        If UpdateInfos.Count = 0 AndAlso FSUtils.Exists(IO.Path.Combine(ModPath, ".git"), True) Then
            ' Only add single git repo if it's a git repo and no updates are defined
            Dim GitUpdate As New BLTModUpdateInfo(GameDirectoryPath, ModsDirectoryPath, Directory)
            UpdateInfos.Add(GitUpdate.Identifier, GitUpdate)
        End If

        ' Add dependencies
        If ModTxt.Dependencies IsNot Nothing Then
            ' As with updates, the list is replaced only when mod.txt has one; otherwise the
            ' previous list remains.
            Dependencies.Clear
            Dependencies.AddFromEnumerable(ModTxt.Dependencies)
        End If

        Return True
    End Function

    ''' <summary>
    ''' ModState is raised by hand because the collection handlers don't see a change made inside an
    ''' entry.
    ''' </summary>
    Public Sub SetReadyToInstallByIdentifier(identifier As String, value As Boolean)
        UpdateInfos(identifier).ReadyToInstall = value
        OnPropertyChanged(NameOf(ModState))
    End Sub

    Public Sub SetUpdateAvailableByIdentifier(identifier As String, value As Boolean)
        UpdateInfos(identifier).UpdateAvailable = value
        OnPropertyChanged(NameOf(ModState))
    End Sub

    Public Sub SetUpdateAvailableByPath(path As String, value As Boolean)
        ' Matches every entry whose Path equals the given path and raises ModState once per match.
        ' With no match, nothing changes and nothing is raised.
        For Each UpdateInfo As BLTModUpdateInfo In UpdateInfos.Values().Where(Function(x) x.Path = path)
            UpdateInfo.UpdateAvailable = value
            OnPropertyChanged(NameOf(ModState))
        Next
    End Sub
End Class
