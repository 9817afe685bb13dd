' Stand-in for Braretix.Shared.Runtime (ErrorManager, ILogger, Platform), the maker's helper
' library, which can't be had here. Written from its callers in the library and the program.
Imports System.Windows.Forms

Namespace Braretix.Shared.Runtime

    ''' <summary>
    ''' A logger that ErrorManager hands every logged error to (see RegisterLogger).
    ''' </summary>
    Public Interface ILogger
        Sub Log(message As String, ex As Exception)
    End Interface

    Public NotInheritable Class ErrorManager

        Private Shared ReadOnly m_Loggers As New List(Of ILogger)

        ''' <summary>
        ''' When False, LogError logs without a message box (for runs with no user, such as tests).
        ''' </summary>
        Public Shared Property ShowMessages As Boolean = True

        ''' <summary>
        ''' Creates one logger of the given type (once per type); each logged error reaches it.
        ''' </summary>
        Public Shared Sub RegisterLogger(loggerType As Type)
            SyncLock m_Loggers
                If m_Loggers.Any(Function(l) l.GetType() Is loggerType) Then Return
                m_Loggers.Add(DirectCast(Activator.CreateInstance(loggerType), ILogger))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Logs the error and tells the user in a message box.
        ''' </summary>
        Public Shared Sub LogError(ex As Exception, Optional message As String = "")
            Dim text As String = LogErrorBackgroundOnly(ex, message)
            If ShowMessages Then
                MessageBox.Show(text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        ''' <summary>
        ''' Logs the error to the registered loggers only; returns the logged text.
        ''' </summary>
        Public Shared Function LogErrorBackgroundOnly(ex As Exception, Optional message As String = "") As String
            Dim text As String = FormatMessage(ex, message)
            Dim loggers As ILogger()
            SyncLock m_Loggers
                loggers = m_Loggers.ToArray()
            End SyncLock
            For Each logger As ILogger In loggers
                Try
                    logger.Log(text, ex)
                Catch
                    ' A failing logger must not hide the error from the others.
                End Try
            Next
            Return text
        End Function

        Private Shared Function FormatMessage(ex As Exception, message As String) As String
            Dim detail As String = If(ex Is Nothing, "", ex.Message)
            If String.IsNullOrEmpty(message) Then Return detail
            Return (message.Trim() & " " & detail).Trim()
        End Function

    End Class

    Public NotInheritable Class Platform

        Public Shared Function Is64bitArchitecture() As Boolean
            Return Environment.Is64BitOperatingSystem
        End Function

    End Class

End Namespace
