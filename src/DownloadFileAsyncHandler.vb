' Saves a successful response body to Filepath, then runs Callback, if set, whether or not the
' request succeeded.
Imports System.IO
Imports System.Net.Http

Public Class DownloadFileAsyncHandler : Inherits ResponseAsyncHandler

    Public Property Filepath As String
    Public Property Callback As [Action]

    Public Sub New(ByVal filepath As String, ByVal callback As [Action])
        MyBase.New()
        Me.Filepath = filepath
        Me.Callback = callback
    End Sub

    Public Overrides Sub HandleResponse(ByVal result As HttpResponseMessage)
        If result.IsSuccessStatusCode Then
            Dim task As Task(Of Byte()) = result.Content.ReadAsByteArrayAsync()
            ' Blocks until the whole body is in memory, then writes it, replacing any file already
            ' at Filepath.
            task.Wait()
            File.WriteAllBytes(Me.Filepath, task.Result)
        End If

        If Me.Callback IsNot Nothing Then
            Me.Callback.Invoke()
        End If
    End Sub

End Class
