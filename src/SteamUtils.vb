' Locates an installed Steam game through three steps meant to be chained. First GetSteamPath
' reads Steam's install directory from the registry. Then GetLibraryFolders expands it into every
' library folder listed in libraryfolders.vdf. Finally GetGamePath searches those folders for the
' game's app manifest and checks that the directory and executable exist. Each step signals
' failure by throwing ApplicationException with a readable message.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Gameloop.Vdf
Imports Gameloop.Vdf.Linq
Imports Microsoft.Win32

Public Class SteamUtils
    Public Shared Function GetGamePath(libraryFolders As ICollection(Of String), appID As UInteger, gameName As String, exeName As String) As String
        Dim gamePath As String = String.Empty

        ' The loop does not stop at the first match, so if several libraries hold the manifest,
        ' the last one in the collection decides gamePath.
        For Each libraryFolder As String In libraryFolders
            Dim appManifestFile As String = Path.Combine(libraryFolder, "SteamApps", $"appmanifest_{appID}.acf")

            If IO.File.Exists(appManifestFile) Then
                Dim manifest As VObject = VdfConvert.Deserialize(IO.File.ReadAllText(appManifestFile)).Value
                ' The game name is the fallback directory when the manifest has no installdir key.
                Dim directory As String = gameName

                For Each prop As VProperty In manifest.Children()
                    If prop.Key.Equals("installdir") Then
                        directory = prop.Value.ToString()
                    End If
                Next

                gamePath = Path.Combine(libraryFolder, "SteamApps", "common", directory)
            End If
        Next

        If String.IsNullOrEmpty(gamePath) Then
            Throw New ApplicationException($"No app-manifest file found for appID: {appID}. {gameName} is not installed in Steam.")
        End If

        If Not IO.Directory.Exists(gamePath) Then
            Throw New ApplicationException($"Invalid path: {gamePath}. {gameName} is not installed in Steam.")
        End If

        If Not IO.File.Exists(Path.Combine(gamePath, exeName)) Then
            Throw New ApplicationException($"{exeName} not found. {gameName} is not installed in Steam")
        End If

        Return gamePath
    End Function

    Public Shared Function GetLibraryFolders(steamPath As String) As ICollection(Of String)
        ' The Steam directory itself is always the first library folder, even when no
        ' libraryfolders.vdf exists.
        Dim libraryFolders As ICollection(Of String) = New Collection(Of String) From {steamPath}
        Dim libraryfoldersFile As String = Path.Combine(steamPath, "SteamApps", "libraryfolders.vdf")

        If IO.File.Exists(libraryfoldersFile) Then
            Dim libraryFolderContainer As VObject = VdfConvert.Deserialize(IO.File.ReadAllText(libraryfoldersFile)).Value

            For Each prop As VProperty In libraryFolderContainer.Children()
                ' Only numerically keyed entries are read, and any whose value is not an existing
                ' directory is skipped.
                If prop.Key.IsNumeric Then
                    ' VDF text escapes backslashes by doubling them, so "D:\\SteamLibrary" must
                    ' become "D:\SteamLibrary" before the directory check.
                    Dim libraryFolder As String = prop.Value.ToString().Replace("\\", "\")

                    If IO.Directory.Exists(libraryFolder) Then
                        libraryFolders.Add(libraryFolder)
                    End If
                End If
            Next
        End If

        Return libraryFolders
    End Function

    Public Shared Function GetSteamPath() As String
        ' On 64-bit Windows the key is "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Valve\Steam".
        ' Otherwise Path.Combine drops the empty segment, giving
        ' "HKEY_LOCAL_MACHINE\SOFTWARE\Valve\Steam". A missing key returns Nothing and a missing
        ' value returns "", and the check below treats both as not found.
        Dim steamPathValue As String = CStr(Registry.GetValue(Path.Combine("HKEY_LOCAL_MACHINE", "SOFTWARE", If(Environment.Is64BitOperatingSystem, "Wow6432Node", ""), "Valve", "Steam"), "InstallPath", ""))

        If String.IsNullOrEmpty(steamPathValue) Then
            Throw New ApplicationException("Steam path not found in the registry.")
        ElseIf Not IO.Directory.Exists(steamPathValue) Then
            Throw New ApplicationException($"Invalid Steam path: {steamPathValue}. Directory does not exist.")
        ElseIf Not IO.File.Exists(Path.Combine(steamPathValue, "Steam.exe")) Then
            Throw New ApplicationException($"Invalid Steam path: {steamPathValue}. Steam.exe not found.")
        End If

        Return steamPathValue
    End Function
End Class
