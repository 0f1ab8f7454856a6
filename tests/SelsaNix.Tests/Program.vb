Imports SelsaNix

''' <summary>
''' The program as it starts (Form1's default instance, shown on the UI thread) and the steps a user
''' takes in it.
''' </summary>
Public Module Program

    Public ReadOnly Property MainWindow As Form1
        Get
            Return UI.Run(Function()
                              Dim main = ElroBex.My.MyProject.Forms.Form1
                              If Not main.Visible Then main.Show()
                              Return main
                          End Function)
        End Get
    End Property

    Public ReadOnly Property DataPaths As ElroBex.GameDataPaths
        Get
            Dim main = MainWindow
            Return Form1.gameDataPaths
        End Get
    End Property

    Public ReadOnly Property Map As MapMake
        Get
            Return Form1.fformmapdesign
        End Get
    End Property

    Public Function YardFile(ByVal yard As Integer, Optional ByVal extension As String = "yrd") As String
        Return DataPaths.GetConstructionDataFilepath(yard, extension)
    End Function

    ''' <summary>
    ''' Writes map project N: the image N.jpg (width x height, one colour) and N.yrd with these
    ''' section lines. Old backups and tiles of N go.
    ''' </summary>
    Public Sub WriteProject(ByVal yard As Integer, ByVal sectionLines As String(), Optional ByVal width As Integer = 1500, Optional ByVal height As Integer = 600)
        Dim main = MainWindow
        Directory.CreateDirectory(DataPaths.ConstructionDirPath)
        For Each old In Directory.GetFiles(DataPaths.ConstructionBackupDirPath, yard & "?.yrd").Concat(Directory.GetFiles(DataPaths.ConstructionTexturesDirPath, yard & "-NB*.jpg"))
            File.Delete(old)
        Next
        Using image As New Bitmap(width, height), g = Graphics.FromImage(image)
            g.Clear(Color.Olive)
            image.Save(YardFile(yard, "jpg"), Imaging.ImageFormat.Jpeg)
        End Using
        File.WriteAllLines(YardFile(yard), {"FYM Map Editor V1.0", "Map=Yard " & yard, "FVer=1/2/2026", "[Lines]"}.Concat(sectionLines))
    End Sub

    ''' <summary>The section lines of N.yrd, as saved.</summary>
    Public Function SectionLines(ByVal yard As Integer) As String()
        Return File.ReadAllLines(YardFile(yard)).SkipWhile(Function(l) l <> "[Lines]").Skip(1).ToArray
    End Function

    ''' <summary>Map Files > Edit map, choosing N.yrd; returns the map window.</summary>
    Public Function OpenMap(ByVal yard As Integer) As MapMake
        Dim main = MainWindow
        UI.Run(Sub()
                   UI.AnswerFileDialog(YardFile(yard))
                   main.EditYRDToolStripMenuItem.PerformClick()
               End Sub)
        ' The first frame starts the map's frame clock; it draws from the next one on.
        If Map IsNot Nothing AndAlso Not Map.IsDisposed Then Frame()
        Return Map
    End Function

    ''' <summary>
    ''' One frame of the map view: it reads Form1's flags and draws (it draws at most 60 frames a
    ''' second).
    ''' </summary>
    Public Sub Frame()
        Threading.Thread.Sleep(20)
        UI.Run(Sub() Map.Refresh())
    End Sub

    ''' <summary>A key pressed while the map has the keyboard.</summary>
    Public Sub Press(ByVal keys As Keys)
        UI.Run(Sub() Map.MapDraw_KeyDown(Map, New KeyEventArgs(keys)))
        Frame()
    End Sub

    ''' <summary>The mouse moved to (x, y) of the map view and clicked there.</summary>
    Public Sub ClickAt(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        UI.Run(Sub()
                   ' The map reads the cursor position of the move before, as several moves arrive.
                   MouseEvent("OnMouseMove", MouseButtons.None, x, y)
                   MouseEvent("OnMouseMove", MouseButtons.None, x, y)
                   MouseEvent("OnMouseDown", button, x, y)
                   MouseEvent("OnMouseUp", button, x, y)
               End Sub)
        Frame()
    End Sub

    Public Sub MouseEvent(ByVal name As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        MouseEvent(Map, name, button, x, y)
    End Sub

    Public Sub MouseEvent(ByVal target As Control, ByVal name As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    ''' <summary>One of the map view's own fields, as it stands.</summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Return UI.Run(Function() CType(GetType(MapMake).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static).GetValue(Map), T))
    End Function

    ''' <summary>Section id's ends: x1, y1, x2, y2.</summary>
    Public Function Ends(ByVal id As Integer) As Integer()
        Return {Field(Of Integer())("ipx1")(id), Field(Of Integer())("ipy1")(id), Field(Of Integer())("ipx2")(id), Field(Of Integer())("ipy2")(id)}
    End Function

    ''' <summary>Section id's links: A, B, C, D.</summary>
    Public Function Links(ByVal id As Integer) As Integer()
        Return {Field(Of Integer())("intA")(id), Field(Of Integer())("intB")(id), Field(Of Integer())("intC")(id), Field(Of Integer())("intD")(id)}
    End Function

    ''' <summary>A click with Ctrl held down on the keyboard (the map reads the real key state).</summary>
    Public Sub CtrlClickAt(ByVal x As Integer, ByVal y As Integer)
        Process.Start("xdotool", "keydown Control_L").WaitForExit()
        Try
            Eventually(Function() Control.ModifierKeys.HasFlag(Keys.Control))
            ClickAt(x, y)
        Finally
            Process.Start("xdotool", "keyup Control_L").WaitForExit()
            Eventually(Function() Not Control.ModifierKeys.HasFlag(Keys.Control))
        End Try
    End Sub

    ''' <summary>A Form1 button clicked, then one frame of the map view.</summary>
    Public Sub Click(ByVal button As Func(Of Form1, Button))
        UI.Run(Sub() button(MainWindow).PerformClick())
        Frame()
    End Sub

    ''' <summary>Waits up to ten seconds for the condition, checked on the UI thread.</summary>
    Public Sub Eventually(ByVal condition As Func(Of Boolean))
        For wait As Integer = 1 To 200
            If UI.Run(condition) Then Return
            Threading.Thread.Sleep(50)
        Next
        Assert.True(UI.Run(condition))
    End Sub

End Module

''' <summary>A test that opens the map view: the window it leaves open is closed (and saved).</summary>
Public MustInherit Class MapWindowTest
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        UI.Run(Sub() If Map IsNot Nothing AndAlso Not Map.IsDisposed Then Map.Close())
    End Sub

End Class
