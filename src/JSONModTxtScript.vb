<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class JSONModTxtScript
    ''' <summary>
    ''' The JSON key is "global"; the brackets on the property name only escape the VB keyword.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("global")>
    Public Property [Global] As String
    <Newtonsoft.Json.JsonProperty("script_path")>
    Public Property ScriptPath As String
End Class
