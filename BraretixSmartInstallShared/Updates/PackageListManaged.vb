Imports Braretix.Shared.Runtime
Imports Braretix.Shared.Xml
Imports Net = Braretix.SmartInstall.Shared.Net

Namespace Updates

    ''' <summary>
    ''' Package list that owns the temporary files its packages are downloaded to. Disposing deletes
    ''' them.
    ''' </summary>
    Public Class PackageListManaged
        Inherits PackageList
        Implements IDisposable

        Private m_DisposedValue As Boolean ' To detect redundant calls

#Region "Static methods"

        ''' <summary>
        ''' Creates a list containing all the packages to be installed in proper order.
        ''' </summary>
        ''' <param name="xml">The content of the package list XML file.</param>
        Public Shared Function FromXml(xml As String) As PackageListManaged
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(xml)

            ' The descendant axis finds the Packages element at any depth. Without one, the
            ' content is rejected.
            Dim packagesNode = doc.SelectSingleNode("descendant::Packages")
            If packagesNode Is Nothing Then Throw New Xml.XmlException("Invalid file format.")

            Dim packageNodes = packagesNode.SelectNodes("child::Package")

            Dim packageInfo As Package
            Dim packageList As New PackageListManaged
            ' The attribute defaults to "False". Boolean.Parse throws FormatException for anything
            ' other than true or false, in any case.
            packageList.MaintenanceEnabled = Boolean.Parse(XmlTools.GetAttributeValue("maintenance", packagesNode, "False"))

            ' Packages are kept in document order. The Order values are not applied here.
            For Each node As Xml.XmlNode In packageNodes
                packageInfo = Package.FromXmlNode(node)
                packageList.Packages.Add(packageInfo)
            Next

            Return packageList
        End Function

#End Region

#Region "IDisposable Support"

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Delete errors are swallowed so that one locked or missing file does not stop the
            ' rest. The flag makes a second Dispose a no-op.
            If Not Me.m_DisposedValue Then
                For Each pkg In Packages
                    Try
                        IO.File.Delete(pkg.FileName)
                    Catch
                    End Try
                Next
                Me.m_DisposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Downloads the compressed packages zip archives to a temporary location on disk.
        ''' </summary>
        Public Async Function DownloadCompressedPackages() As Threading.Tasks.Task
            Dim transferManager As New Net.WebManagerLight

            For Each pkg In Packages
                ' Every package gets a fresh random temporary name, replacing any FileName read
                ' from XML. Dispose deletes these names.
                pkg.FileName = IO.Path.Combine(IO.Path.GetTempPath, "dc4_" & IO.Path.GetRandomFileName)
                ' A malformed or empty DownloadLink throws here, before any transfer starts and
                ' outside the Try below.
                Dim fileInfo = New Braretix.Shared.Net.DownloadFileInfo(pkg.FileName, New Uri(pkg.DownloadLink), True)
                transferManager.Files.Add(fileInfo)
            Next

            Try
                ' A download error is logged and fails the returned task, so callers never go on
                ' with a package file that did not arrive.
                Await transferManager.DownloadAllFileAsync()
            Catch ex As Exception
                ErrorManager.LogError(ex, "An error occurred while downloading the package list.")
                Throw
            End Try
        End Function

#End Region

    End Class

End Namespace
