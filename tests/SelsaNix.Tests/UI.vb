Imports System.Threading

''' <summary>
''' The program's windows all live on one thread, as on the program's UI thread: Form1's default
''' instance belongs to the thread that first uses it. Tests hand their steps to that thread with
''' Run; an exception raised there, also one caught by the message loop, fails the step.
''' </summary>
Public Module UI

    Private _error As Exception
    Private ReadOnly _pump As Control = StartPump()

    Private Function StartPump() As Control
        Dim pump As Control = Nothing
        Dim ready As New ManualResetEventSlim
        Dim uiThread As New Thread(
            Sub()
                AddHandler Application.ThreadException, Sub(s, e) _error = e.Exception
                pump = New Control
                Dim handle = pump.Handle
                ready.Set()
                Application.Run()
            End Sub)
        uiThread.IsBackground = True
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        ready.Wait()
        Return pump
    End Function

    Public Function Run(Of T)(ByVal steps As Func(Of T)) As T
        Dim result As T
        Dim failure As Exception = Nothing
        _error = Nothing
        _pump.Invoke(New MethodInvoker(
            Sub()
                Try
                    result = steps()
                    Application.DoEvents()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub))
        failure = If(failure, _error)
        If failure IsNot Nothing Then Throw New Exception("Failed on the UI thread: " & failure.Message, failure)
        Return result
    End Function

    Public Sub Run(ByVal steps As Action)
        Run(Function()
                steps()
                Return True
            End Function)
    End Sub

    ''' <summary>
    ''' Answers the next window of type TForm as soon as it shows, also a modal one (call this on
    ''' the UI thread, before the step that opens it).
    ''' </summary>
    Public Sub WhenShown(Of TForm As Form)(ByVal answer As Action(Of TForm))
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler poll.Tick,
            Sub()
                Dim shown = Application.OpenForms.OfType(Of TForm).FirstOrDefault(Function(f) f.Visible)
                If shown Is Nothing Then Return
                poll.Stop()
                poll.Dispose()
                answer(shown)
            End Sub
        poll.Start()
    End Sub

End Module
