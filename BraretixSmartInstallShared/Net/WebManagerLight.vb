' Downloads files over HTTP with one shared HttpClient. A small text resource can be fetched
' straight into a string. A batch of entries queued in Files is streamed to their local paths
' concurrently. Every failure is logged through the error manager and then rethrown, so callers
' still see the exception. Callers fill Files before calling DownloadAllFileAsync, and
' BatchOperationCompleted is raised only after every queued file has been written.
Imports Braretix.Shared
Imports Braretix.Shared.Net
Imports Braretix.Shared.Runtime
Imports System.Net.Http
Imports System.IO
Imports System.ComponentModel

Namespace Net
    Public Class WebManagerLight
        Private WithEvents m_Client As HttpClient

        Public Sub New()
            m_Client = New HttpClient()
        End Sub


        ''' <summary>
        ''' Files returns this same list, so callers add entries to it directly. Adding entries
        ''' while DownloadAllFileAsync is looping over it makes the enumeration throw.
        ''' </summary>
        Private _Files As New List(Of TransferFileInfo)
        Public ReadOnly Property Files() As List(Of TransferFileInfo)
            Get
                Return _Files
            End Get
        End Property


        Public Async Function DownloadSmallFileAsync(info As TransferFileInfo) As Task(Of String)
            Try
                ' The whole body is read into memory as one string, so this only suits small text
                ' files. A failure status code makes GetStringAsync throw, and the exception is
                ' logged and rethrown.
                Return Await m_Client.GetStringAsync(info.RemoteFileUri)
            Catch ex As Exception
                ErrorManager.LogErrorBackgroundOnly(ex)
                Throw
            End Try
        End Function


        Public Async Function DownloadAllFileAsync() As Task

            Try


                ' All downloads start before any is awaited, so one failure does not stop the
                ' others; it is rethrown once all have ended, without the completion event.
                Dim list As New List(Of Task)

                For Each info In Files
                    list.Add(SaveFile(info))
                Next

                Await Task.WhenAll(list)


                RaiseEvent BatchOperationCompleted(Me, New EventArgs)
            Catch ex As Exception
                ErrorManager.LogErrorBackgroundOnly(ex)
                Throw
            End Try
        End Function


        Private Async Function SaveFile(info As TransferFileInfo) As Task
            Try
                Using r As HttpResponseMessage = Await m_Client.GetAsync(info.RemoteFileUri)
                    ' An error status throws here, so no error page is written as the file.
                    r.EnsureSuccessStatusCode()

                    ' FileMode.Create truncates an existing file, so a repeated download replaces
                    ' the earlier content instead of appending to it.
                    Using filestream As New IO.FileStream(info.LocalFileName, IO.FileMode.Create)
                        Await r.Content.CopyToAsync(filestream)
                    End Using
                End Using

            Catch ex As Exception
                ErrorManager.LogErrorBackgroundOnly(ex)
                Throw
            End Try

        End Function


        Public Event BatchOperationCompleted(ByVal sender As [Object], ByVal e As EventArgs)
    End Class
End Namespace
