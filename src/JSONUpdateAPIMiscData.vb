''' <summary>
''' OptIn mapping; the JSON key update_url fills the Update property.
''' </summary>
<Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)>
Public Class JSONUpdateAPIMiscData

#Region "JsonProperties"

   ''' <summary>Gets or sets the download location.</summary>
    <Newtonsoft.Json.JsonProperty("update_url")>
    Public Property Update As String

#End Region

End Class
