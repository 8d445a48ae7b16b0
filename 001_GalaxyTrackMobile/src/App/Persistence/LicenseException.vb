Namespace App.Persistence
''' <summary>
''' Adds only a message constructor to Exception; sealed and assembly-internal.
''' </summary>
Friend NotInheritable Class LicenseException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
End Namespace
