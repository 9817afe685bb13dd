' Contract exposing settable server and local versions, a version format string and an
' availability flag.
Imports System

Public Interface IVersionOwner
    Property ServerVersion() As Version
    Property LocalVersion() As Version
    Property VersionFormat() As String
    Property VersionIsNotAvailable() As Boolean 
End Interface
