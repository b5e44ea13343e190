Imports NLog

''' <summary>
''' Asks for the credentials of a repository URL; the fields bind to this window's own properties.
''' </summary>
Public Class GitCredentialsDialog
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New(url As String, username As String)
        InitializeComponent()

        Me.URL = url
        Me.Username = username
        DataContext = Me
    End Sub

    Public Property Password As String = String.Empty

    Public Property Save As Boolean

    Public ReadOnly Property URL As String

    Public Property Username As String

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            DialogResult = True
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub
End Class
