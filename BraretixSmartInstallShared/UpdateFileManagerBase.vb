' Holds the shared state for classes that upload or download an update package: the UpdateManager
' and Package passed to the constructor, plus an optional IWebProxy. Subclasses supply
' DownloadUpdates and UploadUpdates(compress), and this class also builds network credentials from
' the package settings.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports Braretix.SmartInstall.Shared.Updates
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' This object is in charge of walking the File System to Upload or Download the Update Managed.
''' </summary>
Public MustInherit Class UpdateFileManagerBase

#Region " Properties "
    Public ReadOnly Property UpdatesManager As UpdateManager
        Get
            Return Me.m_Manager
        End Get
    End Property

    Public ReadOnly Property Package As Package
        Get
            Return Me.m_Package
        End Get
    End Property

    Public Property Proxy As IWebProxy
        Get
            Return Me.m_Proxy
        End Get
        Set(value As IWebProxy)
            Me.m_Proxy = value
        End Set
    End Property
#End Region

#Region " Methods "
    Public MustOverride Function DownloadUpdates() As UpdateManager
    ''' <summary>
    ''' The parameterless form always uploads without compression by passing False to the overload
    ''' that subclasses implement.
    ''' </summary>
    Public Overridable Function UploadUpdates() As Boolean
        Return Me.UploadUpdates(False)
    End Function
    Public MustOverride Function UploadUpdates(compress As Boolean) As Boolean

    ''' <summary>
    ''' Replaces the manager returned by UpdatesManager; Package has no setter, so it stays as given
    ''' at construction.
    ''' </summary>
    Protected Sub SetManager(manager As UpdateManager)
        Me.m_Manager = manager
    End Sub
    ''' <summary>
    ''' When the package needs authentication, the credential uses its username and password;
    ''' otherwise it still returns a NetworkCredential, with an empty username and password, instead
    ''' of Nothing.
    ''' </summary>
    Protected Function GetCredentials()
        If Me.Package.AuthenticationRequired Then
            Return New System.Net.NetworkCredential(Me.Package.AuthenticationUsername, Me.Package.AuthenticationPassword)
        Else
            Return New System.Net.NetworkCredential(String.Empty, String.Empty)
        End If
    End Function
#End Region


#Region " Fields "
    Private m_Manager As UpdateManager
    Private m_Package As Package
    Private m_Proxy As IWebProxy
#End Region

#Region " Constructors "
    Protected Sub New(manager As Updates.UpdateManager, package As Package)
        Me.m_Manager = manager
        Me.m_Package = package
    End Sub
#End Region


End Class
