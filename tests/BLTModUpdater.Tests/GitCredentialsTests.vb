Imports Newtonsoft.Json

Public Class GitCredentialsTests
    <Fact>
    Public Sub ProviderIsSeededFromGitJsonAndRemoveAsyncDropsOneURL()
        Dim config = JsonConvert.DeserializeObject(Of GitConfig)("{ ""gitname"" : ""Tester"", ""gitmail"" : ""tester@example.com"", ""credentials"" : [
            { ""url"" : ""https://example.com/a.git"", ""username"" : ""alice"", ""password"" : ""secret"" },
            { ""url"" : ""https://example.com/b.git"", ""username"" : ""bob"", ""password"" : ""hidden"" } ] }")

        ' The provider keys CredentialsCache by each entry's url, so each URL from the JSON reads
        ' back its own username and password.
        Dim provider As New GitCredentialsProvider(config.Credentials)
        Assert.Equal("alice", provider.CredentialsCache("https://example.com/a.git").Username)
        Assert.Equal("hidden", provider.CredentialsCache("https://example.com/b.git").Password)

        ' The call is not awaited, and the cache is only checked after Dispose.
        provider.RemoveAsync("https://example.com/a.git")
        ' Dispose waits until the queued removal is done.
        provider.Dispose()

        ' Only the b.git key should remain, and GitName shows that the gitname JSON key maps onto
        ' that property.
        Assert.Equal({"https://example.com/b.git"}, provider.CredentialsCache.Keys)
        Assert.Equal("Tester", config.GitName)
    End Sub
End Class
