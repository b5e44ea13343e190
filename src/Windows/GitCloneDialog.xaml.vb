Imports NLog

Public Class GitCloneDialog
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Public ReadOnly Property LocalPath As String
        Get
            Return TxtLocalPath.Text
        End Get
    End Property

    Public ReadOnly Property RemoteURL As String
        Get
            Return TxtRemoteURL.Text
        End Get
    End Property

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            ' Closes the window and makes ShowDialog return True; WPF throws if the window was not
            ' opened with ShowDialog, and the catch only logs that.
            DialogResult = True
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub
End Class
