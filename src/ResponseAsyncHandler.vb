Public Class ResponseAsyncHandler
    ''' <summary>
    ''' Continuation for a finished request. Faulted and cancelled tasks are only logged. Every other
    ''' result reaches HandleResponse, including non-success codes, which are logged first.
    ''' </summary>
    Public Sub HandleTask(ByVal t As Task(Of System.Net.Http.HttpResponseMessage))
        If t.IsFaulted OrElse t.IsCanceled Then
            GameData.Logger.Log(Me, "HTTP task failed: " & If(t.Exception?.ToString, "cancelled"))
        Else
            Dim response As System.Net.Http.HttpResponseMessage = t.Result
            If Not response.IsSuccessStatusCode Then
                ' Blocks until the whole body has been read.
                Dim content = response.Content.ReadAsStringAsync().Result
                GameData.Logger.Log(Me, String.Format("HTTP request returned code {0}: {1} '{2}'", CInt(response.StatusCode), response.ReasonPhrase, content))
            End If
            HandleResponse(t.Result)
        End If
    End Sub

    ''' <summary>
    ''' Override point for subclasses. By default it does nothing.
    ''' </summary>
    Public Overridable Sub HandleResponse(ByVal result As System.Net.Http.HttpResponseMessage)

    End Sub
End Class
