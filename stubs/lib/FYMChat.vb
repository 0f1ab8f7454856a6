' Stand-in for the FYMChat library: the chat client and the chat window SelsaNix uses.

Imports System.Net.Sockets

Namespace FYMChat

    Public Class ChatClient
        ''' <summary>TCP port of the chat server.</summary>
        Public Shared Property Port As Integer = 7110
        Public Shared Property ConnectTimeoutMilliseconds As Integer = 3000

        Public Class ChatMessageInfo
            Public username As String
            Public message As String
            Public messageColor As Color
        End Class

        Public Event MessageReceived(ByVal sender As Object, ByVal messageInfo As ChatMessageInfo)
        Public Event UnableToReconnect(ByVal sender As Object, ByVal e As EventArgs)

        Public showGameplayMessages As Boolean = True
        Private ReadOnly _connection As New TcpClient

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connection.Connected
            End Get
        End Property

        ''' <summary>Connects to the chat server, or throws TimeoutException when none answers.</summary>
        Public Sub New(ByVal username As String, ByVal color As Color, ByVal server As String, ByVal password As String)
            Try
                If Not _connection.ConnectAsync(server, Port).Wait(ConnectTimeoutMilliseconds) Then
                    Throw New TimeoutException("The chat server did not answer")
                End If
            Catch ex As AggregateException
                Throw New TimeoutException("The chat server did not answer", ex)
            End Try
        End Sub

        Public Sub SendChatMessage(ByVal message As String)
        End Sub
    End Class

    ''' <summary>Chat history window (an MDI child of the program's main window).</summary>
    Public Class ChatWindow
        Inherits Form

        Private ReadOnly _history As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.Black}
        Private _client As ChatClient

        Public Sub New(ByVal client As ChatClient)
            Text = "Chat"
            Controls.Add(_history)
            AttachToClient(client)
        End Sub

        Public Sub AddRawTextToHistory(ByVal text As String, ByVal color As Color)
            _history.SelectionStart = _history.TextLength
            _history.SelectionColor = color
            _history.AppendText(text & Environment.NewLine)
        End Sub

        Public Sub NotifyHeaderSet()
        End Sub

        Public Sub AttachToClient(ByVal client As ChatClient)
            _client = client
        End Sub

        Public Sub DetachFromClient()
            _client = Nothing
        End Sub
    End Class

End Namespace
