Imports System.Net
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports NLog

''' <summary>
''' Tracks one BLT-updatable mod, which is either a folder or a single file. CheckForUpdate asks an
''' update endpoint for a remote hash and an optional download URL, hashes the local copy, and
''' compares the two to set UpdateState. PerformUpdate downloads a zip named after Identifier, backs
''' up and deletes any existing installation at Path, and extracts the zip into Path's parent
''' folder, or into the mods folder when Path is Nothing. If deletion or extraction fails, it copies
''' the backup back. Running the check first lets the server's download URL replace the one given at
''' construction.
''' </summary>
Public Class BLTUpdate : Inherits ViewModel

#Region "Values"

    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' The zip is saved here as "&lt;Identifier&gt;.zip", and an older file with that name is
    ''' deleted first.
    ''' </summary>
    Private ReadOnly DownloadsDirectory As String
    Private ReadOnly GameDirectory As String
    ''' <summary>
    ''' Used as the extraction target when Path is Nothing.
    ''' </summary>
    Private ReadOnly ModsDirectory As String
    ''' <summary>
    ''' Holds a copy of an existing installation while PerformUpdate replaces it.
    ''' </summary>
    Private ReadOnly TempDirectory As String
    ''' <summary>
    ''' Can be overwritten by the server response during an update check.
    ''' </summary>
    Private _DownloadURL As String
    ''' <summary>
    ''' Decides whether Path is treated as a directory or a single file for existence checks,
    ''' hashing, copying and deletion.
    ''' </summary>
    Private _IsDir As Boolean = True
    ''' <summary>
    ''' Nothing when Path does not exist at check time; the update logic reads this as "not
    ''' installed".
    ''' </summary>
    Private _LocalHash As String
    Private _Path As String
    Private _RelatedModsString As String
    Private _RemoteHash As String
    Private _RequestURL As String
    Private _UpdateState As BLTUpdateState = BLTUpdateState.Unknown

#Region "Properties"

    Private _Identifier As String
    Private _RelatedMods As Concurrent.ObservableConcurrentDictionary(Of String, String)
    Private _Required As Boolean

#End Region ' Properties

#End Region ' Values

#Region "Constructors"

    ''' <summary>
    ''' Chains to the shorter constructor and then sets the install location. Without this overload,
    ''' Path stays Nothing and IsDir keeps its default of True.
    ''' </summary>
    Sub New(gameDirectory As String, modsDirectory As String, tempDirectory As String, downloadsDirectory As String, identifier As String, requestUrl As String, downloadURL As String, path As String, isDir As Boolean)
        Me.New(gameDirectory, modsDirectory, tempDirectory, downloadsDirectory, identifier, requestUrl, downloadURL)
        Me.Path = path
        Me.IsDir = isDir
    End Sub

    Sub New(gameDirectory As String, modsDirectory As String, tempDirectory As String, downloadsDirectory As String, identifier As String, requestURL As String, downloadURL As String)
        Me.GameDirectory = gameDirectory
        Me.ModsDirectory = modsDirectory
        Me.TempDirectory = tempDirectory
        Me.DownloadsDirectory = downloadsDirectory

        Me._Identifier = identifier
        Me.RequestURL = requestURL
        Me.DownloadURL = downloadURL

        Me._RelatedMods = New Concurrent.ObservableConcurrentDictionary(Of String, String)
        ' The handler keeps RelatedModsString and HasRelatedMods in step with every dictionary
        ' edit.
        AddHandler Me.RelatedMods.CollectionChanged, AddressOf Me.RelatedMods_CollectionChanged
    End Sub

    Private Sub RelatedMods_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("HasRelatedMods")
        ' Joins the values with ", " and trims the trailing separator. For example, values A and B
        ' build "A, B, ", which becomes "A, B"; an empty dictionary gives "".
        Dim sb As New StringBuilder()
        For Each entry As String In RelatedMods.Values
            sb.Append(String.Format("{0}, ", entry))
        Next entry
        If sb.Length > 2 Then
            sb.Remove(sb.Length - 2, 2)
        End If
        Me.SetField(_RelatedModsString, sb.ToString, "RelatedModsString")
    End Sub

#End Region ' Constructors

#Region "Properties"

    Public Property DownloadURL As String
        Get
            Return Me._DownloadURL
        End Get
        Set(value As String)
            Me.SetField(Me._DownloadURL, value, "DownloadURL")
        End Set
    End Property

    Public ReadOnly Property HasRelatedMods As Boolean
        Get
            ' Derived from the dictionary, so the CollectionChanged handler raises its change
            ' notification.
            Return _RelatedMods.Count() > 0
        End Get
    End Property

    Public ReadOnly Property Identifier As String
        Get
            Return Me._Identifier
        End Get
    End Property

    Public Property IsDir As Boolean
        Get
            Return Me._IsDir
        End Get
        Set(value As Boolean)
            Me.SetField(Me._IsDir, value, "IsDir")
        End Set
    End Property

    Public ReadOnly Property LocalHash As String
        Get
            Return Me._LocalHash
        End Get
    End Property

    Public Property Path As String
        Get
            Return Me._Path
        End Get
        Set(value As String)
            Me.SetField(Me._Path, value, "Path")
        End Set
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
            ' Replaces each occurrence of GameDirectory with "." using a case-sensitive match. For
            ' example, GameDirectory "C:\Game" and Path "C:\Game\mods\X" give ".\mods\X". A
            ' Nothing Path shows the placeholder.
            Return If(Me.Path?.Replace(Me.GameDirectory, "."), "<Unknown until installed>")
        End Get
    End Property

    Public ReadOnly Property RemoteHash As String
        Get
            Return Me._RemoteHash
        End Get
    End Property

    Public Property RequestURL As String
        Get
            Return Me._RequestURL
        End Get
        Set(value As String)
            Me.SetField(Me._RequestURL, value, "RequestURL")
        End Set
    End Property

    ''' <summary>
    ''' Raises no change notification. Only the update check reads it, to choose Required over
    ''' ReadyToInstall when nothing is installed locally.
    ''' </summary>
    Public Property Required As Boolean
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            Me._Required = value
        End Set
    End Property

    ''' <summary>
    ''' Written only by RetreiveUpdateInfo, which first sets it to Checking and then to the final
    ''' result.
    ''' </summary>
    Public ReadOnly Property UpdateState As BLTUpdateState
        Get
            Return Me._UpdateState
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' <see cref="RetreiveUpdateInfo"/>(RequestURL, 3) [up to 3 tries]
    ''' </summary>
    Sub CheckForUpdate()
        RetreiveUpdateInfo(RequestURL, 3)
    End Sub

    ''' <summary>
    ''' Returns True on success. Every failure is logged and rethrown, never returned as False, and
    ''' UpdateState is not refreshed afterwards.
    ''' </summary>
    Function PerformUpdate() As Boolean
        Dim temp As String = Nothing
        Dim installDir As String = ModsDirectory

        ' A backup location is chosen only when something already exists at Path; temp being
        ' non-Nothing marks that case for the rest of the method.
        If Path IsNot Nothing Then
            installDir = FileSystem.GetParentPath(Path)
            If FSUtils.Exists(Path, IsDir) Then 'already installed
                temp = FileSystem.CombinePath(TempDirectory, FileSystem.GetName(Path))
            End If
        End If

        Dim download As String = FileSystem.CombinePath(DownloadsDirectory, $"{Identifier}.zip")

        Try
            ' Removes a leftover zip from an earlier run before the new download.
            If FSUtils.Exists(download, False) Then
                FSUtils.Delete(download, False)
            End If

            ' Downloading happens before the installation is touched, so a failed download leaves
            ' the current files in place.
            Using wc As New WebClient()
                Logger.Trace($"Downloading {DownloadURL} ...")
                wc.DownloadFile(DownloadURL, download)
            End Using

            If temp IsNot Nothing Then

                ' Clears an older backup so the copy below starts from an empty target.
                If FSUtils.Exists(temp, IsDir) Then
                    FSUtils.Delete(temp, IsDir)
                End If

                If FSUtils.Exists(Path, IsDir) Then
                    Logger.Trace($"Backing up {Path} ...")
                    FSUtils.Copy(Path, temp, IsDir, True)
                End If

                ' If deletion fails partway, the backup is copied back over Path and removed. The
                ' original error is then rethrown to the outer handler, which logs it as cancelled
                ' and rethrows it again.
                Try
                    Logger.Trace($"Deleting current installation {Path} ...")
                    FSUtils.Delete(Path, IsDir)
                Catch ex As Exception
                    Try
                        Logger.Error(ex, $"Failed: {ex.Message}")
                        Logger.Info("Rolling back ...")
                        FSUtils.Copy(temp, Path, IsDir, True)
                        FSUtils.Delete(temp, IsDir)
                    Catch exRB As Exception
                        Logger.Error(exRB, $"Rollback failed: {exRB.Message}")
                    End Try
                    Throw
                End Try

            End If

        Catch ex As Exception
            Logger.Error(ex, $"Update cancelled: {ex.Message}")
            Throw
        End Try

        Try
            Logger.Trace($"Extracting zip to {installDir} ...")
            ' ExtractToDirectory with two arguments throws when a file it would write already
            ' exists, which is why the old installation was deleted first.
            IO.Compression.ZipFile.ExtractToDirectory(download, installDir)
        Catch ex As Exception
            Logger.Error(ex, ex.Message)
            ' On failure, any partly extracted Path is removed and the backup is copied back
            ' before the error is rethrown.
            If temp IsNot Nothing Then
                Try
                    If FSUtils.Exists(Path, IsDir) Then
                        FSUtils.Delete(Path, IsDir)
                    End If
                    FSUtils.Copy(temp, Path, IsDir, True)
                    Logger.Info("Rollback done.")
                Catch exRB As Exception
                    If temp IsNot Nothing Then
                        Logger.Error(exRB, $"Rollback failed: {exRB.Message}")
                    End If
                End Try
            End If
            Throw
        End Try

        If temp IsNot Nothing Then
            Logger.Trace("Installation done.")
        Else
            Logger.Trace("Update done.")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Requests update information from the BLT update api, parses it and sets all relevant values
    ''' </summary>
    Private Sub RetreiveUpdateInfo(url As String, maxTries As Integer)
        ' Checking is published at once; the final state is assigned a single time after the loop.
        Me.SetField(Me._UpdateState, BLTUpdateState.Checking, "UpdateState")
        Dim resultState As BLTUpdateState = BLTUpdateState.Unknown

        ' The count's sign is ignored. With maxTries 0, the first exception drops triesLeft to -1
        ' and ends the loop, so 0 behaves like 1.
        Dim triesLeft As Integer = Math.Abs(maxTries)

        Do
            Try
                Logger.Trace($"Retreiving update information for '{Identifier}' from: {url} ...")

                Dim json As String = WebUtils.WebRequest(url, 30000)
                ' An empty body or an empty JSON array ends the check as failed without retrying.
                If String.IsNullOrEmpty(json) OrElse json.Equals("[]") Then
                    Logger.Warn($"Retreived bad server response while trying to get update info for '{Identifier}'. ignoring this update.")
                    resultState = BLTUpdateState.UpdateCheckFailed
                    Exit Do
                End If

                ' The response must be a JSON object keyed by strings, and only the entry under
                ' "1" is used. A missing key or an unexpected shape throws, which the catch below
                ' counts as a failed try.
                Dim updateInfo As JSONUpdateAPI = JsonConvert.DeserializeObject(Of Dictionary(Of String, JSONUpdateAPI))(json)("1")

                If updateInfo Is Nothing Then
                    resultState = BLTUpdateState.UpdateCheckFailed
                    Exit Do
                End If

                ' The local hash is taken from the whole directory or from the single file,
                ' depending on IsDir, and is recomputed on every try.
                If FSUtils.Exists(Path, IsDir) Then
                    If IsDir Then
                        Me.SetField(Me._LocalHash, HashUtils.HashDirectory(Path), "LocalHash")
                    Else
                        Me.SetField(Me._LocalHash, HashUtils.HashFile(Path), "LocalHash")
                    End If
                Else
                    Me.SetField(Me._LocalHash, Nothing, "LocalHash")
                End If

                If Not Me.LocalHash Is Nothing Then
                    Logger.Trace($"Local hash: {Me.LocalHash}")
                End If


                ' A response without a hash leaves the previous RemoteHash unchanged.
                If updateInfo.Hash IsNot Nothing Then
                    Logger.Trace($"Remote hash: {updateInfo.Hash}")
                    Me.SetField(Me._RemoteHash, updateInfo.Hash, "RemoteHash")
                    OnPropertyChanged("UpdateState")
                End If

                If updateInfo.Download IsNot Nothing Then
                    Logger.Trace($"Download URL overwritten by server response: {updateInfo.Download}")
                    Me.DownloadURL = updateInfo.Download
                End If

                ' Examples: no local copy gives Required or ReadyToInstall, by the Required flag.
                ' Local "abc" with remote "abc", empty or missing gives UpToDate. Local "abc" with
                ' remote "abd" gives UpdateAvailable, since Equals is case-sensitive.
                If LocalHash Is Nothing Then
                    If Required Then
                        resultState = BLTUpdateState.Required
                    Else
                        resultState = BLTUpdateState.ReadyToInstall
                    End If
                ElseIf RemoteHash Is Nothing OrElse RemoteHash.Equals(String.Empty) OrElse LocalHash.Equals(RemoteHash) Then
                    resultState = BLTUpdateState.UpToDate
                Else
                    resultState = BLTUpdateState.UpdateAvailable
                End If
                Exit Do
            Catch ex As Threading.ThreadAbortException
                ' A thread abort is not counted as a try; it escapes before the final assignment,
                ' so UpdateState stays Checking.
                Throw

            Catch ex As Exception
                triesLeft -= 1
                Logger.Warn(ex, $"Error while trying to get update info for '{Identifier}': {ex.Message}")
                ' Retries follow immediately, with no delay. With maxTries 3, the first failure
                ' leaves triesLeft 2 and logs retry number 1.
                If triesLeft > 0 Then
                    Logger.Info(ex, $"retrying ({Math.Abs(triesLeft - maxTries)})...")
                Else
                    Logger.Warn(ex, "cancelling.")
                    resultState = BLTUpdateState.UpdateCheckFailed
                    Exit Do
                End If
            End Try
        Loop

        Me.SetField(Me._UpdateState, resultState, "UpdateState")
    End Sub

#End Region ' Functions

End Class
