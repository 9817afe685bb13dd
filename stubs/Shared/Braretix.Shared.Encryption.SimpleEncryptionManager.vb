' Stand-in for Braretix.Shared.Encryption.SimpleEncryptionManager, the maker's helper library, which
' can't be had here. Written from its callers in the library.
Namespace Braretix.Shared.Encryption

    ''' <summary>
    ''' Keeps short values (user names, passwords) out of plain sight in catalogue files: the UTF-8
    ''' bytes are mixed with a fixed key and written in Base64. It hides, it does not protect.
    ''' </summary>
    Public NotInheritable Class SimpleEncryptionManager

        Private Shared ReadOnly m_Key As Byte() = System.Text.Encoding.UTF8.GetBytes("SmartInstall")

        ''' <summary>
        ''' "" (also for Nothing) stays "".
        ''' </summary>
        Public Shared Function SimpleEncrypt(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Return Convert.ToBase64String(MixWithKey(System.Text.Encoding.UTF8.GetBytes(value)))
        End Function

        ''' <summary>
        ''' Reverses SimpleEncrypt.
        ''' </summary>
        Public Shared Function SimpleDecrypt(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Return System.Text.Encoding.UTF8.GetString(MixWithKey(Convert.FromBase64String(value)))
        End Function

        Private Shared Function MixWithKey(data As Byte()) As Byte()
            For i As Integer = 0 To data.Length - 1
                data(i) = data(i) Xor m_Key(i Mod m_Key.Length)
            Next
            Return data
        End Function

    End Class

End Namespace
