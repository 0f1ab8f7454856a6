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
            Return MainWindow.gameDataPaths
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
        Return Map
    End Function

    ''' <summary>One frame of the map view: it reads Form1's flags and draws.</summary>
    Public Sub Frame()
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
                   MouseEvent("OnMouseMove", MouseButtons.None, x, y)
                   MouseEvent("OnMouseDown", button, x, y)
                   MouseEvent("OnMouseUp", button, x, y)
               End Sub)
        Frame()
    End Sub

    Public Sub MouseEvent(ByVal name As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Map, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

End Module
