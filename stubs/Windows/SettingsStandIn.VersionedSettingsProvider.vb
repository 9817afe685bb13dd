' Stand-in for System.Configuration.LocalFileSettingsProvider, whose Upgrade and GetPreviousVersion
' (IApplicationSettingsProvider) Mono lacks. It keeps the user-scoped values of each version of the
' program in a small XML file of its own, <local application data>/<Company>/<Product>/<version>/user.config,
' taking company, product and version from the assembly of the settings class.

Namespace SettingsStandIn

    ''' <summary>
    ''' A settings provider that keeps the values of each version of the program apart, so that a new
    ''' version can take over the values of the version before it.
    ''' </summary>
    Public Class VersionedSettingsProvider
        Inherits Configuration.SettingsProvider
        Implements Configuration.IApplicationSettingsProvider

        Private Const FileName As String = "user.config"

        ''' <summary>
        ''' Set once a settings file could not be read and the error was thrown; after that the
        ''' defaults are used so that the program goes on.
        ''' </summary>
        Private m_ReadFailed As Boolean

        Public Overrides Property ApplicationName As String = Application.ProductName

        ''' <summary>
        ''' ApplicationSettingsBase initializes the provider with no name.
        ''' </summary>
        Public Overrides Sub Initialize(name As String, config As Specialized.NameValueCollection)
            MyBase.Initialize(If(name, NameOf(VersionedSettingsProvider)), config)
        End Sub

        ''' <summary>
        ''' The stored values of the running version, the defaults where none is stored. A file that
        ''' can't be read throws ConfigurationErrorsException the first time only.
        ''' </summary>
        Public Overrides Function GetPropertyValues(context As Configuration.SettingsContext, collection As Configuration.SettingsPropertyCollection) As Configuration.SettingsPropertyValueCollection
            Dim stored As Dictionary(Of String, String)
            Try
                stored = ReadFile(GetFile(context))
            Catch ex As Exception When Not Me.m_ReadFailed
                Me.m_ReadFailed = True
                Throw New Configuration.ConfigurationErrorsException(ex.Message, ex)
            Catch
                stored = New Dictionary(Of String, String)
            End Try

            Dim values As New Configuration.SettingsPropertyValueCollection
            For Each [property] As Configuration.SettingsProperty In collection
                Dim text As String = Nothing
                values.Add(New Configuration.SettingsPropertyValue([property]) With {
                    .SerializedValue = If(stored.TryGetValue([property].Name, text), text, [property].DefaultValue)})
            Next
            Return values
        End Function

        ''' <summary>
        ''' Writes the values to the file of the running version.
        ''' </summary>
        Public Overrides Sub SetPropertyValues(context As Configuration.SettingsContext, collection As Configuration.SettingsPropertyValueCollection)
            Dim fileName As String = GetFile(context)
            Directory.CreateDirectory(Path.GetDirectoryName(fileName))
            Dim settings = <settings><%= From value In collection.Cast(Of Configuration.SettingsPropertyValue)()
                                         Select <setting name=<%= value.Name %>><%= value.SerializedValue %></setting> %></settings>
            settings.Save(fileName)
        End Sub

        ''' <summary>
        ''' The value stored by the highest earlier version that has a settings file; Nothing when none.
        ''' </summary>
        Public Function GetPreviousVersion(context As Configuration.SettingsContext, [property] As Configuration.SettingsProperty) As Configuration.SettingsPropertyValue Implements Configuration.IApplicationSettingsProvider.GetPreviousVersion
            Dim previousFile As String = GetPreviousFile(context)
            Dim text As String = Nothing
            If previousFile Is Nothing OrElse Not ReadFile(previousFile).TryGetValue([property].Name, text) Then Return Nothing
            Return New Configuration.SettingsPropertyValue([property]) With {.SerializedValue = text}
        End Function

        ''' <summary>
        ''' Copies the values of the highest earlier version into the running one.
        ''' </summary>
        Public Sub Upgrade(context As Configuration.SettingsContext, properties As Configuration.SettingsPropertyCollection) Implements Configuration.IApplicationSettingsProvider.Upgrade
            Dim previousFile As String = GetPreviousFile(context)
            If previousFile Is Nothing Then Return
            Dim fileName As String = GetFile(context)
            Directory.CreateDirectory(Path.GetDirectoryName(fileName))
            File.Copy(previousFile, fileName, True)
        End Sub

        ''' <summary>
        ''' Drops the stored values of the running version, so that the defaults apply.
        ''' </summary>
        Public Sub Reset(context As Configuration.SettingsContext) Implements Configuration.IApplicationSettingsProvider.Reset
            If File.Exists(GetFile(context)) Then File.Delete(GetFile(context))
        End Sub

        Private Shared Function ReadFile(fileName As String) As Dictionary(Of String, String)
            If Not File.Exists(fileName) Then Return New Dictionary(Of String, String)
            Return Xml.Linq.XElement.Load(fileName).<setting>.ToDictionary(Function(s) s.@name, Function(s) s.Value)
        End Function

        Private Shared Function GetSettingsAssembly(context As Configuration.SettingsContext) As Assembly
            Return DirectCast(context("SettingsClassType"), Type).Assembly
        End Function

        ''' <summary>
        ''' The folder that holds one folder per version.
        ''' </summary>
        Private Shared Function GetProductFolder(context As Configuration.SettingsContext) As String
            Dim settingsAssembly As Assembly = GetSettingsAssembly(context)
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                settingsAssembly.GetCustomAttribute(Of AssemblyCompanyAttribute)().Company,
                                settingsAssembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product)
        End Function

        Private Shared Function GetFile(context As Configuration.SettingsContext) As String
            Return Path.Combine(GetProductFolder(context), GetSettingsAssembly(context).GetName().Version.ToString(), FileName)
        End Function

        Private Shared Function GetPreviousFile(context As Configuration.SettingsContext) As String
            Dim productFolder As New DirectoryInfo(GetProductFolder(context))
            If Not productFolder.Exists Then Return Nothing
            Dim current As Version = GetSettingsAssembly(context).GetName().Version
            Return (From folder In productFolder.GetDirectories()
                    Where Version.TryParse(folder.Name, Nothing) AndAlso Version.Parse(folder.Name) < current
                    Let config = Path.Combine(folder.FullName, FileName)
                    Where File.Exists(config)
                    Order By Version.Parse(folder.Name) Descending
                    Select config).FirstOrDefault()
        End Function

    End Class

End Namespace
