' Finds the LonWorks installation directory from the LonWorks Path registry value, reading the
' Wow6432Node branch on 64-bit systems. It falls back to C:\LonWorks when no value is found.
Imports Braretix.Shared.Runtime

Namespace Updates

    Public NotInheritable Class LonworksHelper

#Region "Public Methods"

        Private Sub New()
        End Sub

        Public Shared Function GetLonWorksPath() As String

            Dim dir As String
            If Platform.Is64bitArchitecture() Then
                dir = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\LonWorks", "LonWorks Path", Nothing))
            Else
                dir = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LonWorks", "LonWorks Path", Nothing))
            End If

            If dir Is Nothing Then dir = "C:\LonWorks"

            Return dir
        End Function

#End Region

    End Class

End Namespace
