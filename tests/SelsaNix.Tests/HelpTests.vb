Imports SelsaNix

''' <summary>
''' Jobs 9 and 10 online, against the stand-in for yardserver.example: chat, and the help documents
''' fetched over FTP. These run in a process started without -O (trait Mode=Online).
''' </summary>
<Trait("Mode", "Online")>
Public Class OnlineTests
    Inherits MapWindowTest

    Private Shared Function ChatHistory() As String
        Return Form1.chatClientWindow.Controls.OfType(Of RichTextBox).Single.Text
    End Function

    <Fact>
    Public Sub ChatLinesGoRoundToTheChatWindowAndTheMap()
        Dim main = MainWindow
        ' The chat connection is expected to be up once the main window exists, but the logon line
        ' may come later, so it is polled for.
        Assert.True(Form1.isChatConnected)
        Eventually(Function() ChatHistory().Contains("Server: Player has logged on"))
        Assert.Contains("WELCOME TO FREIGHT YARD MANAGER", ChatHistory())
        Assert.Contains("News SelsaNix map design", ChatHistory())
        ' Opening yard 701 gives the test a map window, which MapWindowTest.Dispose closes when
        ' the test ends.
        TrackEditingTests.OpenRow(701)
        ' Typed in the chat box and sent with Enter.
        UI.Run(Sub()
                   ' A mouse-down on the chat box comes before the text and the Enter key, as a
                   ' user's click into the box would.
                   MouseEvent(main.ChatTextBox, "OnMouseDown", MouseButtons.Left, 5, 5)
                   main.ChatTextBox.Text = "hello yard"
                   ' OnKeyDown is protected on Control, so it is reached by reflection; calling it
                   ' runs the box's Enter handling with no real keyboard.
                   GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.ChatTextBox, {New KeyEventArgs(Keys.Enter)})
               End Sub)
        ' The sent line must go to the server and come back, so it is polled for rather than
        ' asserted at once.
        Eventually(Function() ChatHistory().Contains("Player: hello yard"))
        ' The same line must also reach Form1.sTextMessage in the "{ name } text" form, and the
        ' box must be emptied after sending.
        Assert.Contains("{ Player } hello yard", Form1.sTextMessage)
        Assert.Equal("", main.ChatTextBox.Text)
        ' Another user joins and writes.
        Dim bob As New FYMChat.ChatClient("Bob", Color.Red, "yardserver.example", "<CHAT_PASSWORD>")
        Eventually(Function() ChatHistory().Contains("Server: Bob has logged on"))
        Assert.Equal("Bob", MapMake.strjuston)
        bob.SendChatMessage("hi from Bob")
        ' The message is polled for in sTextMessage, and once it is there the test expects the
        ' transcript to hold it in "name: text" form as well.
        Eventually(Function() Form1.sTextMessage.Contains("{ Bob } hi from Bob"))
        Assert.Contains("Bob: hi from Bob", ChatHistory())
        Assert.False(MapMake.boljuston)
    End Sub

    <Fact>
    Public Sub HelpWindowsShowTheDocumentsFetchedFromTheServer()
        Dim main = MainWindow
        ' Removing both local copies first means the window can only show the documents if they
        ' are fetched again over FTP.
        For Each document In {"MapSpec.rtf", "SelsaNixHotkeys.rtf"}
            File.Delete(DataPaths.GetINIFilepath(document))
        Next
        Assert.True(UI.Run(Function() Form1.ftpClient.IsConnected))
        Dim help = HelpWindow(Sub() main.MapSpecToolStripMenuItem.PerformClick())
        Assert.StartsWith("Map Specification", help.DocumentRichTextBox.Text)
        ' The fetched document must also be written to its local data path.
        Assert.True(File.Exists(DataPaths.GetINIFilepath("MapSpec.rtf")))
        UI.Run(Sub() help.Close())
        help = HelpWindow(Sub() main.HotkeysToolStripMenuItem.PerformClick())
        Assert.Equal("Hotkeys", help.Text)
        Assert.StartsWith("SelsaNix hotkeys", help.DocumentRichTextBox.Text)
        UI.Run(Sub() help.Close())
    End Sub

    ''' <summary>The help window a Help menu item brings up.</summary>
    Public Shared Function HelpWindow(ByVal menuItem As Action) As mapspec
        UI.Run(menuItem)
        ' The document arrives after the menu click, so this waits until a help window has text;
        ' Single below fails if two are open, which is why each test closes its window before
        ' opening another.
        Eventually(Function() Application.OpenForms.OfType(Of mapspec).Any(Function(f) f.DocumentRichTextBox.TextLength > 0))
        Return UI.Run(Function() Application.OpenForms.OfType(Of mapspec).Single)
    End Function

End Class

''' <summary>Job 10 offline: the help windows show the shipped copies.</summary>
Public Class HelpTests

    <Fact>
    Public Sub HelpWindowsShowTheShippedDocumentsOffline()
        Dim main = MainWindow
        ' This only passes where FTP is not connected, so the text can come only from the shipped
        ' copy.
        Assert.False(UI.Run(Function() Form1.ftpClient.IsConnected))
        ' HelpWindow is shared, so it is reused here without an OnlineTests instance.
        Dim help = OnlineTests.HelpWindow(Sub() main.MapSpecToolStripMenuItem.PerformClick())
        Assert.StartsWith("Map Specification", help.DocumentRichTextBox.Text)
        UI.Run(Sub() help.Close())
    End Sub

End Class

''' <summary>Job 9 offline: with no chat client, Return on the map leaves the typed text.</summary>
Public Class OfflineChatTests
    Inherits MapWindowTest

    <Fact>
    Public Sub ReturnOnTheMapKeepsTheTextWithoutAChatClient()
        TrackEditingTests.OpenRow(702)
        UI.Run(Sub() MainWindow.ChatTextBox.Text = "hello yard")
        ' Return goes to the map's key handler, not to the chat box; with no chat client the typed
        ' text must stay.
        Press(Keys.Return)
        Assert.Equal("hello yard", UI.Run(Function() MainWindow.ChatTextBox.Text))
        ' The main window is shared across tests, so the text is cleared to keep it out of later
        ' ones.
        UI.Run(Sub() MainWindow.ChatTextBox.Text = "")
    End Sub

End Class
