Namespace App.Persistence
''' <summary>
''' HideModuleName lets callers write Settings for the LicenseSettings singleton.
''' </summary>
<HideModuleName()>
Friend Module SettingsModule
    Friend ReadOnly Property Settings() As LicenseSettings
        Get
            Return LicenseSettings.Instance
        End Get
    End Property

End Module
End Namespace
