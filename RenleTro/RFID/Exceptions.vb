Namespace RFID.EPCglobal.TDS

    Public Class EPCFieldInvalidException : Inherits Exception
        Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, Optional ByVal Reason As String = Nothing)
            ' The message reads "scheme: invalid field 'value'", with ": reason" appended only
            ' when a reason is given.
            MyBase.New(String.Format("{0}: invalid {1} '{2}'{3}", Scheme, Field, Value, If(Reason Is Nothing, "", ": " & Reason)))
        End Sub
    End Class

    Public Class EPCFieldOutOfRangeException : Inherits EPCFieldInvalidException
        Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Min As Object, ByVal Max As Object)
            ' Puts the inclusive limits in the reason, giving messages such as "raw: invalid
            ' Filter '9': outside 0 to 7".
            MyBase.New(Scheme, Field, Value, String.Format("outside {0} to {1}", Min, Max))
        End Sub
    End Class

    Public Class EPCUriInvalidException : Inherits Exception
        Public Sub New(ByVal Scheme As String, ByVal Uri As String)
            MyBase.New(String.Format("{0}: invalid URI '{1}'", Scheme, Uri))
        End Sub
    End Class

End Namespace
