''' <summary>
''' Sends a blocking HTTP GET that follows redirects, sends default credentials and a fixed user
''' agent, and waits up to timeout milliseconds. It returns the body as UTF-8 text; error statuses
''' throw a WebException.
''' </summary>
Public Class WebUtils
    Public Shared Function WebRequest(url As String, timeout As Integer) As String
        Dim Request As Net.HttpWebRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
        Request.AllowAutoRedirect = True
        Request.Credentials = Net.CredentialCache.DefaultCredentials
        Request.KeepAlive = True
        Request.Timeout = timeout
        Request.UserAgent = "BLTModUpdater"

        Using Stream As IO.StreamReader = New IO.StreamReader(Request.GetResponse().GetResponseStream(), System.Text.Encoding.UTF8)
            Return Stream.ReadToEnd
        End Using
    End Function
End Class
