' Stand-in for yardserver.example, the server SelsaNix talks to when online: a chat relay that
' passes every message to every logged-on client, and an FTP server (FubarDev.FtpServer) that serves
' the help documents under /ConfigFiles. Point yardserver.example at this machine to use it.

Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Claims
Imports System.Threading
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.AccountManagement
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports FYMChat
Imports Microsoft.Extensions.DependencyInjection

Module YardServer

    ' The passwords SelsaNix's Form1 logs on with.
    Private Const ChatPassword As String = "<CHAT_PASSWORD>"
    Private Const FtpUser As String = "<FTP_USER>"
    Private Const FtpPassword As String = "<FTP_PASSWORD>"

    Private ReadOnly _clients As New List(Of StreamWriter)

    ''' <summary>Options: --chat-port N (default the chat client's port), --ftp-port N (default 21).</summary>
    Sub Main(ByVal args As String())
        Dim chatPort As Integer = Setting(args, "--chat-port", ChatClient.Port)
        Dim ftpPort As Integer = Setting(args, "--ftp-port", 21)

        Dim services As New ServiceCollection
        services.Configure(Of DotNetFileSystemOptions)(Sub(o) o.RootPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ftp"))
        services.Configure(Of FtpServerOptions)(Sub(o) o.Port = ftpPort)
        services.AddFtpServer(Sub(builder) builder.UseDotNetFileSystem())
        services.AddSingleton(Of IMembershipProvider, SelsaNixFtpUser)()
        Dim ftp = services.BuildServiceProvider().GetRequiredService(Of IFtpServerHost)()
        ftp.StartAsync(CancellationToken.None).Wait()

        Dim listener As New TcpListener(IPAddress.Any, chatPort)
        listener.Start()
        Console.WriteLine("Yard server: chat on port {0}, FTP on port {1}", chatPort, ftpPort)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Thread(Sub() Chat(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    Private Function Setting(ByVal args As String(), ByVal name As String, ByVal fallback As Integer) As Integer
        Dim at As Integer = Array.IndexOf(args, name)
        Return If(at >= 0 AndAlso at + 1 < args.Length, CInt(args(at + 1)), fallback)
    End Function

    ''' <summary>One chat client: it logs on, then each of its lines goes to every client.</summary>
    Private Sub Chat(ByVal client As TcpClient)
        Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
        Try
            Using reader As New StreamReader(client.GetStream())
                Dim login = ChatLine.Split(If(reader.ReadLine(), ""))
                If login.Length <> 4 OrElse login(0) <> "LOGIN" OrElse login(3) <> ChatPassword Then Return
                Dim user As String = login(1)
                Dim colour As String = login(2)
                SyncLock _clients
                    _clients.Add(writer)
                End SyncLock
                Broadcast("Server", CStr(Color.Gold.ToArgb), user & " has logged on")
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim fields = ChatLine.Split(line)
                    If fields.Length = 2 AndAlso fields(0) = "MSG" Then Broadcast(user, colour, fields(1))
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As IOException
        Finally
            SyncLock _clients
                _clients.Remove(writer)
            End SyncLock
            client.Close()
        End Try
    End Sub

    Private Sub Broadcast(ByVal user As String, ByVal colour As String, ByVal message As String)
        Dim line As String = ChatLine.Join("MSG", user, colour, message)
        SyncLock _clients
            For Each other In _clients.ToList
                Try
                    other.WriteLine(line)
                Catch ex As IOException
                    _clients.Remove(other)
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>The one FTP account: the user and password SelsaNix logs on with.</summary>
    Private Class SelsaNixFtpUser
        Implements IMembershipProvider

        Public Function ValidateUserAsync(ByVal username As String, ByVal password As String) As Task(Of MemberValidationResult) Implements IMembershipProvider.ValidateUserAsync
            If username = FtpUser AndAlso password = FtpPassword Then
                Dim identity As New ClaimsIdentity("SelsaNix")
                identity.AddClaim(New Claim(ClaimTypes.Name, username))
                Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.AuthenticatedUser, New ClaimsPrincipal(identity)))
            End If
            Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.InvalidLogin))
        End Function
    End Class

End Module
