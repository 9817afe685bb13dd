Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.11.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property AuthenticationPassword() As String
            Get
                Return CType(Me("AuthenticationPassword"),String)
            End Get
            Set
                Me("AuthenticationPassword") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property AuthenticationUsername() As String
            Get
                Return CType(Me("AuthenticationUsername"),String)
            End Get
            Set
                Me("AuthenticationUsername") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property AuthenticationRequired() As Boolean
            Get
                Return CType(Me("AuthenticationRequired"),Boolean)
            End Get
            Set
                Me("AuthenticationRequired") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property CheckUpdates() As Integer
            Get
                Return CType(Me("CheckUpdates"),Integer)
            End Get
            Set
                Me("CheckUpdates") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property AutomaticUpdateMode() As Integer
            Get
                Return CType(Me("AutomaticUpdateMode"),Integer)
            End Get
            Set
                Me("AutomaticUpdateMode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property CheckUpdatesOnMeteredWifi() As Boolean
            Get
                Return CType(Me("CheckUpdatesOnMeteredWifi"),Boolean)
            End Get
            Set
                Me("CheckUpdatesOnMeteredWifi") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DownloadUpdatesOnMeteredWifi() As Boolean
            Get
                Return CType(Me("DownloadUpdatesOnMeteredWifi"),Boolean)
            End Get
            Set
                Me("DownloadUpdatesOnMeteredWifi") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DoNotRemindForDeferredUpdates() As Boolean
            Get
                Return CType(Me("DoNotRemindForDeferredUpdates"),Boolean)
            End Get
            Set
                Me("DoNotRemindForDeferredUpdates") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DeleteFilesAfterInstall() As Boolean
            Get
                Return CType(Me("DeleteFilesAfterInstall"),Boolean)
            End Get
            Set
                Me("DeleteFilesAfterInstall") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property IsAutoStartup() As Boolean
            Get
                Return CType(Me("IsAutoStartup"),Boolean)
            End Get
            Set
                Me("IsAutoStartup") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property FormSizeUpdater() As Global.System.Drawing.Size
            Get
                Return CType(Me("FormSizeUpdater"),Global.System.Drawing.Size)
            End Get
            Set
                Me("FormSizeUpdater") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property FormLocationUpdater() As Global.System.Drawing.Point
            Get
                Return CType(Me("FormLocationUpdater"),Global.System.Drawing.Point)
            End Get
            Set
                Me("FormLocationUpdater") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property FormLocationSettings() As Global.System.Drawing.Point
            Get
                Return CType(Me("FormLocationSettings"),Global.System.Drawing.Point)
            End Get
            Set
                Me("FormLocationSettings") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Legacy~Software Center")>  _
        Public Property UnselectedPackages() As String
            Get
                Return CType(Me("UnselectedPackages"),String)
            End Get
            Set
                Me("UnselectedPackages") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ShownNotifications() As String
            Get
                Return CType(Me("ShownNotifications"),String)
            End Get
            Set
                Me("ShownNotifications") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property AutomaticUpdateModeResetAppliedForVersion() As String
            Get
                Return CType(Me("AutomaticUpdateModeResetAppliedForVersion"),String)
            End Get
            Set
                Me("AutomaticUpdateModeResetAppliedForVersion") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property UpgradeRequired() As Boolean
            Get
                Return CType(Me("UpgradeRequired"),Boolean)
            End Get
            Set
                Me("UpgradeRequired") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property NoCache() As Boolean
            Get
                Return CType(Me("NoCache"),Boolean)
            End Get
            Set
                Me("NoCache") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.vendor-portal.example/media/landing-pages/web_content_whatsnew.pdf?la=en&forcebehavior=open")>  _
        Public Property WhatsNewUrl() As String
            Get
                Return CType(Me("WhatsNewUrl"),String)
            End Get
            Set
                Me("WhatsNewUrl") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://updates.vendor-portal.example/softwarecenter/info/PackageList.3.3.pkl")>  _
        Public Property PackageListDownloadLink() As String
            Get
                Return CType(Me("PackageListDownloadLink"),String)
            End Get
            Set
                Me("PackageListDownloadLink") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property UseHttpsConnectionOnly() As Boolean
            Get
                Return CType(Me("UseHttpsConnectionOnly"),Boolean)
            End Get
            Set
                Me("UseHttpsConnectionOnly") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.vendor-portal.example/support/terms-and-conditions/software-eula.pdf")>  _
        Public Property EulaDownloadLink() As String
            Get
                Return CType(Me("EulaDownloadLink"),String)
            End Get
            Set
                Me("EulaDownloadLink") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.QuaroRio.My.MySettings
            Get
                Return Global.QuaroRio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
