' Holds shared state for the application: cached settings and updater forms, the launcher form and
' a lazily built process manager. SetForms must run first with the launcher, because ShowForm uses
' that launcher as owner and SetBadgeOnIcon calls both stored forms directly. The form properties
' replace a disposed instance with the one My.Forms supplies. The process manager, by contrast, is
' built once and never replaced.
Namespace My
    ''' <summary>
    ''' Provides extension methods and properties to the My.Application model
    ''' </summary>
    <HideModuleName()>
    Module MyExtension

#Region "Commonly used values"

        ''' <summary>
        ''' The Application Name
        ''' </summary>
        Public ReadOnly Property ApplicationName As String = Application.Info.ProductName

#End Region

#Region "Commonly used Forms"

        Private m_FormUpdater As FormUpdater

        ''' <summary>
        ''' FormUpdater non-dock form
        ''' </summary>
        Friend ReadOnly Property FormUpdater As FormUpdater
            Get
                ' A closed form is disposed, so this check swaps in the instance My.Forms returns
                ' rather than handing back a dead window.
                If m_FormUpdater Is Nothing OrElse m_FormUpdater.IsDisposed Then
                    m_FormUpdater = My.Forms.FormUpdater
                End If

                Return m_FormUpdater
            End Get
        End Property

        ''' <summary>
        ''' Initialize and connect all forms
        ''' </summary>
        ''' <param name="formLauncher"></param>
        <Runtime.CompilerServices.Extension()>
        Friend Sub SetForms(formLauncher As FormLauncher)
            m_FormSettings = My.Forms.FormSettings
            m_FormUpdater = My.Forms.FormUpdater
            m_FormLauncher = formLauncher

            ' Reading Handle forces each form's window handle to be created now, even though
            ' neither form has been shown yet.
            Console.WriteLine($"{m_FormUpdater.Handle}|{m_FormSettings.Handle}")
        End Sub

        Private m_FormSettings As FormSettings

        ''' <summary>
        ''' FormSettings non-dock form
        ''' </summary>
        Friend ReadOnly Property FormSettings As FormSettings
            Get
                If m_FormSettings Is Nothing OrElse m_FormSettings.IsDisposed Then
                    m_FormSettings = My.Forms.FormSettings
                End If

                Return m_FormSettings
            End Get
        End Property

#End Region

#Region "Commonly used models"

        Private m_FormLauncher As FormLauncher

        Private m_ProcessManager As ProcessManager

        ''' <summary>
        ''' The process manager of the application
        ''' </summary>
        Friend ReadOnly Property ProcessManager As ProcessManager
            Get
                ' Built on first access and kept for the rest of the run, so shutdown and callers
                ' share one instance.
                If m_ProcessManager Is Nothing Then
                    m_ProcessManager = New ProcessManager()
                End If

                Return m_ProcessManager
            End Get
        End Property

#End Region

        Friend Sub ShowForm(aForm As Form)
            If Not aForm.Visible Then
                ' The launcher stored by SetForms becomes the owner of the shown form.
                aForm.Show(m_FormLauncher)
            End If

            If aForm.WindowState = FormWindowState.Minimized Then
                aForm.WindowState = FormWindowState.Normal
            End If

            ' Setting TopMost briefly lifts the form above other windows, then clears it so it
            ' does not stay always on top.
            aForm.TopMost = True
            aForm.BringToFront()
            aForm.TopMost = False
        End Sub

        ''' <summary>
        ''' This reads the cached fields, not the properties, so a disposed updater is not replaced
        ''' here.
        ''' </summary>
        Friend Sub SetBadgeOnIcon(badge As Boolean)
            If badge Then
                m_FormLauncher.SetIcon(My.Resources.trayiconred)
                m_FormUpdater.SetIcon(My.Resources.QuaroRio_red)
            Else
                m_FormLauncher.SetIcon(My.Resources.trayicon)
                m_FormUpdater.SetIcon(My.Resources.QuaroRio)
            End If
        End Sub

    End Module
End Namespace
