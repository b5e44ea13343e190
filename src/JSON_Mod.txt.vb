' Shape of a mod description JSON document, read by Json.NET with opt-in members, each bound to
' the key named in its JsonProperty attribute.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class JSONModTxt

  <JsonProperty("author")>
  Public Property Author As String

  <JsonProperty("blt_version")>
  Public Property BLTVersion As String

  <JsonProperty("color")>
  Public Property Color As String

  <JsonProperty("contact")>
  Public Property Contact As String

  ''' <summary>
  ''' List-valued keys are typed as IEnumerable, which Json.NET fills with a List when reading; an
  ''' absent key leaves the property Nothing, so callers must check before enumerating.
  ''' </summary>
  <JsonProperty("dependencies")>
  Public Property Dependencies As IEnumerable(Of String)

  <JsonProperty("description")>
  Public Property Description As String

  <JsonProperty("hooks")>
  Public Property Hooks As IEnumerable(Of JSONModTxtHook)

  <JsonProperty("image")>
  Public Property ImagePath As String

  <JsonProperty("keybinds")>
  Public Property Keybinds As IEnumerable(Of JSONModTxtKeybind)

  <JsonProperty("name")>
  Public Property Name As String

  <JsonProperty("persist_scripts")>
  Public Property PersistScripts As IEnumerable(Of JSONModTxtScript)

  <JsonProperty("pre_hooks")>
  Public Property PreHooks As IEnumerable(Of JSONModTxtHook)

  <JsonProperty("priority")>
  Public Property Priority As String

  <JsonProperty("updates")>
  Public Property Updates As IEnumerable(Of JSONModTxtUpdate)

  <JsonProperty("version")>
  Public Property Version As String

End Class
