''' <summary>
''' The program as it starts: Form1's default instance, shown on the UI thread.
''' </summary>
Public Module Program

    Public ReadOnly Property MainWindow As SelsaNix.Form1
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

End Module
