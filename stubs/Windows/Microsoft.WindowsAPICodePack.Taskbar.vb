' Stand-in for Microsoft.WindowsAPICodePack.Taskbar (TaskbarManager, TaskbarProgressBarState), a
' third-party package that can't be had here. There is no Windows taskbar on this system: the
' progress state of each window is only kept.

Namespace Microsoft.WindowsAPICodePack.Taskbar

    Public Enum TaskbarProgressBarState
        NoProgress = 0
        Indeterminate = 1
        Normal = 2
        [Error] = 4
        Paused = 8
    End Enum

    ''' <summary>
    ''' Keeps the taskbar progress state of each window.
    ''' </summary>
    Public NotInheritable Class TaskbarManager

        Private ReadOnly m_States As New Dictionary(Of IntPtr, TaskbarProgressBarState)

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Instance As New TaskbarManager()

        Public Sub SetProgressState(state As TaskbarProgressBarState, windowHandle As IntPtr)
            SyncLock m_States
                m_States(windowHandle) = state
            End SyncLock
        End Sub

    End Class

End Namespace
