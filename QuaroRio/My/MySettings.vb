Namespace My

    ''' <summary>
    ''' The settings are kept by a provider that keeps each version's values apart, so that a new
    ''' version can take over the values of the one before (Upgrade, GetPreviousVersion).
    ''' </summary>
    <Global.System.Configuration.SettingsProvider(GetType(Global.SettingsStandIn.VersionedSettingsProvider))>
    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' The value the previous version stored for the setting, or Nothing. Replaces
        ''' ApplicationSettingsBase.GetPreviousVersion, which Mono doesn't implement.
        ''' </summary>
        Public Shadows Function GetPreviousVersion(propertyName As String) As Object
            Dim [property] As Global.System.Configuration.SettingsProperty = Me.Properties(propertyName)
            If [property] Is Nothing Then Throw New Global.System.Configuration.SettingsPropertyNotFoundException(propertyName)
            Dim value = DirectCast([property].Provider, Global.System.Configuration.IApplicationSettingsProvider).GetPreviousVersion(Me.Context, [property])
            Return If(value Is Nothing, Nothing, value.PropertyValue)
        End Function

    End Class

End Namespace
