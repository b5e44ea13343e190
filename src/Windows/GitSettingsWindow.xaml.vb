Imports NLog

''' <summary>
''' Edits the name and e-mail that pulls sign merges with; Application saves them on exit.
''' </summary>
Public Class GitSettingsWindow
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Private CredentialsListWindow As GitCredentialsListWindow

    Public Sub New()
        InitializeComponent()

        Try
            Me.InitConfig("GitSettingsWindow")
            DataContext = My.Application.GitConfig
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub BtnCredentials_Click(sender As Object, e As RoutedEventArgs) Handles BtnCredentials.Click
        Try
            ' A closed window cannot be shown again, so a new one is created then.
            If CredentialsListWindow Is Nothing OrElse CredentialsListWindow.IsLoaded = False Then
                CredentialsListWindow = New GitCredentialsListWindow With {
                    .Owner = Me
                }
            End If

            CredentialsListWindow.Show()
            CredentialsListWindow.Activate()
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

    Private Sub GitSettingsWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            Me.SaveConfig("GitSettingsWindow")
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub
End Class
