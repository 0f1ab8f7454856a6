' Replacement for the FYMChat library: the chat client and the chat window SelsaNix uses. The
' client talks to the chat server (stubs/YardServer stands in for it) over TCP, one line per
' message, in the form ChatLine describes.

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace FYMChat

    ''' <summary>
    ''' The chat's line protocol: fields separated by tabs, a line ending each message.
    ''' Client to server: LOGIN user colour password, then MSG text. Server to client: MSG user
    ''' colour text. Colours are ARGB integers; "\", tab and line feed in text are escaped.
    ''' </summary>
    Public Module ChatLine
        Public Function Join(ParamArray fields As String()) As String
            Return String.Join(vbTab, fields.Select(Function(f) f.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbLf, "\n")))
        End Function

        Public Function Split(ByVal line As String) As String()
            Return line.Split(CChar(vbTab)).Select(AddressOf Unescape).ToArray
        End Function

        Private Function Unescape(ByVal field As String) As String
            Dim text As New Text.StringBuilder
            Dim i As Integer = 0
            While i < field.Length
                If field(i) = "\"c AndAlso i + 1 < field.Length Then
                    i += 1
                    text.Append(If(field(i) = "t"c, vbTab, If(field(i) = "n"c, vbLf, field(i).ToString)))
                Else
                    text.Append(field(i))
                End If
                i += 1
            End While
            Return text.ToString
        End Function
    End Module

    Public Class ChatClient
        ''' <summary>TCP port of the chat server.</summary>
        Public Shared Property Port As Integer = 7110
        Public Shared Property ConnectTimeoutMilliseconds As Integer = 3000
        Public Shared Property ReconnectDelayMilliseconds As Integer = 5000

        Public Class ChatMessageInfo
            Public username As String
            Public message As String
            Public messageColor As Color
        End Class

        ''' <summary>Raised on the thread that made the client, for every message from the server.</summary>
        Public Event MessageReceived(ByVal sender As Object, ByVal messageInfo As ChatMessageInfo)
        ''' <summary>Raised once when the connection is lost and the first try to restore it fails; the client goes on trying.</summary>
        Public Event UnableToReconnect(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>Kept for the callers; this chat carries only the users' own messages.</summary>
        Public showGameplayMessages As Boolean = True

        Private ReadOnly _username As String
        Private ReadOnly _color As Color
        Private ReadOnly _server As String
        Private ReadOnly _password As String
        ' Made on the thread that makes the client when that thread runs a WinForms message loop; the
        ' events go through it to that thread.
        Private ReadOnly _madeOn As Control
        Private _connection As TcpClient
        Private _writer As StreamWriter

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connection IsNot Nothing AndAlso _connection.Connected
            End Get
        End Property

        ''' <summary>Connects to the chat server and logs in, or throws TimeoutException when none answers.</summary>
        Public Sub New(ByVal username As String, ByVal color As Color, ByVal server As String, ByVal password As String)
            _username = username
            _color = color
            _server = server
            _password = password
            If TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then
                _madeOn = New Control
                _madeOn.CreateControl()
            End If
            Connect()
        End Sub

        Private Sub Connect()
            Dim connection As New TcpClient
            Try
                If Not connection.ConnectAsync(_server, Port).Wait(ConnectTimeoutMilliseconds) Then
                    connection.Close()
                    Throw New TimeoutException("The chat server did not answer")
                End If
            Catch ex As AggregateException
                Throw New TimeoutException("The chat server did not answer", ex)
            End Try
            _writer = New StreamWriter(connection.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
            _writer.WriteLine(ChatLine.Join("LOGIN", _username, CStr(_color.ToArgb), _password))
            _connection = connection
            Dim reading As New Thread(Sub() ReadMessages(connection)) With {.IsBackground = True}
            reading.Start()
        End Sub

        Private Sub ReadMessages(ByVal connection As TcpClient)
            Try
                Using reader As New StreamReader(connection.GetStream())
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        Dim fields = ChatLine.Split(line)
                        If fields.Length = 4 AndAlso fields(0) = "MSG" Then
                            Dim info As New ChatMessageInfo With {.username = fields(1), .messageColor = Color.FromArgb(CInt(fields(2))), .message = fields(3)}
                            Raise(Sub() RaiseEvent MessageReceived(Me, info))
                        End If
                        line = reader.ReadLine()
                    End While
                End Using
            Catch ex As IOException
            End Try
            connection.Close()
            Reconnect()
        End Sub

        Private Sub Reconnect()
            Dim reported As Boolean = False
            Do
                Thread.Sleep(ReconnectDelayMilliseconds)
                Try
                    Connect()
                    Return
                Catch ex As TimeoutException
                    If Not reported Then Raise(Sub() RaiseEvent UnableToReconnect(Me, EventArgs.Empty))
                    reported = True
                End Try
            Loop
        End Sub

        Private Sub Raise(ByVal notify As Action)
            If _madeOn Is Nothing Then
                notify()
            Else
                _madeOn.BeginInvoke(notify)
            End If
        End Sub

        Public Sub SendChatMessage(ByVal message As String)
            _writer.WriteLine(ChatLine.Join("MSG", message))
        End Sub
    End Class

    ''' <summary>
    ''' Chat history window (an MDI child of the program's main window). Messages that arrive before
    ''' the header is complete are shown after it.
    ''' </summary>
    Public Class ChatWindow
        Inherits Form

        Private ReadOnly _history As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.Black, .ForeColor = Color.White}
        Private ReadOnly _waiting As New List(Of ChatClient.ChatMessageInfo)
        Private _headerSet As Boolean
        Private _client As ChatClient

        Public Sub New(ByVal client As ChatClient)
            Text = "Chat"
            Controls.Add(_history)
            AttachToClient(client)
        End Sub

        Public Sub AddRawTextToHistory(ByVal text As String, ByVal color As Color)
            _history.SelectionStart = _history.TextLength
            _history.SelectionColor = color
            _history.AppendText(text & vbLf)
        End Sub

        Public Sub NotifyHeaderSet()
            _headerSet = True
            For Each waiting In _waiting
                ShowMessage(Nothing, waiting)
            Next
            _waiting.Clear()
        End Sub

        Private Sub ShowMessage(ByVal sender As Object, ByVal info As ChatClient.ChatMessageInfo)
            If _headerSet Then
                AddRawTextToHistory(info.username & ": " & info.message, info.messageColor)
            Else
                _waiting.Add(info)
            End If
        End Sub

        Public Sub AttachToClient(ByVal client As ChatClient)
            DetachFromClient()
            _client = client
            AddHandler _client.MessageReceived, AddressOf ShowMessage
        End Sub

        Public Sub DetachFromClient()
            If _client IsNot Nothing Then RemoveHandler _client.MessageReceived, AddressOf ShowMessage
            _client = Nothing
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            DetachFromClient()
            MyBase.OnFormClosed(e)
        End Sub
    End Class

End Namespace
