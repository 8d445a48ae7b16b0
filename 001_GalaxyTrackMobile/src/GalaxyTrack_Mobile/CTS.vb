Namespace GalaxyTrack_Mobile.CTS
    Public Class CtsConstants
        ''' <summary>
        ''' A scanned serial fills 6 segments of 4 characters, as many as the hex digits of the
        ''' 6 EPC words of a BRIREZO96 tag.
        ''' </summary>
        Public Enum Values
            RFIDSerialSegmentLength = 4
            SerialDataLength = 6
        End Enum
    End Class

    Public Class Strings
        Public Class Validation
            Public Const SerialNumber As String = "Must be a spa serial number"
        End Class
    End Class
End Namespace
