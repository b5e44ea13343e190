' Defines the Newtonsoft.Json shapes for stored Git settings: a GitConfig holds the user's name
' and mail plus a collection of GitCredentials, each pairing a URL with a username and password.
Imports System.Collections.ObjectModel

<Newtonsoft.Json.JsonObject("gitconfig")>
Public Class GitConfig

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "JSONProperties"

    <Newtonsoft.Json.JsonProperty("credentials")>
    Public Property Credentials As ICollection(Of GitCredentials) = New Collection(Of GitCredentials)

    <Newtonsoft.Json.JsonProperty("gitmail")>
    Public Property GitMail As String = String.Empty

    <Newtonsoft.Json.JsonProperty("gitname")>
    Public Property GitName As String = String.Empty

#End Region

End Class

<Newtonsoft.Json.JsonObject("gitcredentials")>
Public Class GitCredentials

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "JSONProperties"

    <Newtonsoft.Json.JsonProperty("password")>
    Public Property Password As String = String.Empty

    <Newtonsoft.Json.JsonProperty("url")>
    Public Property URL As String = String.Empty

    <Newtonsoft.Json.JsonProperty("username")>
    Public Property Username As String = String.Empty

#End Region

End Class
