Imports System.Collections.Concurrent
Imports LibGit2Sharp
Imports LibGit2Sharp.Handlers
Imports NLog

Partial Public Class GitCredentialsProvider : Inherits ThreadedViewModel

#Region "constructors"

    Public Sub New(credentials As ICollection(Of GitCredentials))
        Try
            'setup from stored credentials
            For Each credential As GitCredentials In credentials
                Me.CredentialsCache.Add(credential.URL, credential)
            Next credential
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
            Throw
        End Try
    End Sub

#Region "functions"

    ''' <summary>
    ''' Called by git when we try to update a private repo; passed to GitUtils.Fetch
    ''' </summary>
    Private Function CredentialsHandler_Callback(url As String, usernameFromUrl As String, types As SupportedCredentialTypes) As Credentials

        Try
            'The CredentialsHandler to satisfy a governing authentication session gets called continously until either credentials without an error are returned or null is returned.
            '  - arguments: url, usernameFromUrl, types
            '  - To be user-friendly we cache credentials the user chose to save, to reuse them automatically for the same url.

            Dim currentCredentials As New UsernamePasswordCredentials With {.Username = My.Application.GitConfig.GitName, .Password = String.Empty}

            If Me.CredentialsCache.ContainsKey(url) Then
                Dim cachedCredentials = Me.CredentialsCache(url)
                currentCredentials.Username = cachedCredentials.Username
                currentCredentials.Password = cachedCredentials.Password
            Else
                ' libgit2 calls this on the thread that fetches, often a worker thread, so the dialog
                ' is made and shown on the UI thread.
                Dim dialog = My.Application.Dispatcher.Invoke(Function() New GitCredentialsDialog(url, currentCredentials.Username))
                If My.Application.Dispatcher.Invoke(Function() dialog.ShowDialog) = True Then
                    currentCredentials.Username = dialog.Username
                    currentCredentials.Password = dialog.Password
                    If dialog.Save = True Then
                        Me.CredentialsCache.Add(url, New GitCredentials With {.Username = currentCredentials.Username, .URL = url, .Password = currentCredentials.Password})
                    End If
                Else
                    ' A cancelled dialog returns Nothing, so git stops asking and the fetch fails.
                    Return Nothing
                End If
            End If

            Return currentCredentials

        Catch ex As Exception
            Logger.Error(ex, ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Queues Remove as an asynchronous action.
    ''' </summary>
    Public Sub RemoveAsync(url As String)
        Me.PushAsyncAction(
            Sub()
                Me.Remove(url)
            End Sub
            )
    End Sub

    ''' <summary>
    ''' Removes the cached credential for the selected url from Me.CredentialsCache
    ''' </summary>
    Private Sub Remove(url As String)
        Try
            Me.CredentialsCache.Remove(url)
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
        End Try
    End Sub

#End Region ' functions

#End Region ' constructors

#Region "declarations"

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Private _CredentialsCache As New ObservableConcurrentDictionary(Of String, GitCredentials)
    Private _CredentialsHandler As New CredentialsHandler(AddressOf Me.CredentialsHandler_Callback)

#Region "properties"

    Public ReadOnly Property CredentialsCache As ObservableConcurrentDictionary(Of String, GitCredentials)
        Get
            Return Me._CredentialsCache
        End Get
    End Property

    Public ReadOnly Property CredentialsHandler As CredentialsHandler
        Get
            Return Me._CredentialsHandler
        End Get
    End Property

#End Region ' properties

#End Region ' declarations

End Class
