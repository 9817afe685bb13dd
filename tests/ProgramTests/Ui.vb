''' <summary>
''' Runs test code on one UI thread with a Windows Forms message loop, as the program runs its
''' forms, and waits for it from the test's thread.
''' </summary>
Friend NotInheritable Class Ui

    Private Shared ReadOnly m_Context As SynchronizationContext = StartUiThread()

    Private Shared Function StartUiThread() As SynchronizationContext
        Dim context As SynchronizationContext = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim thread As New Thread(Sub()
                                     Using New Control()
                                     End Using
                                     context = New WindowsFormsSynchronizationContext()
                                     SynchronizationContext.SetSynchronizationContext(context)
                                     ready.Set()
                                     Application.Run()
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ready.Wait()
        Return context
    End Function

    ''' <summary>
    ''' Runs the work on the UI thread and returns its result; fails after the timeout.
    ''' </summary>
    Public Shared Function Run(Of T)(work As Func(Of Task(Of T)), Optional timeoutSeconds As Integer = 120) As T
        Dim result As New TaskCompletionSource(Of T)()
        m_Context.Post(Async Sub(state)
                           Try
                               result.SetResult(Await work())
                           Catch ex As Exception
                               result.SetException(ex)
                           End Try
                       End Sub, Nothing)
        If Not result.Task.Wait(TimeSpan.FromSeconds(timeoutSeconds)) Then Throw New TimeoutException("The UI work did not end in time.")
        Return result.Task.Result
    End Function

    Public Shared Sub Run(work As Func(Of Task), Optional timeoutSeconds As Integer = 120)
        Run(Async Function()
                Await work()
                Return True
            End Function, timeoutSeconds)
    End Sub

    ''' <summary>
    ''' Waits on the UI thread, letting its messages run, until the condition holds.
    ''' </summary>
    Public Shared Async Function WaitUntil(condition As Func(Of Boolean), Optional timeoutSeconds As Integer = 60) As Task
        Dim deadline = DateTime.Now.AddSeconds(timeoutSeconds)
        Do Until condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("The condition did not hold in time.")
            Await Task.Delay(50)
        Loop
    End Function

End Class
