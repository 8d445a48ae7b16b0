Namespace App.Persistence
''' <summary>
''' The licence check the program runs at start. No key is made here: a licence file without a
''' licence key is refused.
''' </summary>
Friend Module Licensing
    Public Function CheckLicense() As Boolean
        Return SettingsModule.Settings.IsLicenseValid() AndAlso Not String.IsNullOrEmpty(SettingsModule.Settings.LicenseKey)
    End Function

    Public Function SaveLicenseFile() As Boolean
        Return SettingsModule.Settings.SaveLicense()
    End Function

    ''' <summary>This device's serial number; on this machine, its name.</summary>
    Public Function GetDeviceSerial() As String
        Return Environment.MachineName
    End Function
End Module
End Namespace
