Namespace App.Persistence
''' <summary>
''' The licence check the program runs at start. The sources hold no key verifier, so no key can be
''' verified: the licence file is read and every licence is refused. No key is made here.
''' </summary>
Friend Module Licensing
    Public Function CheckLicense() As Boolean
        SettingsModule.Settings.IsLicenseValid()
        Return False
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
