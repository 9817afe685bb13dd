' Stand-in for Braretix.Shared.Tools.CompressionTools, the maker's helper library, which can't be had
' here. Written from its callers in the library; zips with SharpZipLib.
Namespace Braretix.Shared.Tools

    Public NotInheritable Class CompressionTools

        ''' <summary>
        ''' Writes the first file of the zip archive read from input to output.
        ''' </summary>
        Public Shared Sub DecompressZippedStream(input As Stream, output As Stream)
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(input)
                zip.GetNextEntry()
                zip.CopyTo(output)
            End Using
        End Sub

        ''' <summary>
        ''' Writes input to output as a zip archive of one file; output is left open.
        ''' </summary>
        Public Shared Sub CompressStreamToZip(input As Stream, output As Stream)
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(output)
                zip.IsStreamOwner = False
                zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry("content"))
                input.CopyTo(zip)
            End Using
        End Sub

    End Class

End Namespace
