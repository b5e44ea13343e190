' Shape of an update-check JSON reply; with opt-in serialization Json.NET maps only the attributed
' properties, each to the snake_case key named in its attribute, and absent keys leave the
' property at its default.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class JSONUpdateAPI

  <JsonProperty("date")>
  Public Property [Date] As Date

  <JsonProperty("author")>
  Public Property Author As String

  <JsonProperty("download_url")>
  Public Property Download As String

  <JsonProperty("hash")>
  Public Property Hash As String

  <JsonProperty("ident")>
  Public Property Identifier As String

  <JsonProperty("misc_data")>
  Public Property MiscData As JSONUpdateAPIMiscData

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("patchnotes_url")>
  Public Property PatchNotes As String

  <JsonProperty("revision")>
  Public Property Revision As String

  <JsonProperty("revision_id")>
  Public Property RevisionID As String

End Class
