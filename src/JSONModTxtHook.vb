''' <summary>
''' Maps one JSON hook entry, with opt-in serialization of hook_id and script_path.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class JSONModTxtHook
<Newtonsoft.Json.JsonProperty("hook_id")>
    Public Property HookID As String
<Newtonsoft.Json.JsonProperty("script_path")>
    Public Property ScriptPath As String
End Class
