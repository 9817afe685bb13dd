Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Diagnostics

''' <summary>
''' Asynchronous extensions useful extensions
''' </summary>
Public Module AsyncExtensions
    ''' <summary>
    ''' Returns a task that complete when process exits
    ''' </summary>
    <Extension()> _
    Function WaitForExitAsync(ByVal process As Process, ByVal cancellationToken As CancellationToken) As Task
        If process.HasExited Then Return Task.FromResult(True)
        Dim tcs = New TaskCompletionSource(Of Object)()
        ' Exited is raised only when EnableRaisingEvents is True.
        process.EnableRaisingEvents = True
        AddHandler process.Exited, Sub(sender, args) tcs.TrySetResult(Nothing)
        If cancellationToken <> Threading.CancellationToken.None Then cancellationToken.Register(Sub() tcs.TrySetCanceled())
        ' Checking again after subscribing covers an exit that happened before the handler was
        ' attached.
        Return IIf(process.HasExited, Task.FromResult(True), tcs.Task)
    End Function
End Module
