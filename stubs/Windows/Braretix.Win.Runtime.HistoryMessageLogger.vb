' Stand-in for Braretix.Win.Runtime.HistoryMessageLogger, the maker's helper library, which
' can't be had here.

Namespace Braretix.Win.Runtime

    ''' <summary>
    ''' Keeps every logged message with its time, for the program's error log to show.
    ''' </summary>
    Public Class HistoryMessageLogger
        Implements Braretix.Shared.Runtime.ILogger

        Private Shared ReadOnly m_Messages As New List(Of String)

        ''' <summary>
        ''' The messages logged so far, oldest first, each prefixed with its time.
        ''' </summary>
        Public Shared ReadOnly Property Messages As IList(Of String)
            Get
                SyncLock m_Messages
                    Return m_Messages.ToArray()
                End SyncLock
            End Get
        End Property

        Public Sub Log(message As String, ex As Exception) Implements Braretix.Shared.Runtime.ILogger.Log
            SyncLock m_Messages
                m_Messages.Add(String.Format("{0:G} {1}", DateTime.Now, message))
            End SyncLock
        End Sub

    End Class

End Namespace
