' Hosts the main window's UI: an NLog target that writes log lines into the window's rich text
' box, the button and grid handlers that forward work to MainWindowViewModel, and saving of window
' placement. The constructor registers a logging rule in My.Application.LogConfig, and SetLogLevel
' later changes that same rule when the level combo boxes change. When the view model raises
' BackgroundThreadChanged, each grid's sort column is cached while busy and reapplied when idle.
' Every handler catches its own exceptions and logs them through Logger, so no UI event lets an
' exception escape.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports NLog
Imports NLog.Config
Imports NLog.Targets
Imports NLog.Targets.Wrappers

Public Class MainWindow
    ''' <summary>
    ''' Shared by all instances; its output also reaches RtbLog once the rule built in the
    ''' constructor is active.
    ''' </summary>
    Private Shared ReadOnly Logger As Logger = NLog.LogManager.GetCurrentClassLogger()

    Private ReadOnly WpfRichTextBoxTarget As NLogWPF.WpfRichTextBoxTarget
    ''' <summary>
    ''' The rich text box target is reached only through this async wrapper, so logging calls do not
    ''' write into the control themselves.
    ''' </summary>
    Private ReadOnly WpfRichTextBoxTargetAsync As AsyncTargetWrapper
    ''' <summary>
    ''' Built once and kept so SetLogLevel can change its levels in place instead of adding another
    ''' rule to the configuration.
    ''' </summary>
    Private _LoggingRule As New LoggingRule()

    ''' <summary>
    ''' Cached sort for GridBLTUpdates: column 3 descending until a busy period finds a sorted
    ''' column. The next two fields do the same for the Git and mods grids.
    ''' </summary>
    Private LastBLTUpdatesSorting As New SortingInfo(3, ComponentModel.ListSortDirection.Descending)
    Private LastGitRepositoriesSorting As New SortingInfo(3, ComponentModel.ListSortDirection.Descending)
    Private LastModsSorting As New SortingInfo(0, ComponentModel.ListSortDirection.Ascending)

    Private SettingsWindow As GitSettingsWindow
    Private ViewModel As MainWindowViewModel

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            Me.InitConfig("MainWindow")

            ' The backslash escapes the colons in the time format, because NLog uses a colon to
            ' separate layout renderer options. MaxLines caps how many lines the box keeps.
            WpfRichTextBoxTarget = New NLogWPF.WpfRichTextBoxTarget With {
                .Name = "WpfRichTextBoxTarget",
                .FormName = NameOf(MainWindow),
                .ControlName = "RtbLog",
                .UseDefaultRowColoringRules = True,
                .AutoScroll = My.Application.AppConfig.AutoScroll,
                .MaxLines = 100000,
                .Layout = "[${date:universalTime=False:format=HH\:mm\:ss}] :: [${level:uppercase=true}] :: ${message}"
            }
            WpfRichTextBoxTargetAsync = New AsyncTargetWrapper With {
                .Name = $"Async{NameOf(WpfRichTextBoxTarget)}",
                .WrappedTarget = WpfRichTextBoxTarget
            }
            ' Attaches the async wrapper, not the inner target, so all rule output goes through
            ' the wrapper.
            _LoggingRule.Targets.Add(WpfRichTextBoxTargetAsync)
            _LoggingRule.SetLoggingLevels(My.Application.AppConfig.MinLogLevel, My.Application.AppConfig.MaxLogLevel)
            My.Application.LogConfig.LoggingRules.Add(_LoggingRule)
            ' Reassigning the configuration makes NLog apply the rule that was just added.
            LogManager.Configuration = My.Application.LogConfig

            ViewModel = New MainWindowViewModel
            ' Subscribed before DataContext is set so sort caching is in place before the bindings
            ' use the view model.
            AddHandler ViewModel.BackgroundThreadChanged, AddressOf BackgroundThreadChanged
            DataContext = ViewModel
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called with busy True before background work and False after it. Dispatcher.Invoke runs each
    ''' block on the UI thread and waits for it, so the grids are only touched from that thread
    ''' whatever thread raises the event.
    ''' </summary>
    Private Sub BackgroundThreadChanged(busy As Boolean)
        Try
            If busy Then
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        ' Cache sorting information for all grids.
                        For iCol = 0 To GridInstalledMods.Columns.Count - 1
                            ' If several columns report a direction, the highest index wins. If
                            ' none does, the earlier cached value stays. Example: column 2 of
                            ' GridInstalledMods sorted Ascending gives SortingInfo(2, Ascending).
                            Dim column As DataGridColumn = GridInstalledMods.Columns(iCol)

                            If column.SortDirection.HasValue Then
                                LastModsSorting = New SortingInfo(iCol, column.SortDirection.GetValueOrDefault())
                            End If
                        Next

                        For iCol = 0 To GridBLTUpdates.Columns.Count - 1
                            Dim column As DataGridColumn = GridBLTUpdates.Columns(iCol)

                            If column.SortDirection.HasValue Then
                                LastBLTUpdatesSorting = New SortingInfo(iCol, column.SortDirection.GetValueOrDefault())
                            End If
                        Next

                        For iCol = 0 To GridGitRepositories.Columns.Count - 1
                            Dim column As DataGridColumn = GridGitRepositories.Columns(iCol)

                            If column.SortDirection.HasValue Then
                                LastGitRepositoriesSorting = New SortingInfo(iCol, column.SortDirection.GetValueOrDefault())
                            End If
                        Next
                    End Sub,
                    DispatcherPriority.Background)
            Else
                Application.Current.Dispatcher.Invoke(
                    Sub()
                        ' Apply cached sorting information back to all grids.
                        If LastModsSorting IsNot Nothing Then
                            ' Reapplies the index and direction captured when busy went True, such
                            ' as (2, Ascending) from the example above.
                            GridInstalledMods.Sort(LastModsSorting.ColumnIndex, LastModsSorting.Direction)
                        End If

                        If LastBLTUpdatesSorting IsNot Nothing Then
                            GridBLTUpdates.Sort(LastBLTUpdatesSorting.ColumnIndex, LastBLTUpdatesSorting.Direction)
                        End If

                        If LastGitRepositoriesSorting IsNot Nothing Then
                            GridGitRepositories.Sort(LastGitRepositoriesSorting.ColumnIndex, LastGitRepositoriesSorting.Direction)
                        End If
                    End Sub,
                    DispatcherPriority.Background)
            End If
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnBLTRecheck_Click(sender As Object, e As RoutedEventArgs) Handles BtnBLTRecheck.Click
        Try
            ' This and the failed-recheck handler call the same method and differ only in the flag
            ' passed.
            ViewModel.CheckForUpdatesBLT(True)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnBLTRecheckFailed_Click(sender As Object, e As RoutedEventArgs) Handles BtnBLTRecheckFailed.Click
        Try
            ViewModel.CheckForUpdatesBLT(False)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnBLTUpdateAll_Click(sender As Object, e As RoutedEventArgs) Handles BtnBLTUpdateAll.Click
        Try
            ViewModel.UpdateAllBLT()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnBLTUpdateSelected_Click(sender As Object, e As RoutedEventArgs) Handles BtnBLTUpdateSelected.Click
        Try
            ViewModel.UpdateSelectedBLT()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitClone_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitClone.Click
        Try
            Dim CloneWindow As New GitCloneDialog With {
                .Owner = Me
            }
            ' ShowDialog returns a nullable Boolean. GetValueOrDefault treats both Nothing and
            ' False as a cancel.
            Dim Result = CloneWindow.ShowDialog()

            If Result.GetValueOrDefault Then
                Dim RemoteURL As String = CloneWindow.RemoteURL
                Dim LocalPath As String = CloneWindow.LocalPath
                Dim CredentialsHandler = My.Application.CredentialsProvider.CredentialsHandler

                Logger.Info($"Cloning from '{RemoteURL}' to '{LocalPath}' ...")
                ' The clone runs here on the UI thread, and only after it returns is a GitRepo
                ' built on LocalPath and registered. LoadNewMods then runs last.
                GitUtils.Clone(CredentialsHandler, RemoteURL, LocalPath)
                ViewModel.ModManager.AddManagedGitRepoAsync(New GitRepo(CredentialsHandler, LocalPath))
                ViewModel.LoadNewMods()
            End If
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitRecheck_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitRecheck.Click
        Try
            ViewModel.CheckForUpdatesGit(True)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitRecheckFailed_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitRecheckFailed.Click
        Try
            ViewModel.CheckForUpdatesGit(False)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitSettings_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitSettings.Click
        Try
            ' Keeps a single settings window. A closed window reports IsLoaded False and cannot be
            ' shown again, so a new one is created.
            If SettingsWindow Is Nothing OrElse SettingsWindow.IsLoaded = False Then
                SettingsWindow = New GitSettingsWindow With {
                    .Owner = Me
                }
            End If

            SettingsWindow.Show()
            ' Show alone does not bring an already open window to the front, so Activate follows.
            SettingsWindow.Activate()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitUpdateAll_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitUpdateAll.Click
        Try
            ViewModel.UpdateAllGit()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnGitUpdateSelected_Click(sender As Object, e As RoutedEventArgs) Handles BtnGitUpdateSelected.Click
        Try
            ViewModel.UpdateSelectedGit()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnLaunchPD2_Click(sender As Object, e As RoutedEventArgs) Handles BtnLaunchPD2.Click
        Try
            Dim PayDay2Launcher = IO.Path.Combine(My.Application.SteamDirectory, STEAM_EXE)
            ' The launcher gets -applaunch followed by PD2_APPID as its arguments.
            Dim PayDay2Args = $"-applaunch {PD2_APPID}"

            Logger.Info($"Launching {PD2_FOLDER}...")
            Logger.Trace($"{PayDay2Launcher} {PayDay2Args}")
            Process.Start(PayDay2Launcher, PayDay2Args)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnModsReload_Click(sender As Object, e As RoutedEventArgs) Handles BtnModsReload.Click
        Try
            ' ReloadMods runs before LoadNewMods, the same order used after a clone.
            ViewModel.ReloadMods()
            ViewModel.LoadNewMods()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both combo boxes share this handler. SetLogLevel reads the levels from
    ''' My.Application.AppConfig, not from the combo boxes sent as sender.
    ''' </summary>
    Private Sub CboLogLevel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CboMinLogLevel.SelectionChanged, CboMaxLogLevel.SelectionChanged
        Try
            SetLogLevel()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub ChkAutoScroll_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles ChkAutoScroll.Checked, ChkAutoScroll.Unchecked
        Try
            ' Copies the view model value onto the target for both Checked and Unchecked, so the
            ' target follows the box in both directions.
            WpfRichTextBoxTarget.AutoScroll = ViewModel.AutoScroll
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub Grid_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles GridInstalledMods.PreviewKeyDown, GridBLTUpdates.PreviewKeyDown, GridGitRepositories.PreviewKeyDown
        Try
            Dim DataGrid = TryCast(sender, DataGrid)

            If DataGrid IsNot Nothing Then
                ' PreviewKeyDown fires before the DataGrid handles the key, so setting Handled
                ' here stops the grid from acting on it. The check only applies to Down when the
                ' selected row is the last item.
                If e.Key = Key.Down AndAlso DataGrid.SelectedIndex = DataGrid.Items.Count - 1 Then
                    ' Prevent down-arrow/Enter from looping from last row to first row when cursor is
                    ' already in last row.
                    e.Handled = True
                ElseIf e.Key = Key.Escape Then
                    ' Deselect all rows when Escape is pressed.
                    DataGrid.SelectedIndex = -1
                End If
            End If
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub GridBLTUpdates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GridBLTUpdates.SelectionChanged
        Try
            ' The list is rebuilt from SelectedItems on every change instead of applying the added
            ' and removed items. This keeps it an exact copy of the grid's selection.
            ViewModel.SelectedBLTUpdates.Clear()
            For Each Item As BLTUpdate In GridBLTUpdates.SelectedItems
                ViewModel.SelectedBLTUpdates.Add(Item)
            Next
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub GridGitRepositories_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GridGitRepositories.SelectionChanged
        Try
            ViewModel.SelectedGitUpdates.Clear()
            ' Each item is cast to GitRepo, matching the objects the grid is bound to.
            For Each Item As GitRepo In GridGitRepositories.SelectedItems
                ViewModel.SelectedGitUpdates.Add(Item)
            Next
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Uses the same "MainWindow" key as InitConfig in the constructor. The move, resize
            ' and state handlers below call it with that key too.
            Me.SaveConfig("MainWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try
            ' ContentRendered runs after the window has first been drawn. Sizing and placement
            ' happen there, and only then does LoadNewMods run.
            Me.SizeToFit()
            Me.MoveIntoView()
            ViewModel.LoadNewMods()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        Try
            Me.SaveConfig("MainWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            Me.SaveConfig("MainWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        Try
            Me.SaveConfig("MainWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub SetLogLevel()
        ' Changes the rule created in the constructor in place. Reassigning the configuration
        ' afterwards makes NLog apply the new levels.
        _LoggingRule.SetLoggingLevels(My.Application.AppConfig.MinLogLevel, My.Application.AppConfig.MaxLogLevel)
        LogManager.Configuration = My.Application.LogConfig
    End Sub

End Class
