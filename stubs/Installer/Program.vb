' Stand-in for a product's setup program, which a Setup update of the stand-in update server
' downloads and runs. It "installs" by recording the product's version where SetupUpdate reads it:
' the value DisplayVersion of the product's uninstall key under HKEY_CURRENT_USER.

Module Program

    ''' <summary>
    ''' The uninstall key that the server's Setup update names in RegistryKeyName.
    ''' </summary>
    Const UninstallKey As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\QuaroRioDemoTool"

    ''' <summary>
    ''' Installs this assembly's version. /S (or /quiet) installs without asking; otherwise the
    ''' user confirms first, and a refusal exits with 1602 (installation cancelled by the user).
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim product = Application.ProductName
        Dim version = GetType(Program).Assembly.GetName().Version.ToString()
        Dim silent = args.Any(Function(a) {"/s", "/quiet", "/q"}.Contains(a.ToLowerInvariant()))

        If Not silent AndAlso MessageBox.Show($"Install {product} {version}?", product, MessageBoxButtons.OKCancel) <> DialogResult.OK Then
            Return 1602
        End If

        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(UninstallKey)
            key.SetValue("DisplayName", product)
            key.SetValue("DisplayVersion", version)
        End Using
        Console.WriteLine($"{product} {version} installed.")
        Return 0
    End Function

End Module
