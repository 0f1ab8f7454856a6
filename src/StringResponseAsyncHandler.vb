' Reads a response body as text and passes it to Callback, which gets Nothing for a non-success
' status.
Imports System.Net.Http

Public Class StringResponseAsyncHandler : Inherits ResponseAsyncHandler
    Public Property Callback As System.Action(Of String)

    Public Sub New(ByVal callback As System.Action(Of String))
        MyBase.New()
        Me.Callback = callback
    End Sub

    Public Overrides Sub HandleResponse(ByVal result As HttpResponseMessage)
        Dim s As String = Nothing
        If result.IsSuccessStatusCode Then
            Dim task As Task(Of String) = result.Content.ReadAsStringAsync()
            ' Blocks until the body is read; Callback is invoked without a null check, so it must
            ' be set.
            task.Wait()
            s = task.Result
        End If
        Me.Callback.Invoke(s)
    End Sub

End Class
