' Describes an update that is a single file copied into a destination folder, with its installed
' version read from the paths of files under a lookup folder. Folder settings may hold {token}
' placeholders, which DoExpandVariables resolves inner-first through ReplaceVariables into system
' folders, registry values, the highest version found in file names, a file's version resource or
' a version read from a jar's module.xml. Install, GetLookupFolderFiles and GenerateInstallScript
' expand their folders this way before using them. IsUpToDate raises LocalVersion to the highest
' version parsed from matching paths and compares it with ServerVersion, and GetVersionInfo relies
' on that side effect. The three settings round-trip through XML under the same element names, and
' Clone copies them.
Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Text
Imports Braretix.Shared.IO.FileDirectoryOperations
Imports System.Xml
Imports Braretix.Shared.Xml
Imports Braretix.Shared.Text.BraretixRegex
Imports Braretix.Shared.Runtime
Imports System.Text.RegularExpressions
Imports Braretix.Shared.Tools

Imports ICSharpCode.SharpZipLib.Zip


Namespace Updates
    Public Class VersionedFileUpdate
        Inherits VersionedUpdate

#Region " Public Methods "

        ''' <summary>
        ''' Installs into the configured destination folder, which may still hold tokens that the
        ''' overload expands.
        ''' </summary>
        Public Overrides Function Install() As Boolean
            Return Install(m_DestinationFolder)
        End Function

        ''' <summary>
        ''' Uses the configured destination when no folder is passed, and returns Nothing instead of
        ''' throwing when expansion fails, so callers must handle Nothing.
        ''' </summary>
        Public Function GetAbsoluteDestinationFolder(Optional ByVal overridableDesFolder As String = Nothing) As String
            If overridableDesFolder Is Nothing Then overridableDesFolder = m_DestinationFolder
            Try
                Return ExpandVariables(overridableDesFolder)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Copies LocalFilePath into the expanded folder under its own file name, creating the
        ''' folder if needed and overwriting any existing file; it returns True on success and
        ''' rethrows every failure, so it never returns False.
        ''' </summary>
        Protected Overridable Overloads Function Install(ByVal folder As String) As Boolean
            Dim updatesDirectory As String
            Dim destinationFilePath As String

            Try
                'expand variable in the destination folder.
                updatesDirectory = ExpandVariables(folder)
                If Not Directory.Exists(updatesDirectory) Then
                    Directory.CreateDirectory(updatesDirectory)
                End If

                'check if a file with the same name is already present. 
                'if it is, set attributes to normal (remove eventual read-only attribute).
                destinationFilePath = Path.Combine(updatesDirectory, Path.GetFileName(LocalFilePath))
                ' A read-only target would make the overwriting copy fail, so its attributes are
                ' reset to Normal first.
                If File.Exists(destinationFilePath) Then File.SetAttributes(destinationFilePath, FileAttributes.Normal)

                'copy file
                My.Computer.FileSystem.CopyFile(LocalFilePath, destinationFilePath, True)
            Catch ex As Exception
                Throw ex
            End Try

            Return True
        End Function
        ''' <summary>
        ''' Protected entry point to the shared expander, used by subclasses such as XifUpdate after
        ''' they prefix their own base folder.
        ''' </summary>
        Protected Function ExpandVariables(ByVal text As String) As String
            Return DoExpandVariables(text)
        End Function

        ''' <summary>
        ''' Only IOException becomes False; other exceptions, such as access being denied, reach the
        ''' caller. File.Delete does not fail on a missing file, so an absent copy still yields
        ''' True.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            Try
                File.Delete(LocalFilePath)
                If Not String.IsNullOrEmpty(LocalReadmePath) Then
                    File.Delete(LocalReadmePath)
                End If

                Return True
            Catch ex As IOException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Installed means some file anywhere under the lookup folder has a full path matching
        ''' VersionPattern; VersionIsNotAvailable, a failed scan or no match all give False.
        ''' </summary>
        Public Overrides Function IsInstalled() As Boolean
            If VersionIsNotAvailable Then
                Return False
            End If

            ' Each call to GetLookupFolderFiles does a fresh recursive scan, so this check and the
            ' loop below list the folder twice.
            If GetLookupFolderFiles() IsNot Nothing Then
                For Each lookupFile As String In GetLookupFolderFiles()
                    'check if the lookup folder contains a file matching the version pattern.
                    If Regex.IsMatch(lookupFile, m_VersionPattern) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function
        Public Overrides Function IsUpToDate() As Boolean
            Dim foundVersion As Version
            Dim versionMatch As Match

            If IsInstalled() = False Or ServerVersion Is Nothing Then Return False
            ' Example: matching files that yield 1.2 and 1.4, with ServerVersion 1.4, raise
            ' LocalVersion to 1.4 and return True; with ServerVersion 1.4.1 it returns False,
            ' since 1.4 sorts below 1.4.1.
            For Each lookupFile As String In GetLookupFolderFiles()
                ' VersionPattern must define the named groups Major and Minor, and may add Build
                ' and Revision; a group the pattern lacks reads as an empty string, which selects
                ' a shorter Version constructor below.
                versionMatch = Regex.Match(lookupFile, m_VersionPattern)
                If versionMatch.Success Then
                    ' A group holding non-numeric or too-large text makes CInt throw; the empty
                    ' Catch skips that file and the scan goes on.
                    Try
                        ' Example: a path ending in tool_2.5.1.exe, with Major=2, Minor=5, Build=1
                        ' and no Revision, takes the three-part branch and gives 2.5.1.
                        If Not String.IsNullOrEmpty(versionMatch.Groups("Revision").Value) Then
                            foundVersion = New Version(CInt(versionMatch.Groups("Major").Value), _
                                                       CInt(versionMatch.Groups("Minor").Value), _
                                                       CInt(versionMatch.Groups("Build").Value), _
                                                       CInt(versionMatch.Groups("Revision").Value))
                        ElseIf Not String.IsNullOrEmpty(versionMatch.Groups("Build").Value) Then
                            foundVersion = New Version(CInt(versionMatch.Groups("Major").Value), _
                                           CInt(versionMatch.Groups("Minor").Value), _
                                           CInt(versionMatch.Groups("Build").Value))
                        Else
                            foundVersion = New Version(CInt(versionMatch.Groups("Major").Value), _
                                           CInt(versionMatch.Groups("Minor").Value))
                        End If

                        'update local update version if a higher version is found on disk.
                        If foundVersion > LocalVersion Then
                            LocalVersion = foundVersion
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next

            'check if the local version is equal or higher than the one in the index.
            Return LocalVersion >= ServerVersion
        End Function

        ''' <summary>
        ''' Returns a String that contains the file version of the installed file
        ''' </summary>
        Public Overrides Function GetVersionInfo() As String

            ' Called only for its side effect of raising LocalVersion from the files on disk; its
            ' result is not used.
            Me.IsUpToDate()
            ' Falls back to 0.0 when no local version is known.
            Return If(LocalVersion, New Version("0.0")).ToString()
        End Function

        Public Overrides Function GenerateInstallScript(ByVal fileDirectory As String) As String
            ' Uses the configured destination; subclasses can pass another folder, as XifUpdate
            ' does with its import folder.
            Return GenerateInstallScript(fileDirectory, m_DestinationFolder)
        End Function
        ''' <summary>
        ''' Tokens are expanded now, so the script carries paths resolved on the generating machine.
        ''' "md" on an existing folder only prints an error and the script carries on; "copy /B /Y"
        ''' copies the file byte for byte and overwrites without prompting.
        ''' </summary>
        Public Overridable Overloads Function GenerateInstallScript(ByVal fileDirectory As String, ByVal destinationFolder As String) As String
            Dim script As New StringBuilder()
            destinationFolder = ExpandVariables(destinationFolder)

            script.Append("echo INSTALLING ")
            script.Append(UpdateName.ToUpper())
            script.AppendLine("...")
            ' The destination passes through GetRelativePath with fileDirectory as the base, the
            ' same base used for the source file on the copy line.
            script.AppendLine("md """ & Braretix.Shared.Tools.FileSystem.GetRelativePath(destinationFolder, fileDirectory) & """")
            ' The target is a folder, so copy keeps the source file's name.
            script.AppendLine("copy /B /Y """ & Braretix.Shared.Tools.FileSystem.GetRelativePath(LocalFilePath, fileDirectory) & """  """ & _
                              Braretix.Shared.Tools.FileSystem.GetRelativePath(destinationFolder, fileDirectory) & """")
            script.AppendLine("echo COMPLETED")
            script.AppendLine("echo.")
            script.AppendLine("echo.")
            ' Ends this update's block with an empty line after the echoed separator lines.
            script.AppendLine()

            Return script.ToString()
        End Function

        ''' <summary>
        ''' Lists every file under the lookup folder recursively, as full paths; Nothing when the scan
        ''' fails, as when the folder is gone.
        ''' </summary>
        Protected Overridable Function GetLookupFolderFiles() As Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim searchFolder As String

            Try
                ' The lookup folder may hold tokens; GetFiles throws for a missing or empty path,
                ' and the Catch turns that into Nothing.
                searchFolder = ExpandVariables(m_LookupFolder)
                ' The field is overwritten on every call, so it holds only the latest scan and is
                ' not reused as a cache here.
                m_LookupFolderFiles = My.Computer.FileSystem.GetFiles(searchFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.*")
            Catch ex As Exception
                m_LookupFolderFiles = Nothing
            End Try

            Return m_LookupFolderFiles
        End Function


        ''' <summary>
        ''' A fresh instance filled through CopyTo carries over the base fields and the three
        ''' settings; the scanned file list is not copied.
        ''' </summary>
        Public Overrides Function Clone() As UpdateBase
            Dim obj As New VersionedFileUpdate()
            CopyTo(obj)
            Return obj
        End Function

        Protected Overrides Sub CopyTo(ByVal update As UpdateBase)
            MyBase.CopyTo(update)
            ' For a target of another type, TryCast gives Nothing, and only the base fields are
            ' copied.
            Dim fileUpdate As VersionedFileUpdate = TryCast(update, VersionedFileUpdate)

            If fileUpdate IsNot Nothing Then
                fileUpdate.LookupFolder = Me.LookupFolder
                fileUpdate.DestinationFolder = Me.DestinationFolder
                fileUpdate.VersionPattern = VersionPattern
            End If
        End Sub

        Public Overrides Sub WriteXml(ByVal writer As XmlWriter)
            ' Writes nothing when the definition is neither local nor active; otherwise it writes
            ' an Update element tagged VerFile, whose children come from WriteXmlTo.
            If Not Me.IsLocalUpdateDefinition And Not Active Then Exit Sub
            writer.WriteStartElement("Update")
            writer.WriteAttributeString("Type", "VerFile")
            WriteXmlTo(writer)
            writer.WriteEndElement()
        End Sub
        Protected Overrides Sub WriteXmlTo(ByVal writer As XmlWriter)
            ' Base elements come first, then the three settings under the same names the XmlNode
            ' constructor reads back.
            MyBase.WriteXmlTo(writer)
            XmlTools.WriteValueAsElement("VersionPattern", writer, VersionPattern)
            XmlTools.WriteValueAsElement("LookupFolder", writer, LookupFolder)
            XmlTools.WriteValueAsElement("DestinationFolder", writer, DestinationFolder)
        End Sub
        ''' <summary>
        ''' Resolves tokens by always taking the last open brace and the first closing brace after
        ''' it, so nested tokens resolve inner first. Example: in {vfilename:{pf32}\App|pattern},
        ''' {pf32} becomes the Program Files path, and the outer token then sees a real folder.
        ''' </summary>
        Public Shared Function DoExpandVariables(ByVal text As String) As String
            Dim patternStart As Integer
            Dim patternEnd As Integer
            Dim pattern As String
            Dim checkedPattern As String
            Dim checkedPath As String
            Dim replacedPattern As String

            ' Null or empty text is returned as is and leaves the recorded steps from the previous
            ' call in place.
            If String.IsNullOrEmpty(text) Then Return text
            ' Records the starting text; each successful replacement adds the new text on its own
            ' line. The field is shared by every instance and caller.
            m_PatternProcessingSteps = text
            ' checkedPath mirrors text but has unresolved tokens blanked out, so the search can
            ' move past them while text keeps them.
            checkedPath = text
            patternStart = checkedPath.LastIndexOf("{")
            If patternStart > -1 Then
                patternEnd = checkedPath.IndexOf("}", patternStart)
            End If

            ' Stops when no open brace is left, or when the last one has no closing brace after
            ' it; tokens before such a brace are then left as written.
            Do Until patternStart = -1 OrElse patternEnd = -1
                ' Both substrings use the same offsets: blanking swaps a token for spaces of equal
                ' length, and every replacement is applied to both strings, so positions in
                ' checkedPath stay valid for text.
                pattern = text.Substring(patternStart, patternEnd - patternStart + 1)
                checkedPattern = checkedPath.Substring(patternStart, patternEnd - patternStart + 1)

                replacedPattern = ReplaceVariables(pattern)

                ' VB evaluates (pattern = replacedPattern) = False, so this branch runs when
                ' ReplaceVariables changed the token; Replace swaps every occurrence of that
                ' token, not just this one.
                If pattern = replacedPattern = False Then
                    text = text.Replace(pattern, replacedPattern)
                    checkedPath = checkedPath.Replace(checkedPattern, replacedPattern)
                    m_PatternProcessingSteps &= System.Environment.NewLine & text
                Else
                    ' An unchanged token, such as an unknown name, is blanked only in checkedPath,
                    ' so LastIndexOf skips it next time while text keeps it; {foo}\x comes back as
                    ' {foo}\x.
                    checkedPath = checkedPath.Replace(checkedPattern, New System.Text.StringBuilder().Append(" "c, pattern.Length).ToString)
                End If

                patternStart = checkedPath.LastIndexOf("{")
                If patternStart > -1 Then
                    patternEnd = checkedPath.IndexOf("}", patternStart)
                End If
            Loop

            Return text
        End Function
        ''' <summary>
        ''' Receives one complete token, and the end-anchored regex captures its inner name. Simple
        ''' names are compared in lower case against the constants, while prefixed names are tested
        ''' with a case-insensitive StartsWith. The token is replaced, removed or left as is.
        ''' </summary>
        Private Shared Function ReplaceVariables(ByVal variablePath As String) As String
            Dim variableName As String
            Dim newValue As String
            Dim isPrefixedLookup As Boolean

            For Each variableMatch As Match In Regex.Matches(variablePath, "(?<FullName>{(?<VarName>.*?)}$)")
                variableName = variableMatch.Groups("VarName").Value
                newValue = String.Empty
                isPrefixedLookup = False

                Select Case variableName.ToLower()
                    Case VersionedFileUpdate.SystemDriveVariable
                        ' Example: with the system folder at C:\Windows\system32, GetPathRoot
                        ' gives C:\, and trimming yields C:, so {sd}\Data becomes C:\Data.
                        newValue = Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)).TrimEnd(Path.DirectorySeparatorChar)
                    Case VersionedFileUpdate.ProgramFile32Variable
                        ' On a 64-bit system, the 32-bit Program Files folder comes from the
                        ' ProgramFiles(x86) environment variable; otherwise the single Program
                        ' Files folder is used.
                        If Platform.Is64bitArchitecture() Then
                            newValue = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
                        Else
                            newValue = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                        End If
                    Case VersionedFileUpdate.ProgramFile64Variable
                        newValue = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                    Case VersionedFileUpdate.WindowsDirectoryVariable
                        newValue = Environment.GetEnvironmentVariable("windir")
                    Case VersionedFileUpdate.System32DirectoryVariable
                        newValue = Environment.GetFolderPath(Environment.SpecialFolder.System)
                        If Platform.Is64bitArchitecture() Then
                            'System variable is pointing to System32, while syswow64 contains x86 dlls.
                            newValue = Regex.Replace(newValue, "system32", "SysWOW64", RegexOptions.IgnoreCase)
                        End If
                    Case VersionedFileUpdate.System64DirectoryVariable
                        newValue = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    Case VersionedFileUpdate.TemporaryDirectoryVariable
                        ' GetTempPath ends with a separator; trimming it lets a template write
                        ' {tmp}\name without a doubled separator.
                        newValue = Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
                    ' A name that matches no simple or prefixed form leaves newValue empty and the
                    ' flag False, so the token stays and the caller blanks it.
                    Case Else
                        If variableName.StartsWith(Registry32PathVariable, StringComparison.InvariantCultureIgnoreCase) OrElse
                            variableName.StartsWith(Registry64PathVariable, StringComparison.InvariantCultureIgnoreCase) OrElse
                            variableName.StartsWith(Registry32UninstallPathVariable, StringComparison.InvariantCultureIgnoreCase) OrElse
                            variableName.StartsWith(Registry64UninstallPathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                            newValue = GetRegistryValue(variableName)
                            ' isPrefixedLookup is set for every prefixed lookup, so an empty
                            ' result removes the whole token, while an empty simple variable
                            ' leaves the token in place.
                            isPrefixedLookup = True
                        ElseIf variableName.StartsWith(FileNamePathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                            newValue = GetFileNameValue(variableName)
                            isPrefixedLookup = True
                        ElseIf variableName.StartsWith(FileVersionPathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                            newValue = GetFileVersionValue(variableName)
                            isPrefixedLookup = True
                        ElseIf variableName.StartsWith(JarPathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                            newValue = GetJarVersionValue(variableName)
                            isPrefixedLookup = True
                        End If
                End Select

                If Not String.IsNullOrEmpty(newValue) Then
                    variablePath = variablePath.Replace(variableMatch.Groups("FullName").Value, newValue)
                ElseIf isPrefixedLookup Then
                    variablePath = variablePath.Replace(variableMatch.Groups("FullName").Value, String.Empty)
                End If
            Next

            Return variablePath
        End Function
        ''' <summary>
        ''' Expects a prefix, a key path, a bar, a value name and an optional bar plus default, for
        ''' example reg64:HKEY_LOCAL_MACHINE\SOFTWARE\Foo|InstallDir|C:\Foo. Without any bar it
        ''' returns Nothing, and the caller then removes the token.
        ''' </summary>
        Private Shared Function GetRegistryValue(ByVal path As String) As String
            Dim regValue As String = Nothing
            Dim regData As String()

            If path.Contains("|") Then
                regData = Nothing
                If path.StartsWith(VersionedFileUpdate.Registry32PathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                    ' After the prefix, the split yields the key path, the value name and an
                    ' optional default; a default that itself contains a bar keeps only the text
                    ' before it.
                    regData = path.Substring(VersionedFileUpdate.Registry32PathVariable.Length).Split("|"c)
                    If Platform.Is64bitArchitecture() Then
                        'On 64bit machines HKEY_CURRENT_USER\Software and HKEY_LOCAL_MACHINE\SOFTWARE are mapped under Wow6432Node.
                        'Replace the path appropriately.
                        regData(0) = Regex.Replace(regData(0), "HKEY_CURRENT_USER\\Software", "HKEY_CURRENT_USER\Software\Wow6432Node", RegexOptions.IgnoreCase)
                        ' Example on a 64-bit system: reg32:HKEY_LOCAL_MACHINE\SOFTWARE\Foo reads
                        ' HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Foo, while reg64 uses the path
                        ' as written.
                        regData(0) = Regex.Replace(regData(0), "HKEY_LOCAL_MACHINE\\SOFTWARE", "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node", RegexOptions.IgnoreCase)
                    End If
                ElseIf path.StartsWith(VersionedFileUpdate.Registry64PathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                    regData = path.Substring(VersionedFileUpdate.Registry64PathVariable.Length).Split("|"c)
                ElseIf path.StartsWith(VersionedFileUpdate.Registry32UninstallPathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                    regData = path.Substring(VersionedFileUpdate.Registry32UninstallPathVariable.Length).Split("|"c)
                    ' The uninstall forms take a key name under the Uninstall key, with any
                    ' leading backslash dropped so it is not doubled;
                    ' reg64uninst:\MyApp|DisplayVersion reads ...\Uninstall\MyApp.
                    regData(0) = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & regData(0).TrimStart("\"c)
                    If Platform.Is64bitArchitecture() Then
                        'On 64bits machines HKEY_LOCAL_MACHINE\SOFTWARE is mapped under Wow6432Node.
                        'Replace the path appropriately.
                        regData(0) = Regex.Replace(regData(0), "HKEY_LOCAL_MACHINE\\SOFTWARE", "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node", RegexOptions.IgnoreCase)
                    End If
                ElseIf path.StartsWith(VersionedFileUpdate.Registry64UninstallPathVariable, StringComparison.InvariantCultureIgnoreCase) Then
                    regData = path.Substring(VersionedFileUpdate.Registry64UninstallPathVariable.Length).Split("|"c)
                    regData(0) = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & regData(0).TrimStart("\"c)
                End If

                Try
                    ' Registry.GetValue returns Nothing for a missing key or value, and CStr keeps
                    ' it Nothing; errors such as a malformed root or a value that cannot convert
                    ' to String are swallowed, so the result is also Nothing.
                    regValue = CStr(My.Computer.Registry.GetValue(regData(0), regData(1), Nothing))
                Catch ex As Exception
                End Try

                'no luck with the regData(1) entry, use the default value given after it.
                If regValue Is Nothing AndAlso regData Is Nothing = False AndAlso regData.Length > 2 Then
                    ' The default applies only when nothing was read; an existing but empty value
                    ' stays empty, and ReplaceVariables then removes the token.
                    regValue = regData(2)
                End If
            End If
            Return regValue
        End Function
        ''' <summary>
        ''' Takes the form vfilename:folder|regex. It scans every file under the folder recursively
        ''' and returns, as text, the highest version parsed from matching full paths, or Nothing
        ''' when the folder is missing or nothing matches.
        ''' </summary>
        Private Shared Function GetFileNameValue(ByVal aPath As String) As String
            Dim highestVersionText As String = Nothing
            Dim vData As String()
            Dim fFilesCol As ObjectModel.ReadOnlyCollection(Of String)
            Dim highestVersion As Version
            Dim foundVersion As Version
            Dim fVersionMatch As Match

            If aPath.Contains("|") Then
                vData = aPath.Substring(VersionedFileUpdate.FileNamePathVariable.Length).Split("|"c)

                If Not Directory.Exists(vData(0)) Then
                    Return highestVersionText
                End If

                ' Any exception, including a CInt failure on one file, ends the whole scan, but
                ' the highest version found so far is kept.
                Try
                    fFilesCol = My.Computer.FileSystem.GetFiles(vData(0), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    ' Starting at 0.0 means a match that parses to 0.0 never counts and yields
                    ' Nothing. Example: tool_1.2.3.zip and tool_1.10.zip give 1.2.3 and then 1.10,
                    ' and since Version compares Minor 10 above 2 as numbers, the result is 1.10.
                    highestVersion = New Version()
                    For Each fFile As String In fFilesCol
                        'check if the lookup folder contains a file matching the version pattern.
                        fVersionMatch = Regex.Match(fFile, vData(1))
                        If fVersionMatch.Success Then
                            'Parse the version number depending on the pattern used.
                            If Not String.IsNullOrEmpty(fVersionMatch.Groups("Revision").Value) Then
                                foundVersion = New Version(CInt(fVersionMatch.Groups("Major").Value), _
                                                        CInt(fVersionMatch.Groups("Minor").Value), _
                                                        CInt(fVersionMatch.Groups("Build").Value), _
                                                        CInt(fVersionMatch.Groups("Revision").Value))
                            ElseIf Not String.IsNullOrEmpty(fVersionMatch.Groups("Build").Value) Then
                                foundVersion = New Version(CInt(fVersionMatch.Groups("Major").Value), _
                                               CInt(fVersionMatch.Groups("Minor").Value), _
                                               CInt(fVersionMatch.Groups("Build").Value))
                            Else
                                foundVersion = New Version(CInt(fVersionMatch.Groups("Major").Value), _
                                               CInt(fVersionMatch.Groups("Minor").Value))
                            End If

                            'update local update version if a higher version is found on disk.
                            If foundVersion > highestVersion Then
                                highestVersion = foundVersion
                                highestVersionText = highestVersion.ToString()
                            End If

                        End If
                    Next
                Catch ex As Exception
                End Try

            End If

            Return highestVersionText

        End Function
        Private Shared Function GetFileVersionValue(ByVal path As String) As String
            Dim fileVersion As String = Nothing
            Dim filePath As String

            ' Everything after the vfileprop: prefix is the file path; a missing file gives
            ' Nothing, and an existing one gives whatever FileVersion reports, which may itself be
            ' Nothing.
            filePath = path.Substring(VersionedFileUpdate.FileVersionPathVariable.Length)
            If File.Exists(filePath) Then
                fileVersion = FileVersionInfo.GetVersionInfo(filePath).FileVersion
            End If

            Return fileVersion
        End Function

        ''' <summary>
        ''' Takes the form jar:path. It reads the zip entries forward until one is named
        ''' meta-inf/module.xml in any letter case, then returns the vendorVersion attribute of its
        ''' root module element.
        ''' </summary>
        Private Shared Function GetJarVersionValue(ByVal path As String) As String
            Dim fileVersion As String = Nothing
            Dim filePath As String

            filePath = path.Substring(VersionedFileUpdate.JarPathVariable.Length)
            If File.Exists(filePath) Then
                Using zipStream As New ZipInputStream(File.OpenRead(filePath))
                    Dim tZipEntry As ZipEntry

                    tZipEntry = zipStream.GetNextEntry
                    While Not tZipEntry Is Nothing AndAlso Not String.Equals(tZipEntry.Name, "meta-inf/module.xml", StringComparison.InvariantCultureIgnoreCase)
                        tZipEntry = zipStream.GetNextEntry
                    End While

                    If Not tZipEntry Is Nothing AndAlso tZipEntry.IsFile Then
                        Try
                            Dim doc As XmlDocument
                            doc = New XmlDocument
                            ' With no resolver, loading the entry does not fetch external DTDs or
                            ' entities.
                            doc.XmlResolver = Nothing
                            ' The zip stream is positioned at the found entry's data, so Load
                            ' reads only that entry.
                            doc.Load(zipStream)
                            ' A missing module element or vendorVersion attribute raises a
                            ' NullReferenceException, which the Catch absorbs, leaving Nothing.
                            fileVersion = doc.SelectSingleNode("module").Attributes("vendorVersion").Value
                        Catch ex As Exception
                            'silently do nothing
                        End Try
                    End If
                    zipStream.Close()
                End Using
            End If

            Return fileVersion
        End Function


#Region "Pattern matching routines"

        ''' <summary>
        ''' Simple token names are compared against the lower-cased name, so these constants must
        ''' stay lower case.
        ''' </summary>
        Public Const SystemDriveVariable As String = "sd"
        Public Const ProgramFile32Variable As String = "pf32"
        Public Const ProgramFile64Variable As String = "pf64"
        Public Const WindowsDirectoryVariable As String = "win"
        Public Const System32DirectoryVariable As String = "sys32"
        Public Const System64DirectoryVariable As String = "sys64"
        Public Const TemporaryDirectoryVariable As String = "tmp"
        ''' <summary>
        ''' Prefixes for lookups that carry arguments after the colon; they are matched
        ''' case-insensitively at the start of the token.
        ''' </summary>
        Public Const Registry32PathVariable As String = "reg32:"
        Public Const Registry64PathVariable As String = "reg64:"
        Public Const Registry32UninstallPathVariable As String = "reg32uninst:"
        Public Const Registry64UninstallPathVariable As String = "reg64uninst:"

        Public Const JarPathVariable As String = "jar:"

        Public Const FileNamePathVariable As String = "vfilename:"
        Public Const FileVersionPathVariable As String = "vfileprop:"
        ''' <summary>
        ''' Text of each stage of the latest non-empty DoExpandVariables call; since it is shared,
        ''' concurrent calls overwrite each other's trace.
        ''' </summary>
        Private Shared m_PatternProcessingSteps As String = String.Empty

#End Region
#End Region
        ''' <summary>
        ''' A regex with the named groups Major, Minor and optionally Build and Revision, matched
        ''' against full paths under the lookup folder.
        ''' </summary>
        Private m_VersionPattern As String
        ''' <summary>
        ''' The folder scanned for installed copies; it may contain tokens.
        ''' </summary>
        Private m_LookupFolder As String
        ''' <summary>
        ''' The target folder for Install and GenerateInstallScript; it may contain tokens.
        ''' </summary>
        Private m_DestinationFolder As String

        Public Property VersionPattern As String
            Get
                Return m_VersionPattern
            End Get
            Set(ByVal value As String)
                m_VersionPattern = value
            End Set
        End Property
        Public Property LookupFolder As String
            Get
                Return m_LookupFolder
            End Get
            Set(ByVal value As String)
                m_LookupFolder = value
            End Set
        End Property
        Public Property DestinationFolder As String
            Get
                Return m_DestinationFolder
            End Get
            Set(ByVal value As String)
                m_DestinationFolder = value
            End Set
        End Property
        ''' <summary>
        ''' The result of the latest GetLookupFolderFiles call, replaced on every call.
        ''' </summary>
        Private m_LookupFolderFiles As ObjectModel.ReadOnlyCollection(Of String)


#Region " Accessors depending from Methods "

        Public Shared ReadOnly Property PatternProcessingSteps
            Get
                Return m_PatternProcessingSteps
            End Get
        End Property

#End Region

#Region " Constructors & Destructors "

        ''' <summary>
        ''' Used by Clone, which fills in the settings afterwards through CopyTo.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal node As XmlNode)
            ' The base constructor parses its own fields first; the three element names read next
            ' match those WriteXmlTo writes.
            MyBase.New(node)
            LookupFolder = XmlTools.GetElementValue("LookupFolder", node)
            DestinationFolder = XmlTools.GetElementValue("DestinationFolder", node)
            VersionPattern = XmlTools.GetElementValue("VersionPattern", node)
        End Sub

#End Region
    End Class
End Namespace
