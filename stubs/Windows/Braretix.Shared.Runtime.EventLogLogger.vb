' Stand-in for Braretix.Shared.Runtime.EventLogLogger and ApplicationInformation, the maker's
' helper library, which can't be had here. There is no Windows event log on this system, so the
' logger writes each entry to standard error instead.

Namespace Braretix.Shared.Runtime

    ''' <summary>
    ''' Writes each logged error, with its exception's detail, to standard error.
    ''' </summary>
    Public Class EventLogLogger
        Implements ILogger

        Public Sub Log(message As String, ex As Exception) Implements ILogger.Log
            Dim entry As String = String.Format("{0:u} {1}: {2}", DateTime.Now, ApplicationInformation.ApplicationName, message)
            If ex IsNot Nothing Then entry &= Environment.NewLine & ex.ToString()
            Console.Error.WriteLine(entry)
        End Sub

    End Class

    ''' <summary>
    ''' Names of the running program, read from the attributes of its entry assembly.
    ''' </summary>
    Public NotInheritable Class ApplicationInformation

        ''' <summary>
        ''' The AssemblyCompany of the entry assembly ("" when it has none).
        ''' </summary>
        Public Shared ReadOnly Property CompanyName As String
            Get
                Dim entry As Assembly = Assembly.GetEntryAssembly()
                If entry Is Nothing Then Return ""
                Dim company = entry.GetCustomAttribute(Of AssemblyCompanyAttribute)()
                Return If(company Is Nothing, "", company.Company)
            End Get
        End Property

        ''' <summary>
        ''' The AssemblyProduct of the entry assembly, else its AssemblyTitle, else its name.
        ''' </summary>
        Public Shared ReadOnly Property ApplicationName As String
            Get
                Dim entry As Assembly = Assembly.GetEntryAssembly()
                If entry Is Nothing Then Return ""
                Dim product = entry.GetCustomAttribute(Of AssemblyProductAttribute)()
                If product IsNot Nothing AndAlso product.Product <> "" Then Return product.Product
                Dim title = entry.GetCustomAttribute(Of AssemblyTitleAttribute)()
                If title IsNot Nothing AndAlso title.Title <> "" Then Return title.Title
                Return entry.GetName().Name
            End Get
        End Property

    End Class

End Namespace
