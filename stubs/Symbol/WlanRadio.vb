' Stand-in for the handheld's WLAN radio (a device). This machine's network is always on, so
' switching the radio on has nothing to do here.
Namespace Symbol.Device
    Public NotInheritable Class WlanRadio
        Public Shared Sub SwitchOn()
        End Sub
    End Class
End Namespace
