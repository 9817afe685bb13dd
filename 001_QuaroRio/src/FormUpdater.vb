Imports System.Runtime.InteropServices
Partial Public Class FormUpdater


    Dim m_Maximizing As Boolean
    Dim m_WindowState As System.Windows.Forms.FormWindowState

    Const WM_WINDOWPOSCHANGING As Integer = &H46
    Const WM_SYSCOMMAND As Integer = &H112
    Const SC_MAXIMIZE As Integer = &HF030
    Const SC_MINIMIZE As Integer = 61472

    Private WithEvents ButtonRestore As Infragistics.Win.Misc.UltraButton
    Private WithEvents ButtonMax As Infragistics.Win.Misc.UltraButton

    ''' <summary>
    ''' Download the EULA files
    ''' </summary>
    Private Function DownloadEula() As IO.FileInfo()
        Dim webMan As New Braretix.Shared.Net.WebManager
        For Each url In New String() {My.Settings.EulaDownloadLink}
            'Input File names from URL - for us it's one file
            Dim ar = url.Replace("\"c, "/"c).Split("/"c)
            'Cache the path of the temp file
            Dim LocalFile = System.IO.Path.GetTempPath & CType(ar.GetValue(ar.GetUpperBound(0)), String)
            'Create a file transfer object
            Dim downLoadFile As New Braretix.Shared.Net.DownloadFileInfo(LocalFile, New Uri(url), False)
            'Add it to the files to transfer
            webMan.Files.Add(downLoadFile)
        Next
        Try
            Me.Cursor = Cursors.WaitCursor
            'Start downloading in sync mode
            webMan.StartTransferSync()
            'Add the Local file path
            Return webMan.Files.Select(Function(filePath) New IO.FileInfo(filePath.LocalFileName)).ToArray
        Catch ex As Exception
            Braretix.Shared.Runtime.ErrorManager.LogError(ex)
        Finally
            ' The returned array is built before Finally runs, so clearing Files here does not
            ' empty it.
            webMan.Files.Clear()
            Me.Cursor = Cursors.Default
        End Try
        ' Nothing means the download failed and was logged, so callers must check for it.
        Return Nothing
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_WINDOWPOSCHANGING
                Dim wp As WindowPos = CType(Marshal.PtrToStructure(m.LParam, GetType(WindowPos)), WindowPos)
                Dim workingArea As Rectangle = Screen.FromRectangle(Bounds).WorkingArea
                Dim Border As Size = SystemInformation.FrameBorderSize
                ' Treat the move as a maximise when the flag is set or when the window would grow
                ' past the work area plus both frame borders.
                If m_Maximizing OrElse wp.w > (workingArea.Width + Border.Width * 2) OrElse wp.h > (workingArea.Height + Border.Height * 2) Then
                    m_WindowState = FormWindowState.Maximized
                    If ButtonMax.Visible Then
                        ButtonMax.Visible = False
                        ButtonRestore.Visible = True
                    End If
                    ' Push the frame borders off screen so only the client fills the work area.
                    ' For example, a 1920x1040 work area with 4-pixel borders gives x = -4 and w =
                    ' 1928.
                    wp.x = workingArea.X - Border.Width
                    wp.y = workingArea.Y - Border.Height
                    wp.w = workingArea.Width + Border.Width * 2
                    wp.h = workingArea.Height + Border.Height * 2
                    ' wp is a copy, so it must be written back to LParam or the new bounds are
                    ' ignored.
                    Marshal.StructureToPtr(wp, m.LParam, False)
                End If
                MyBase.WndProc(m)
            Case WM_SYSCOMMAND
                ' Minimising closes the form instead of hiding it.
                If m.WParam = New IntPtr(SC_MINIMIZE) Then Me.Close()
                If m.WParam = New IntPtr(SC_MAXIMIZE) Then
                    Try
                        ' The base call raises WM_WINDOWPOSCHANGING synchronously, so the flag
                        ' must be set before it. Finally clears it even if that call throws.
                        m_Maximizing = True
                        MyBase.WndProc(m)
                    Finally
                        m_Maximizing = False
                    End Try
                End If
                MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim WS_CAPTION As Int32 = &HC00000
            Dim cp As CreateParams = MyBase.CreateParams
            cp.Style = cp.Style And Not WS_CAPTION
            Return cp
        End Get
    End Property

End Class

Partial Class FormUpdater
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer


End Class
