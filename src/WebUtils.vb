Public Class WebUtils
    ''' <summary>
    ''' Timeout is in milliseconds. The body is decoded as UTF-8 whatever charset the server sends,
    ''' and a 4xx or 5xx status makes GetResponse throw a WebException.
    ''' </summary>
    Public Shared Function WebRequest(url As String, timeout As Integer) As String
        Dim Request As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
        Request.AllowAutoRedirect = True
        Request.Credentials = Net.CredentialCache.DefaultCredentials
        Request.KeepAlive = True
        Request.Timeout = timeout
        Request.UserAgent = "BLTModUpdater"

        Dim Text As String
        Using Stream As IO.StreamReader = New IO.StreamReader(CType(Request.GetResponse(), Net.HttpWebResponse).GetResponseStream(), System.Text.Encoding.UTF8)
            Text = Stream.ReadToEnd
        End Using

        Return Text
    End Function
End Class
