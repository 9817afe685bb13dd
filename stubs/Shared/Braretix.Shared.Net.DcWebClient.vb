' Stand-in for Braretix.Shared.Net (DcWebClient, WebElementInfo, WebDirectoryInfo, WebFileInfo), the
' maker's helper library, which can't be had here. Written from its callers in the library.
Namespace Braretix.Shared.Net

    ''' <summary>
    ''' The web client the transfers go through.
    ''' </summary>
    Public Class DcWebClient
        Inherits System.Net.WebClient
    End Class

    ''' <summary>
    ''' An entry of a remote folder listing.
    ''' </summary>
    Public MustInherit Class WebElementInfo

        Protected Sub New(uri As Uri, lastModified As Date)
            Me.Uri = uri
            Me.LastModified = lastModified
        End Sub

        Public ReadOnly Property Uri As Uri

        Public ReadOnly Property LastModified As Date

    End Class

    Public Class WebDirectoryInfo
        Inherits WebElementInfo

        Public Sub New(uri As Uri, lastModified As Date)
            MyBase.New(uri, lastModified)
        End Sub

    End Class

    Public Class WebFileInfo
        Inherits WebElementInfo

        Public Sub New(uri As Uri, lastModified As Date, size As Long)
            MyBase.New(uri, lastModified)
            Me.Size = size
        End Sub

        Public ReadOnly Property Size As Long

    End Class

End Namespace
