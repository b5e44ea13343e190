' Wraps LibGit2Sharp clone, fetch and pull so that each operation receives the caller's
' credentials handler through its fetch options. Pull combines the same fetch settings, which
' download all tags, with merge settings that commit a successful merge automatically and stop on
' conflicts. The signature from gitName and gitMail is stamped with the current time.
Imports LibGit2Sharp
Imports LibGit2Sharp.Handlers

Public Class GitUtils
    Public Shared Sub Clone(credentialsHandler As CredentialsHandler, url As String, path As String)
        Dim cloneOptions As CloneOptions = GetCloneOptions(credentialsHandler)

        Repository.Clone(url, path, cloneOptions)
    End Sub

    Public Shared Sub Fetch(credentialsHandler As CredentialsHandler, repo As Repository, remote As Remote)
        Dim logMessage As String = String.Empty

        ' The refspecs come from the remote's own configuration, so only what that remote is set
        ' up to fetch is requested.
        Commands.Fetch(repo, remote.Name, remote.RefSpecs.Select(Function(x) x.Specification), GetFetchOptions(credentialsHandler), logMessage)

        If Not String.IsNullOrEmpty(logMessage) Then
            Throw New Exception(logMessage)
        End If
    End Sub

    Public Shared Function Pull(credentialsHandler As CredentialsHandler, repo As Repository, gitName As String, gitMail As String) As MergeResult
        Dim pullOptions As PullOptions = GetPullOptions(credentialsHandler)

        ' The signature is used as the author of any merge commit the pull creates when it cannot
        ' fast-forward.
        Return Commands.Pull(repo, GetSignature(gitName, gitMail), pullOptions)
    End Function

    Private Shared Function GetCloneOptions(credentialsHandler As CredentialsHandler) As CloneOptions
        Return New CloneOptions(New FetchOptions With {.CredentialsProvider = credentialsHandler})
    End Function

    Private Shared Function GetFetchOptions(credentialsHandler As CredentialsHandler) As FetchOptions
        ' TagFetchMode.All downloads every tag from the remote, not only tags reachable from
        ' fetched branches.
        Return New FetchOptions With {
            .CredentialsProvider = credentialsHandler,
            .TagFetchMode = TagFetchMode.All
        }
    End Function

    Private Shared Function GetMergeOptions() As MergeOptions
        ' FastForwardStrategy.Default fast-forwards when possible and otherwise merges.
        ' FailOnConflict makes a conflicting pull fail instead of leaving conflict markers in the
        ' working tree.
        Return New MergeOptions With {
            .CommitOnSuccess = True,
            .FailOnConflict = True,
            .FastForwardStrategy = FastForwardStrategy.Default,
            .FileConflictStrategy = CheckoutFileConflictStrategy.Normal,
            .FindRenames = True,
            .MergeFileFavor = MergeFileFavor.Normal
        }
    End Function

    Private Shared Function GetPullOptions(credentialsHandler As CredentialsHandler) As PullOptions
        Return New PullOptions With {
            .FetchOptions = GetFetchOptions(credentialsHandler),
            .MergeOptions = GetMergeOptions()
        }
    End Function

    Private Shared Function GetSignature(gitName As String, gitMail As String) As Signature
        Return New Signature(gitName, gitMail, DateTimeOffset.Now)
    End Function
End Class
