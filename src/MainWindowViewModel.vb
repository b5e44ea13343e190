' Backs the main window. It exposes settings kept in My.Application.AppConfig, the shared mod
' manager, the user's BLT and git update selections, and commands that forward to the manager's
' async methods. The manager's IsBusy changes become the BackgroundThreadChanged event.
' IsBLTSelectedAndNotBusy and IsGitSelectedAndNotBusy stay current by listening to both the
' selection collections and the manager. Each command does nothing when no manager is set.
Imports NLog

Public Class MainWindowViewModel
    Inherits ViewModel

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger() ' Logger for this class

    Public Delegate Sub BackgroundThreadChangedEventHandler(busy As Boolean)

    Public Sub New()
        AddHandler _SelectedBLTUpdates.CollectionChanged, AddressOf SelectedBLTUpdates_CollectionChanged
        AddHandler _SelectedGitUpdates.CollectionChanged, AddressOf SelectedGitUpdates_CollectionChanged
        ' The handler is attached to the manager returned at construction, so
        ' My.Application.ModManager must already be set when this object is created.
        AddHandler ModManager.PropertyChanged, AddressOf ModManager_PropertyChanged
    End Sub

    Public Event BackgroundThreadChanged As BackgroundThreadChangedEventHandler

    Private Sub ModManager_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Other manager properties are ignored. On IsBusy, both flags are re-raised because each
        ' includes Not IsBusy.
        If Not e.PropertyName.Equals(NameOf(BLTModManager.IsBusy)) Then Return
        RaiseEvent BackgroundThreadChanged(ModManager.IsBusy)
        OnPropertyChanged(NameOf(IsBLTSelectedAndNotBusy))
        OnPropertyChanged(NameOf(IsGitSelectedAndNotBusy))
    End Sub

    Private Sub SelectedBLTUpdates_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(NameOf(IsBLTSelectedAndNotBusy))
    End Sub

    Private Sub SelectedGitUpdates_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged(NameOf(IsGitSelectedAndNotBusy))
    End Sub

    'Custom Settings start

    '   windows start
    Public Property AutoScroll As Boolean
        Get
            Return My.Application.AppConfig.AutoScroll
        End Get

        Set
            My.Application.AppConfig.AutoScroll = Value
            OnPropertyChanged(NameOf(AutoScroll))
        End Set
    End Property

    Public ReadOnly Property CanLaunchPD2 As Boolean
        Get
            ' Computed on each read; no change notice is raised for it here.
            Return My.Application.SteamDirectory IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsBLTSelectedAndNotBusy As Boolean
        Get
            ' Selection changes, the setter and every IsBusy change of the manager raise this property.
            Return _SelectedBLTUpdates IsNot Nothing AndAlso _SelectedBLTUpdates.Count > 0 AndAlso ModManager IsNot Nothing AndAlso Not ModManager.IsBusy
        End Get
    End Property

    Public ReadOnly Property IsGitSelectedAndNotBusy As Boolean
        Get
            Return _SelectedGitUpdates IsNot Nothing AndAlso _SelectedGitUpdates.Count > 0 AndAlso ModManager IsNot Nothing AndAlso Not ModManager.IsBusy
        End Get
    End Property
    '   windows end

    '   logging start
    Public ReadOnly Property LogLevels() As IEnumerable(Of LogLevel)
        Get
            Return LogLevel.AllLevels
        End Get
    End Property

    Public Property MaxLogLevel As LogLevel
        Get
            Return My.Application.AppConfig.MaxLogLevel
        End Get

        Set(value As LogLevel)
            ' Nothing is ignored, so the stored level can't be cleared through this property.
            If value Is Nothing Then Return
            My.Application.AppConfig.MaxLogLevel = value
            OnPropertyChanged(NameOf(MaxLogLevel))
        End Set
    End Property

    Public Property MinLogLevel As LogLevel
        Get
            Return My.Application.AppConfig.MinLogLevel
        End Get

        Set(value As LogLevel)
            If value Is Nothing Then Return
            My.Application.AppConfig.MinLogLevel = value
            OnPropertyChanged(NameOf(MinLogLevel))
        End Set
    End Property
    '   logging end
    'Custom Settings end

    Public ReadOnly Property ModManager As BLTModManager
        Get
            Return My.Application.ModManager
        End Get
    End Property

    ''' <summary>
    ''' The initial collection gets its handler in the constructor; later ones get it in the setter.
    ''' </summary>
    Dim _SelectedBLTUpdates As New ObjectModel.ObservableCollection(Of BLTUpdate)
    Public Property SelectedBLTUpdates As ObjectModel.ObservableCollection(Of BLTUpdate)
        Get
            Return _SelectedBLTUpdates
        End Get

        Set
            ' The selection handler moves from the old collection to the new one.
            If _SelectedBLTUpdates IsNot Nothing Then RemoveHandler _SelectedBLTUpdates.CollectionChanged, AddressOf SelectedBLTUpdates_CollectionChanged
            ' SetField raises SelectedBLTUpdates only when a different collection is assigned. The
            ' flag is raised either way, since the new collection may have a different count.
            SetField(_SelectedBLTUpdates, Value, NameOf(SelectedBLTUpdates))
            If _SelectedBLTUpdates IsNot Nothing Then AddHandler _SelectedBLTUpdates.CollectionChanged, AddressOf SelectedBLTUpdates_CollectionChanged
            OnPropertyChanged(NameOf(IsBLTSelectedAndNotBusy))
        End Set
    End Property

    Dim _SelectedGitUpdates As New ObjectModel.ObservableCollection(Of GitRepo)
    Public Property SelectedGitUpdates As ObjectModel.ObservableCollection(Of GitRepo)
        Get
            Return _SelectedGitUpdates
        End Get

        Set
            If _SelectedGitUpdates IsNot Nothing Then RemoveHandler _SelectedGitUpdates.CollectionChanged, AddressOf SelectedGitUpdates_CollectionChanged
            SetField(_SelectedGitUpdates, Value, NameOf(SelectedGitUpdates))
            If _SelectedGitUpdates IsNot Nothing Then AddHandler _SelectedGitUpdates.CollectionChanged, AddressOf SelectedGitUpdates_CollectionChanged
            OnPropertyChanged(NameOf(IsGitSelectedAndNotBusy))
        End Set
    End Property

    Public ReadOnly Property Version As String
        Get
            Return $"{My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor}.{My.Application.Info.Version.Build}"
        End Get
    End Property

    Public Sub CheckForUpdatesBLT(all As Boolean)
        ModManager?.CheckForUpdatesBLTAsync(all)
    End Sub

    Public Sub CheckForUpdatesGit(all As Boolean)
        ModManager?.CheckForUpdatesGitAsync(all)
    End Sub

    Public Sub LoadNewMods()
        ModManager?.LoadNewModsAsync()
    End Sub

    Public Sub ReloadMods()
        ModManager?.ReloadModsAsync()
    End Sub

    Public Sub UpdateAllBLT()
        ModManager?.UpdateAllBLTAsync()
    End Sub

    Public Sub UpdateAllGit()
        ModManager?.UpdateAllGitAsync()
    End Sub

    Public Sub UpdateSelectedBLT()
        ModManager?.UpdateAsync(SelectedBLTUpdates)
    End Sub

    Public Sub UpdateSelectedGit()
        ModManager?.UpdateAsync(SelectedGitUpdates)
    End Sub
End Class
