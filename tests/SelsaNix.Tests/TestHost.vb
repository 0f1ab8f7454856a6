''' <summary>
''' Runs the tests inside this process through xunit's console runner, so that the program's code
''' sees this process's command line as its own: start it as "SelsaNix.Tests.exe -O -FP-folder".
''' The shipped start-up data is copied into the -FP- folder when that has none yet. With
''' "-quit-with-map-open:N" it plays that scenario instead, which ends the process.
''' </summary>
Public Module TestHost

    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        For Each dataArg In args.Where(Function(a) a.StartsWith("-FP-"))
            CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server1"), dataArg.Substring(4))
        Next
        For Each scenario In args.Where(Function(a) a.StartsWith("-quit-with-map-open:"))
            MapFileTests.QuitWithTheMapOpen(CInt(scenario.Split(":"c)(1)))
            Return 1
        Next
        Dim runnerArgs As New List(Of String) From {GetType(TestHost).Assembly.Location, "-noappdomain", "-parallel", "none"}
        runnerArgs.AddRange(args.Where(Function(a) a <> "-O" AndAlso Not a.StartsWith("-FP-")))
        Return Xunit.ConsoleClient.Program.Main(runnerArgs.ToArray())
    End Function

    Public Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            Dim copy As String = Path.Combine(target, Path.GetFileName(f))
            If Not File.Exists(copy) Then File.Copy(f, copy)
        Next
        For Each d In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

End Module
