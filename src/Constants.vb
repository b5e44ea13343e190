''' <summary>
''' Shared names for config and log files and folders, the update query and download base addresses,
''' the PD2 app ID, folder and executable, and the Steam executable; the update API path ends in an
''' open query parameter, so an identifier is appended to it.
''' </summary>
Friend Module Constants
    Public Const CONFIG_NAME_APP As String = "app.json"
    Public Const CONFIG_NAME_GIT As String = "git.json"
    Public Const CONFIG_FOLDER As String = "configs"
    Public Const LOGS_FOLDER As String = "logs"
    Public Const LOGS_NAME_ERROR As String = "error.log"
    Public Const LOGS_NAME_TRACE As String = "trace.log"

    Public Const UPDATES_API_PATH As String = "https://api.paydaymods.com/updates/retrieve/?mod[0]="
    Public Const UPDATES_DOWNLOAD_URL As String = "https://download.paydaymods.com/download/latest/"
    Public Const PD2_APPID As Integer = 218620

    Public Const PD2_FOLDER As String = "PAYDAY 2"
    Public Const PD2_EXE As String = "payday2_win32_release.exe"
    Public Const STEAM_EXE As String = "steam.exe"
End Module
