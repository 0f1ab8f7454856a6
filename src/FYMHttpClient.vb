Imports System.Net
Imports System.Net.Http
Imports System.Web

Public Class FYMHttpClient
    ''' <summary>
    ''' One HttpClient serves every request made through this instance, so default headers set in
    ''' the constructor go out with each call.
    ''' </summary>
    Private _client As HttpClient

    Public Sub New()
        Try
            ' ServicePointManager.SecurityProtocol is process-wide and affects every connection in
            ' the application, not just this client. If the runtime rejects the combined flags
            ' with NotSupportedException, only Tls is enabled.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        Catch ex As NotSupportedException
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
        End Try
        _client = New HttpClient()
        _client.DefaultRequestHeaders.Remove("UserAgent")
        _client.DefaultRequestHeaders.Add("User-Agent", "Freight Yard Manager Client")
    End Sub

    ''' <summary>
    ''' Blocks the caller until the whole body has been read into memory, and writes the file only
    ''' after that. A failed request surfaces as an AggregateException from Wait, and a non-success
    ''' status throws HttpRequestException before the file is touched.
    ''' </summary>
    Public Sub GetDownloadFile(uri As Uri, localFilepath As String)
        Dim responseTask = _client.GetAsync(uri)
        responseTask.Wait()
        responseTask.Result.EnsureSuccessStatusCode()
        Dim contentTask = responseTask.Result.Content.ReadAsByteArrayAsync()
        contentTask.Wait()
        IO.File.WriteAllBytes(localFilepath, contentTask.Result)
    End Sub

    ''' <summary>
    ''' Returns at once. ContinueWith has no options, so the handler receives the finished task
    ''' whether it succeeded, faulted or was canceled, along with the target path and the callback.
    ''' </summary>
    Public Sub GetDownloadFileAsync(uri As Uri, localFilepath As String, Optional callback As Action = Nothing)
        Dim handler = New DownloadFileAsyncHandler(localFilepath, callback)
        Dim responseTask = _client.GetAsync(uri)
        responseTask.ContinueWith(New Action(Of Task(Of HttpResponseMessage))(AddressOf handler.HandleTask))
    End Sub

    Public Sub PostDownloadFileAsync(uri As Uri, localFilepath As String, params As IEnumerable(Of KeyValuePair(Of String, String)), Optional callback As Action = Nothing)
        Dim content = New FormUrlEncodedContent(params)
        Dim handler = New DownloadFileAsyncHandler(localFilepath, callback)
        Dim responseTask = _client.PostAsync(uri, content)
        responseTask.ContinueWith(New Action(Of Task(Of HttpResponseMessage))(AddressOf handler.HandleTask))
    End Sub

    ''' <summary>
    ''' The whole file is read into memory before sending, so a missing file throws before any
    ''' request starts. Each parameter becomes a string part named by its key, and the file bytes go
    ''' in a part called "file" that carries the local file name.
    ''' </summary>
    Public Sub PostUploadFile(uri As Uri, localFilepath As String, params As IEnumerable(Of KeyValuePair(Of String, String)))
        Dim content = New MultipartFormDataContent()
        For Each param In params
            content.Add(New StringContent(param.Value), param.Key)
        Next
        Dim fileContent = New ByteArrayContent(IO.File.ReadAllBytes(localFilepath))
        content.Add(fileContent, "file", IO.Path.GetFileName(localFilepath))
        Dim responseTask = _client.PostAsync(uri, content)
        responseTask.Wait()
        responseTask.Result.EnsureSuccessStatusCode()
    End Sub

    Public Sub PostUploadFileAsync(uri As Uri, localFilepath As String, params As IEnumerable(Of KeyValuePair(Of String, String)), Optional callback As Action = Nothing)
        Dim content = New MultipartFormDataContent()
        For Each param In params
            content.Add(New StringContent(param.Value), param.Key)
        Next
        Dim fileContent = New ByteArrayContent(IO.File.ReadAllBytes(localFilepath))
        content.Add(fileContent, "file", IO.Path.GetFileName(localFilepath))
        Dim handler = New UploadFileAsyncHandler(callback)
        Dim responseTask = _client.PostAsync(uri, content)
        responseTask.ContinueWith(New Action(Of Task(Of HttpResponseMessage))(AddressOf handler.HandleTask))
    End Sub

    Public Sub Post(uri As Uri, params As IEnumerable(Of KeyValuePair(Of String, String)))
        Dim content = New FormUrlEncodedContent(params)
        Dim responseTask = _client.PostAsync(uri, content)
        responseTask.Wait()
        responseTask.Result.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>
    ''' Any query already on uri is replaced, not merged. For a repeated key, the later value
    ''' overwrites the earlier one. For example, a=1 and b="x y" become the query a=1&amp;b=x+y.
    ''' </summary>
    Public Sub GetStringAsync(uri As Uri, params As IEnumerable(Of KeyValuePair(Of String, String)), callback As Action(Of String))
        Dim query = HttpUtility.ParseQueryString("")
        For Each param In params
            query(param.Key) = param.Value
        Next
        Dim builder = New UriBuilder(uri)
        builder.Query = query.ToString()
        Dim handler = New StringResponseAsyncHandler(callback)
        Dim responseTask = _client.GetAsync(builder.Uri)
        responseTask.ContinueWith(New Action(Of Task(Of HttpResponseMessage))(AddressOf handler.HandleTask))
    End Sub
End Class
