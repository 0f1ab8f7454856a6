''' <summary>
''' Acts as a WebClient that sets a fixed User-Agent on every request, so addresses must be http or
''' https, since each request is cast to HttpWebRequest.
''' </summary>
Public Class FYMWebClient
    Inherits System.Net.WebClient

    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest
        Dim t As System.Net.HttpWebRequest
        t = DirectCast(MyBase.GetWebRequest(address), System.Net.HttpWebRequest)
        t.UserAgent = "Freight Yard Manager Client"
        Return t
    End Function

End Class
