Imports System.Collections.Concurrent
Imports System.Text
Imports LibGit2Sharp
Imports LibGit2Sharp.Handlers
Imports NLog


''' <summary>
''' Wraps one local Git repository at a fixed path, using LibGit2Sharp, for update checks and pulls.
''' CheckForUpdate opens the repository, records the head, remotes and tracking details, fetches the
''' tracked remote, and derives UpdateState. PerformUpdate pulls only when that state is
''' UpdateAvailable, so it does nothing until a check has found new remote commits. Both methods use
''' the CredentialsHandler given at construction for network access. RelatedMods edits refresh
''' RelatedModsString and HasRelatedMods through a handler wired in the constructor.
''' </summary>
Public Class GitRepo : Inherits ViewModel

#Region "constructors"

    ''' <summary>
    ''' The handler is copied into a read-only field, so reassigning the caller's variable later has
    ''' no effect here.
    ''' </summary>
    Public Sub New(ByRef credentialsHandler As CredentialsHandler, path As String)
        Me.CredentialsHandler = credentialsHandler
        Me._Path = path

        Me._RelatedMods = New Concurrent.ObservableConcurrentDictionary(Of String, String)
        AddHandler Me.RelatedMods.CollectionChanged, AddressOf Me.RelatedMods_CollectionChanged
    End Sub

#End Region ' constructors

#Region "functions"

    ''' <summary>
    ''' Listens to RelatedMods.CollectionChanged
    ''' </summary>
    Private Sub RelatedMods_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("HasRelatedMods")
        ' Joins the values with ", " and drops the last separator. For example, X and Y give "X,
        ' Y"; an empty dictionary gives "".
        Dim sb As New StringBuilder()
        For Each entry As String In RelatedMods.Values
            sb.Append(String.Format("{0}, ", entry))
        Next entry
        If sb.Length > 2 Then
            sb.Remove(sb.Length - 2, 2)
        End If
        Me.SetField(_RelatedModsString, sb.ToString, "RelatedModsString")
    End Sub

    ''' <summary>
    ''' Builds the GitRepo.Head, GitRepo.LocalHead, GitRepo.Remotes, GitRepo.OriginHead (via GitUtils.Fetch), GitRepo.OriginFetchURL, GitRepo.BehindBy, GitRepo.AheadBy
    ''' , GitRepo.OriginBranch and GitRepo.UpdateState
    ''' </summary>
    Public Sub CheckForUpdate()
        ' Checking is published first. Every Exit Try below jumps to the single final assignment
        ' of resultState.
        Me.SetField(Me._UpdateState, GitRepoState.Checking, "UpdateState")
        Dim resultState As GitRepoState = GitRepoState.Unknown

        Try
            Dim sb As New StringBuilder
            Dim localHeadCommit As Commit = Nothing
            Dim originHeadCommit As Commit = Nothing

            Using repo As New Repository(Me.Path)

                'Head
                Me.SetField(Me._Head, repo.Head.FriendlyName, "Head")
                ' First on the head's commit log is its tip. An empty log makes First throw, which
                ' the outer catch turns into UpdateCheckFailed.
                localHeadCommit = repo.Head.Commits.First
                Me.SetField(Me._LocalHead, localHeadCommit.Sha, "LocalHead")

                'Remotes
                Me._Remotes = repo.Network.Remotes
                ' With no remotes, the check stops here as NoRemotes, and dirtiness is never
                ' examined.
                If Me.Remotes.Count = 0 Then
                    resultState = GitRepoState.NoRemotes
                    Exit Try
                End If
                sb.Clear()
                For Each currentRemote As Remote In Me.Remotes
                    If sb.Length > 0 Then sb.Append($", ")
                    sb.Append($"{currentRemote.Name}")
                Next currentRemote
                Me.SetField(Me._RemotesString, sb.ToString, "RemotesString")

                'Tracking branch
                If repo.Head.IsTracking Then

                    Me.OriginBranch = repo.Head.TrackedBranch.FriendlyName
                    Dim originName As String = repo.Head.TrackedBranch.RemoteName
                    Dim origin As Remote = Me.Remotes(originName)

                    ' A tracked branch whose remote is missing from the collection fails the
                    ' check.
                    If origin Is Nothing Then
                        Logger.Trace($"Remote not found: '{originName}'")
                        resultState = GitRepoState.UpdateCheckFailed
                        Exit Try
                    End If
                    Me.SetField(Me._OriginFetchURL, origin.Url, "OriginFetchURL")

                    Logger.Trace($"Fetching '{OriginBranch}' ...")
                    Try
                        ' Fetching refreshes the remote-tracking branch, so the tip and the
                        ' ahead/behind counts read below reflect the remote.
                        GitUtils.Fetch(CredentialsHandler, repo, origin)
                        originHeadCommit = repo.Head.TrackedBranch.Commits.First

                        Me.SetField(Me._OriginHead, originHeadCommit.Sha, "OriginHead")

                        ' Counts default to 0 when no value is reported.
                        Me.SetField(Me._BehindBy, repo.Head.TrackingDetails.BehindBy.GetValueOrDefault(0), "BehindBy")
                        Me.SetField(Me._AheadBy, repo.Head.TrackingDetails.AheadBy.GetValueOrDefault(0), "AheadBy")

                    Catch ex As Exception
                        Logger.Error(ex, ex.Message)
                        resultState = GitRepoState.UpdateCheckFailed
                        Exit Try
                    End Try
                    ' Exit Try inside the inner catch leaves only the inner block, so this line is
                    ' what ends the outer one.
                    If resultState = GitRepoState.UpdateCheckFailed Then Exit Try

                End If

                Logger.Trace($"Checking local repo status: {Me._Head}")
                ' Uncommitted changes take precedence over any available update.
                If repo.RetrieveStatus.IsDirty Then
                    Logger.Trace($"Repo is dirty: {Me._Head}")
                    resultState = GitRepoState.IsDirty
                    Exit Try
                End If

                ' Examples: behind 2 with a tip not in local history gives UpdateAvailable; behind
                ' 0 and ahead 3 gives UpToDate. A head with no tracking branch always ends as
                ' UpToDate.
                If (repo.Head.IsTracking) AndAlso (originHeadCommit IsNot Nothing) AndAlso (Not repo.Commits.Contains(originHeadCommit)) AndAlso (BehindBy > 0) Then
                    resultState = GitRepoState.UpdateAvailable
                Else
                    resultState = GitRepoState.UpToDate
                End If

            End Using

        Catch ex As Threading.ThreadAbortException
            ' The abort escapes before the final assignment, leaving UpdateState at Checking.
            Throw
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
            resultState = GitRepoState.UpdateCheckFailed
        End Try

        Me.SetField(Me._UpdateState, resultState, "UpdateState")

    End Sub

    ''' <summary>
    ''' Does the actual git pulling
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function PerformUpdate() As Boolean

        Try
            ' Any state other than UpdateAvailable returns True without opening the repository.
            If Me.UpdateState.Equals(GitRepoState.UpdateAvailable) Then
                Using repo As New Repository(Me.Path)
                    Logger.Trace($"Pulling from remote repo: {repo.Head.TrackedBranch.FriendlyName}")
                    Dim gitName As String = My.Application.GitConfig.GitName
                    Dim gitMail As String = My.Application.GitConfig.GitMail

                    ' If either the configured name or email is empty, the method returns False
                    ' without pulling.
                    If (String.IsNullOrEmpty(gitName)) Or (String.IsNullOrEmpty(gitMail)) Then
                        Logger.Error($"Personal data for git not set in settings.")
                        Return False
                    End If

                    Dim pull As MergeResult = GitUtils.Pull(CredentialsHandler, repo, gitName, gitMail)
                    ' Only Conflicts returns False; the other listed statuses fall through to
                    ' True. UpdateState is not rechecked after pulling.
                    Select Case pull.Status
                        Case MergeStatus.Conflicts : Logger.Warn($"Repo {Me.Path} in a conflicted state by merge. please merge/commit manually") : Return False
                        Case MergeStatus.FastForward : Logger.Info($"Performed fast-forward merge.")
                        Case MergeStatus.NonFastForward : Logger.Info($"Performed merge with commit.")
                        Case MergeStatus.UpToDate : Logger.Info($"Up-To-Date.")
                    End Select
                End Using
            End If

            Return True

        Catch ex As Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Unlike a thrown error, failures here are logged and reported as False.
            Logger.Error(ex, ex.Message)
            Return False
        End Try

    End Function

#End Region ' functions

#Region "declarations"

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    Private ReadOnly CredentialsHandler As CredentialsHandler

#Region "properties"

    Private _AheadBy As Integer
    Private _BehindBy As Integer
    Private _Head As String
    Private _LocalHead As String
    ''' <summary>
    ''' Commits on the local head that are missing from the tracked branch, as of the last
    ''' successful fetch.
    ''' </summary>
    Public ReadOnly Property AheadBy As Integer
        Get
            Return Me._AheadBy
        End Get
    End Property

    ''' <summary>
    ''' Commits on the tracked branch that are missing locally. UpdateAvailable requires this to be
    ''' above 0.
    ''' </summary>
    Public ReadOnly Property BehindBy As Integer
        Get
            Return Me._BehindBy
        End Get
    End Property

    Public ReadOnly Property HasRelatedMods As Boolean
        Get
            Return _RelatedMods.Count() > 0
        End Get
    End Property

    Public ReadOnly Property Head As String
        Get
            Return Me._Head
        End Get
    End Property

    Public ReadOnly Property LocalHead As String
        Get
            Return Me._LocalHead
        End Get
    End Property

    Private _OriginBranch As String
    Private _OriginHead As String
    Private _OriginFetchURL As String

    Public Property OriginBranch As String
        Get
            Return Me._OriginBranch
        End Get
        Set(value As String)
            Me.SetField(Me._OriginBranch, value, "OriginBranch")
        End Set
    End Property

    Public ReadOnly Property OriginHead As String
        Get
            Return Me._OriginHead
        End Get
    End Property

    Public ReadOnly Property OriginFetchURL As String
        Get
            Return Me._OriginFetchURL
        End Get
    End Property


    Private _Path As String

    'RelatedMods.CollectionChanged > RelatedModsString & HasRelatedMods
    Private _RelatedMods As Concurrent.ObservableConcurrentDictionary(Of String, String)
    Private _RelatedModsString As String
    ''' <summary>
    ''' Set without change notification; RemotesString carries the display text.
    ''' </summary>
    Private _Remotes As RemoteCollection
    Private _RemotesString As String
    Private _UpdateState As GitRepoState = GitRepoState.Unknown


    Public ReadOnly Property Path As String
        Get
            Return Me._Path
        End Get
    End Property

    Public ReadOnly Property RelatedMods As Concurrent.ObservableConcurrentDictionary(Of String, String)
        Get
            Return Me._RelatedMods
        End Get
    End Property
    Public ReadOnly Property RelatedModsString As String
        Get
            Return Me._RelatedModsString
        End Get
    End Property

    Public ReadOnly Property RelativePath As String
        Get
            ' Replaces each occurrence of the application's PD2Directory with "." using a
            ' case-sensitive match.
            Return If(Me.Path?.Replace(My.Application.PD2Directory, "."), "<Unknown until installed>")
        End Get
    End Property

    Public ReadOnly Property Remotes As RemoteCollection
        Get
            Return Me._Remotes
        End Get
    End Property

    Public ReadOnly Property RemotesString As String
        Get
            Return Me._RemotesString
        End Get
    End Property

    Public ReadOnly Property UpdateState As GitRepoState
        Get
            Return Me._UpdateState
        End Get
    End Property

#End Region ' properties

#End Region ' declarations

End Class
