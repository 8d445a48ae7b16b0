Namespace RenleTro.GalaxyTrack.IxreLia.Core

    ''' <summary>Folders on the device that outlive the program.</summary>
    Friend Module PersistentDevice

        ''' <summary>This program's folder under the local application data folder.</summary>
        Public ReadOnly Property PersistentAppDataDirectory() As String
            Get
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GalaxyTrack_Mobile")
            End Get
        End Property

    End Module

End Namespace
