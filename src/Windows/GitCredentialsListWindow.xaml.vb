Imports NLog

Public Class GitCredentialsListWindow
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New()
        InitializeComponent()

        Try
            ' The key matches the SaveConfig call in Closing; a failure here is only logged, so
            ' the window still opens.
            Me.InitConfig("GitCredentialsListWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private ReadOnly Property ViewModel As GitCredentialsListWindowViewModel
        Get
            ' DataContext is not assigned in this class; the cast throws if it holds another type,
            ' and each handler's catch then only logs.
            Return DirectCast(DataContext, GitCredentialsListWindowViewModel)
        End Get
    End Property

    Private Sub BtnRemove_Click(sender As Object, e As RoutedEventArgs) Handles BtnRemove.Click
        Try
            ' Copied first: the grid's selection, and so SelectedCredentials, changes as entries go.
            For Each URL As String In ViewModel.SelectedCredentials.ToList()
                ViewModel.RemoveCachedCredentials(URL)
            Next
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub GridCredentials_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GridCredentials.SelectionChanged
        Try
            ' Rebuilt from the grid's whole selection on each change, not from the added and
            ' removed items, so the list always mirrors the grid; an item that is not
            ' GitCredentials makes the loop throw.
            ViewModel.SelectedCredentials.Clear()
            For Each Item As GitCredentials In GridCredentials.SelectedItems
                ViewModel.SelectedCredentials.Add(Item.URL)
            Next
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub GitCredentialsListWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            Me.SaveConfig("GitCredentialsListWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub
End Class
