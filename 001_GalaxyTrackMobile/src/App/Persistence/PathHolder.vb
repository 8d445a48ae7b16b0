Namespace App.Persistence
''' <summary>
''' The application's folders, as the persistence code and the forms reach them.
''' </summary>
Friend NotInheritable Class PathHolder
    Public Shared ReadOnly Property AppPaths() As My.AppBase
        Get
            Return My.AppBase.Default
        End Get
    End Property
End Class
End Namespace
