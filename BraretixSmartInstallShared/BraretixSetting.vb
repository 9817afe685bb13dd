''' <summary>
''' Values of the client's update settings, in the order of the settings dialog's combo boxes.
''' </summary>
Public Class BraretixSetting

    Public Enum AutomaticUpdateMode
        DownloadAndNotify = 0
        AskBeforeInstall = 1
    End Enum

    Public Enum CheckUpdateMode
        Automatic = 0
        Disabled = 1
    End Enum

End Class
