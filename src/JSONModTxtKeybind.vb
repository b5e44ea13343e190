''' <summary>
''' Maps one JSON keybind entry. With opt-in serialization, only the attributed properties are read
''' or written, under snake_case keys such as keybind_id, run_in_game and run_in_menu.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class JSONModTxtKeybind
    <Newtonsoft.Json.JsonProperty("description")>
    Public Property Description As String
    <Newtonsoft.Json.JsonProperty("keybind_id")>
    Public Property KeybindID As String
    <Newtonsoft.Json.JsonProperty("localized")>
    Public Property Localized As Boolean
    <Newtonsoft.Json.JsonProperty("name")>
    Public Property Name As String
    <Newtonsoft.Json.JsonProperty("run_in_game")>
    Public Property RunInGame As Boolean
    <Newtonsoft.Json.JsonProperty("run_in_menu")>
    Public Property RunInMenu As Boolean
    <Newtonsoft.Json.JsonProperty("script_path")>
    Public Property ScriptPath As String
End Class
