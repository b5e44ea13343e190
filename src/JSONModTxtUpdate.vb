' Newtonsoft.Json model of one update entry in a mod's metadata. OptIn serialization means only
' the properties tagged with JsonProperty are read or written. BLTModUpdateInfo uses it to decide
' the update's identifier, URLs and install target.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class JSONModTxtUpdate
    <JsonProperty("critical")>
    Public Property Critical As Boolean

    <JsonProperty("disallow_update")>
    Public Property DisallowUpdate As String

    <JsonProperty("display_name")>
    Public Property DisplayName As String

    <JsonProperty("hash_file")>
    Public Property HashFile As String

    <JsonProperty("host")>
    Public Property Host As JSONModTxtUpdateHost

    <JsonProperty("identifier")>
    Public Property Identifier As String

    <JsonProperty("install_dir")>
    Public Property InstallDir As String

    <JsonProperty("install_folder")>
    Public Property InstallFolder As String

    <JsonProperty("present_func")>
    Public Property PresentFunc As String
End Class
