' Describes an update that is applied by running a setup executable with command-line arguments.
' Whether it counts as installed and up to date is decided from a version read out of the
' registry. GetRegistryVersion is the core of that check: IsInstalled, IsUpToDate and
' GetVersionInfo all build on it. The same fields travel through the XML node constructor,
' WriteXmlTo and CopyTo, so a new field has to be added to all three to survive a load, save or
' clone. The rest of the class runs the executable, either synchronously, asynchronously or after
' a delay, and builds a batch-style install script.
Imports System.Text
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Updates
    Public Class SetupUpdate
        Inherits Updates.VersionedUpdate

#Region "Declarations"
        Private m_CallArguments As String
        Private m_IsSmartInstaller As Boolean
        ''' <summary>
        ''' May hold several keys separated by semicolons; they are tried in order, unless
        ''' RegistryValueName uses the /regex= form.
        ''' </summary>
        Private m_RegistryKeyName As String
        ''' <summary>
        ''' Either a plain value name, or "/regex=Name:Pattern" to read Name and pull the version
        ''' out with Pattern.
        ''' </summary>
        Private m_RegistryValueName As String
        Private m_LocalISMPath As String
        Private m_Is64Bit As Boolean
#End Region

#Region "Properties"

        Public Property RegistryKeyName() As String
            Get
                Return Me.m_RegistryKeyName
            End Get
            Set(ByVal value As String)
                Me.m_RegistryKeyName = value
            End Set
        End Property

        Public Property RegistryValueName() As String
            Get
                Return Me.m_RegistryValueName
            End Get
            Set(ByVal value As String)
                Me.m_RegistryValueName = value
            End Set
        End Property

        Public Property CallArguments() As String
            Get
                Return Me.m_CallArguments
            End Get
            Set(ByVal value As String)
                Me.m_CallArguments = value
            End Set
        End Property

        ''' <summary>
        ''' Compared against the upper-cased RegistryKeyName, so the key may contain it in any
        ''' letter case.
        ''' </summary>
        Private Const m_DCUpdateCenterApplicationGUID As String = "35113B8B-EF05-4C70-B968-B6CD95CC7F66"

        ''' <summary>
        ''' Also True when RegistryKeyName holds the update center's application GUID; an unset key
        ''' doesn't.
        ''' </summary>
        Public Property IsSmartInstaller() As Boolean
            Get
                'Temporary - as Update Center Auto Update cannot be installed via DCAI, this workaround is used to identify the Auto Update Setup. SI will launch the full installer in normal mode instead of /CM cmd.
                Return m_IsSmartInstaller OrElse If(Me.RegistryKeyName, String.Empty).ToUpper().Contains(m_DCUpdateCenterApplicationGUID)
            End Get
            Set(ByVal value As Boolean)
                ' Only the stored flag is set; the GUID rule in the getter still applies on read.
                Me.m_IsSmartInstaller = value
            End Set
        End Property

        Public Property LocalISMPath() As String
            Get
                Return Me.m_LocalISMPath
            End Get
            Set(ByVal value As String)
                Me.m_LocalISMPath = value
            End Set
        End Property

        Public Property Is64Bit() As Boolean
            Get
                Return Me.m_Is64Bit
            End Get
            Set(ByVal value As Boolean)
                Me.m_Is64Bit = value
            End Set
        End Property

#End Region 'Properties

#Region "Methods"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The element names read here must match the ones WriteXmlTo writes. The two flags fall
        ''' back to False when their elements are absent.
        ''' </summary>
        Friend Sub New(node As XmlNode)
            MyBase.New(node)
            Me.RegistryKeyName = Braretix.Shared.Xml.XmlTools.GetElementValue("RegistryKeyName", node)
            Me.RegistryValueName = Braretix.Shared.Xml.XmlTools.GetElementValue("RegistryValueName", node)
            Me.LocalISMPath = Braretix.Shared.Xml.XmlTools.GetElementValue("LocalISMPath", node)
            Me.CallArguments = Braretix.Shared.Xml.XmlTools.GetElementValue("CallArguments", node)
            Me.IsSmartInstaller = Braretix.Shared.Xml.XmlTools.GetElementValue("IsSmartInstaller", node, False)
            Me.Is64Bit = Braretix.Shared.Xml.XmlTools.GetElementValue("Is64Bit", node, False)
        End Sub

        Public Overrides Function Install() As Boolean
            Dim p As Process = Nothing
            Try
                ' Blocks the caller until the setup exits. True is returned whatever the exit
                ' code; only a failure to start or wait reaches the caller, as an exception.
                p = System.Diagnostics.Process.Start(Me.LocalFilePath, m_CallArguments)
                p.WaitForExit()
            Catch ex As Exception
                Throw ex
            Finally
                If p IsNot Nothing Then p.Dispose()
            End Try
            Return True
        End Function
        'This method will launch updatecenter in 3 seconds after DCAI start
        Public Function SelfInstall() As Boolean
            ' The thread sleeps for 3000 ms and then starts the setup without waiting for it, so
            ' SelfInstall returns True at once. A new Thread is foreground by default, so it keeps
            ' the process alive until the launch has happened.
            Dim starter As New System.Threading.Thread(Sub()
                                                           System.Threading.Thread.Sleep(3000)
                                                           System.Diagnostics.Process.Start(Me.LocalFilePath, m_CallArguments)?.Dispose()
                                                       End Sub)
            starter.Start()
            Return True
        End Function

        Public Overrides Function Delete() As Boolean
            Dim result As Boolean = False
            ' If the main file's delete throws, the readme is not attempted. Only IOException
            ' turns into False; other exceptions, such as UnauthorizedAccessException, propagate.
            Try
                System.IO.File.Delete(Me.LocalFilePath)
                If Not String.IsNullOrEmpty(Me.LocalReadmePath) Then
                    System.IO.File.Delete(Me.LocalReadmePath)
                End If
                result = True
            Catch ex As System.IO.IOException
            End Try
            Return result
        End Function

        Public Overrides Function IsInstalled() As Boolean
            If Me.VersionIsNotAvailable Then Return False

            Dim result As Boolean = False
            ' With no key configured there is nothing to read, so the update is treated as not
            ' installed. Any registry or parsing exception also gives False.
            If m_RegistryKeyName = String.Empty Then Return result
            Try
                result = Me.GetRegistryVersion() IsNot Nothing
            Catch ex As Exception

            End Try
            Return result
        End Function

        Public Overrides Function IsUpToDate() As Boolean
            If Not Me.IsInstalled() Or Me.ServerVersion Is Nothing Then
                Return False 'we don't want to update packages that have not been installed before
            Else
                ' The version is read again from the registry rather than reused from IsInstalled,
                ' so LocalVersion reflects the current registry state.
                Me.LocalVersion = Me.GetRegistryVersion
                'this can happen if we delete the version number from the registry for a program
                'since we need a valid version to check update, we assign 0.0 to LocalVersion in this case
                If Me.LocalVersion Is Nothing Then Me.LocalVersion = New Version("0.0")
                ' Version compares unset components as -1, so "2.1" is lower than "2.1.0": a local
                ' 2.1 against a server 2.1.0 reports not up to date.
                Return Me.LocalVersion >= Me.ServerVersion
            End If
        End Function

        Public Overrides Function GetVersionInfo() As String
            ' Gives "0.0" when no parsable version is found.
            Return If(Me.GetRegistryVersion(), New Version("0.0")).ToString()
        End Function

        Private Function GetRegistryVersion() As Version
            Dim strVersion As String = String.Empty
            ' The name is either a quoted string, which may contain colons, or runs up to the
            ' first colon; everything after that colon is the pattern. Example:
            ' "/regex=DisplayName:(?<Major>\d+)\.(?<Minor>\d+)" reads DisplayName.
            Dim m As Match = Regex.Match(Me.m_RegistryValueName, "/regex=(?<ValueName>(""[^""]*"")|([^:]*)):(?<Regex>.*)", RegexOptions.IgnoreCase)
            If m.Success Then 'we have a regex
                ' In regex mode the key name is used whole, not split on semicolons. A missing key
                ' makes GetValue return Nothing, which becomes an empty string, so the match
                ' simply fails.
                Dim matches As Match = Regex.Match(If(My.Computer.Registry.GetValue(Me.m_RegistryKeyName, m.Groups("ValueName").Value.Trim(New Char() {""""c}), String.Empty), String.Empty), m.Groups("Regex").Value, RegexOptions.IgnoreCase)
                ' A Version group wins. Otherwise Major and Minor are joined, and Build and
                ' Revision are appended only in that order. Example: DisplayName "Tool 5.2" with
                ' the pattern above gives "5.2".
                Select Case True
                    Case matches.Groups("Version").Success
                        strVersion = matches.Groups("Version").Value
                    Case matches.Groups("Major").Success AndAlso matches.Groups("Minor").Success
                        strVersion = matches.Groups("Major").Value & "." & matches.Groups("Minor").Value
                        If matches.Groups("Build").Success Then
                            strVersion &= "." & matches.Groups("Build").Value
                            If matches.Groups("Revision").Success Then _
                            strVersion &= "." & matches.Groups("Revision").Value
                        End If
                End Select
            Else
                For Each keyName In Me.m_RegistryKeyName.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    ' GetValue returns the empty default when the value is missing.
                    strVersion = CStr(My.Computer.Registry.GetValue(keyName, Me.m_RegistryValueName, String.Empty))

                    If String.IsNullOrEmpty(strVersion) Then
                        ' Retry in the 64-bit registry view. The hive prefix is stripped because
                        ' OpenSubKey takes a path relative to HKLM; a path under another hive is
                        ' left unchanged there, typically fails to open, and the null-conditional
                        ' calls then leave strVersion as Nothing.
                        Using hklmKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64),
                              subKey = hklmKey?.OpenSubKey(keyName.Replace("HKEY_LOCAL_MACHINE\", ""))
                            strVersion = CStr(subKey?.GetValue(Me.m_RegistryValueName, String.Empty))
                        End Using
                    End If

                    ' The first key that yields a non-empty string wins, even if that string later
                    ' fails to parse.
                    If Not String.IsNullOrEmpty(strVersion) Then Exit For
                Next
            End If
            If String.IsNullOrEmpty(strVersion) Then
                Return Nothing
            Else
                Try
                    ' Version needs at least major.minor, so a single number such as "5" throws
                    ' and is reported as Nothing.
                    Return New Version(strVersion)
                Catch
                    Return Nothing
                End Try
            End If
        End Function

        ''' <summary>
        ''' Generates the client side installation script for setup-type updates.
        ''' </summary>
        ''' <param name="fileDirectory">The local update file directory.</param>
        ''' <returns>The script for installing EXE updates.</returns>
        Public Overrides Function GenerateInstallScript(fileDirectory As String) As String
            Dim scriptBuilder As New StringBuilder()
            ' Tests the stored field only, not the GUID rule in IsSmartInstaller, and returns an
            ' empty script for smart installers. Otherwise it emits an echo banner, the quoted
            ' relative path to the setup plus CallArguments, and a reboot notice.
            If Not m_IsSmartInstaller Then
                scriptBuilder.Append("echo INSTALLING ")
                scriptBuilder.Append(Me.UpdateName.ToUpper)
                scriptBuilder.AppendLine("...")

                'Get the relative file path
                scriptBuilder.Append(""""c & Braretix.Shared.Tools.FileSystem.GetRelativePath(Me.LocalFilePath, fileDirectory) & """"c)
                scriptBuilder.Append(" ")
                scriptBuilder.AppendLine(Me.CallArguments)
                scriptBuilder.AppendLine("echo COMPLETED")
                scriptBuilder.AppendLine("echo.")
                scriptBuilder.AppendLine("echo ** PLEASE REBOOT YOUR COMPUTER BEFORE USING YOUR NEW SOFTWARE **")
                scriptBuilder.AppendLine("echo.")
                scriptBuilder.AppendLine("echo.")
                scriptBuilder.AppendLine()
            End If
            Return scriptBuilder.ToString()
        End Function

        Public Overrides Sub WriteXml(writer As XmlWriter)

            ' Inactive server-side definitions are left out of the output entirely.
            If Not IsLocalUpdateDefinition And Not Me.Active Then Exit Sub

            writer.WriteStartElement("Update") 'start update node
            writer.WriteAttributeString("Type", "Setup")

            Me.WriteXmlTo(writer)

            writer.WriteEndElement() 'end update node

        End Sub

        ''' <summary>
        ''' Base fields are written first. IsSmartInstaller is written through the property, so a
        ''' key holding the GUID saves as True even when the field is False.
        ''' </summary>
        Protected Overrides Sub WriteXmlTo(writer As XmlWriter)
            MyBase.WriteXmlTo(writer)

            Braretix.Shared.Xml.XmlTools.WriteValueAsElement("RegistryKeyName", writer, Me.RegistryKeyName)
            Braretix.Shared.Xml.XmlTools.WriteValueAsElement("RegistryValueName", writer, Me.RegistryValueName)
            Braretix.Shared.Xml.XmlTools.WriteValueAsElement("CallArguments", writer, Me.CallArguments)
            Braretix.Shared.Xml.XmlTools.WriteValueAsElement("IsSmartInstaller", writer, Me.IsSmartInstaller)
            Braretix.Shared.Xml.XmlTools.WriteValueAsElement("Is64Bit", writer, Me.Is64Bit)
            ' The local ISM path is saved only for local definitions.
            If Me.IsLocalUpdateDefinition Then
                Braretix.Shared.Xml.XmlTools.WriteValueAsElement("LocalISMPath", writer, Me.LocalISMPath)
            End If

        End Sub
        Public Overrides Function Clone() As Updates.UpdateBase
            Dim u As New SetupUpdate()
            Me.CopyTo(u)
            Return u
        End Function

        ''' <summary>
        ''' The raw field is copied, not the property, so a clone keeps the GUID-derived behaviour
        ''' without storing it as an explicit flag.
        ''' </summary>
        Protected Overrides Sub CopyTo(ByVal update As Updates.UpdateBase)
            MyBase.CopyTo(update)
            Dim u = TryCast(update, SetupUpdate)
            If u IsNot Nothing Then
                u.RegistryKeyName = Me.RegistryKeyName
                u.RegistryValueName = Me.RegistryValueName
                u.LocalISMPath = Me.LocalISMPath
                u.CallArguments = Me.CallArguments
                u.IsSmartInstaller = Me.m_IsSmartInstaller
                u.Is64Bit = Me.Is64Bit
            End If
        End Sub

        Public Async Function InstallAsync(cancellationToken As System.Threading.CancellationToken) As Task(Of Boolean)
            Dim result = False
            Dim p As Process = Nothing

            Try
                p = System.Diagnostics.Process.Start(Me.LocalFilePath, m_CallArguments)
                ' When the token is cancelled, the await throws and the exception propagates after
                ' Finally disposes the handle. Nothing in this method stops the running setup.
                Await p.WaitForExitAsync(cancellationToken)
                ' Success needs a non-cancelled token and exit code 0; any other exit code gives
                ' False.
                result = Not cancellationToken.IsCancellationRequested AndAlso p.ExitCode = 0
            Finally
                If p IsNot Nothing Then p.Dispose()
            End Try
            Return result
        End Function
#End Region 'Methods
    End Class

End Namespace
