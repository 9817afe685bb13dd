' Stand-in for Braretix.Shared.Tools.FileSystem, the maker's helper library, which can't be had here.
' Written from its callers in the library.
Namespace Braretix.Shared.Tools

    Public NotInheritable Class FileSystem

        ''' <summary>
        ''' targetPath relative to the folder basePath, e.g. "..\Files\a.bin" (with this system's
        ''' separator); a path that has no relative form stays absolute.
        ''' </summary>
        Public Shared Function GetRelativePath(targetPath As String, basePath As String) As String
            Dim baseUri As New Uri(Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
            Dim relativeUri As Uri = baseUri.MakeRelativeUri(New Uri(Path.GetFullPath(targetPath)))
            If relativeUri.IsAbsoluteUri Then Return relativeUri.LocalPath
            Return Uri.UnescapeDataString(relativeUri.OriginalString).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>
        ''' Full path of relativePath taken from the folder basePath; a rooted path stays as it is.
        ''' </summary>
        Public Shared Function GetFullPath(relativePath As String, basePath As String) As String
            Return Path.GetFullPath(Path.Combine(basePath, relativePath))
        End Function

        ''' <summary>
        ''' First file (in name order) matching a path whose file name may hold wildcards, or the
        ''' pattern itself when nothing matches.
        ''' </summary>
        Public Shared Function GetFirstFileNameFromPattern(pattern As String) As String
            Dim folder As String = Path.GetDirectoryName(pattern)
            If Not Directory.Exists(folder) Then Return pattern
            Dim matches As String() = Directory.GetFiles(folder, Path.GetFileName(pattern))
            Array.Sort(matches, StringComparer.OrdinalIgnoreCase)
            Return If(matches.Length = 0, pattern, matches(0))
        End Function

    End Class

End Namespace
