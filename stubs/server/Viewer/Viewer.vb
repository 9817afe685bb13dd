' Stand-in for a product's versioned DLL, delivered by a Generic update of the stand-in update
' server, which reads its file version (FileVersionInfo) to tell which version is installed.

''' <summary>
''' The DLL's only content; what matters is its version resource.
''' </summary>
Public Module Viewer
    Public ReadOnly Property Version As Version = GetType(Viewer).Assembly.GetName().Version
End Module
