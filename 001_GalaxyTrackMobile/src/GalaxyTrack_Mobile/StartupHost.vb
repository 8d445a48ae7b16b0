Namespace GalaxyTrack_Mobile
''' <summary>
''' Holds the forms the program starts with; MainForm is created once and handed to Application.Run.
''' </summary>
Friend NotInheritable Class StartupHost
    Friend NotInheritable Class Forms
        Private Shared s_mainForm As frmMain

        Public Shared ReadOnly Property MainForm() As frmMain
            Get
                If s_mainForm Is Nothing OrElse s_mainForm.IsDisposed Then
                    s_mainForm = New frmMain()
                End If
                Return s_mainForm
            End Get
        End Property
    End Class
End Class
End Namespace
