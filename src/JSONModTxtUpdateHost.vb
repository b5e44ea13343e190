''' <summary>
''' Maps the JSON update-host entry, holding download, meta and patchnotes as plain strings with
''' opt-in serialization.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class JSONModTxtUpdateHost
    <Newtonsoft.Json.JsonProperty("download")>
    Public Property Download As String
    <Newtonsoft.Json.JsonProperty("meta")>
    Public Property Meta As String
    <Newtonsoft.Json.JsonProperty("patchnotes")>
    Public Property PatchNotes As String
End Class
