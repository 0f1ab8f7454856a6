' Ignores the response body and status and only runs Callback, if set, once a response arrives.
Imports System.Net.Http

Public Class UploadFileAsyncHandler : Inherits ResponseAsyncHandler
    Public Property Callback As [Action]

    Public Sub New(ByVal callback As System.Action)
        MyBase.New()
        Me.Callback = callback
    End Sub

    Public Overrides Sub HandleResponse(ByVal result As HttpResponseMessage)
        If Me.Callback IsNot Nothing Then
            Me.Callback.Invoke()
        End If
    End Sub

End Class
