Imports System.Threading

''' <summary>
''' The program's windows all live on one thread, as on the program's UI thread: Form1's default
''' instance belongs to the thread that first uses it. Tests hand their steps to that thread with
''' Run; an exception raised there, also one the message loop caught since the last step, fails
''' the step.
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
        _pump.Invoke(New MethodInvoker(
            Sub()
                Try
                    result = steps()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub))
        failure = If(failure, _error)
        _error = Nothing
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
        WhenShown(Function(f) TypeOf f Is TForm, Sub(f) answer(CType(f, TForm)))
    End Sub

    Public Sub WhenShown(ByVal isTheOne As Func(Of Form, Boolean), ByVal answer As Action(Of Form))
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler poll.Tick,
            Sub()
                Dim shown = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso isTheOne(f))
                If shown Is Nothing Then Return
                poll.Stop()
                poll.Dispose()
                answer(shown)
            End Sub
        poll.Start()
    End Sub

    ''' <summary>The text of the last message box that AnswerMessageBox closed.</summary>
    Public Property LastMessage As String

    Public Sub AnswerMessageBox()
        WhenShown(Function(f) f.GetType.Name = "MessageBoxForm",
                  Sub(f)
                      LastMessage = CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                      f.Close()
                  End Sub)
    End Sub

    ''' <summary>Answers the next file dialog as a user does: types the path and presses Open.</summary>
    Public Sub AnswerFileDialog(ByVal filePath As String)
        WhenShown(Function(f) f.GetType.Name = "DialogForm",
                  Sub(f)
                      f.Controls.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = filePath
                      f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
    End Sub

End Module
