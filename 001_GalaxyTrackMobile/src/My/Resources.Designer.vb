Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The program's strings, read from the resources of My\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("GalaxyTrack_Mobile.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The database folder, below the persistent application data folder.</summary>
        Friend ReadOnly Property DatabaseSubdir() As String
            Get
                Return ResourceManager.GetString("DatabaseSubdir")
            End Get
        End Property

        ''' <summary>The CREATE TABLE command of the InventoryObservation table.</summary>
        Friend ReadOnly Property CreateTableSchema() As String
            Get
                Return ResourceManager.GetString("CreateTableSchema")
            End Get
        End Property

        ''' <summary>Log format for a failed database creation; {0} is the exception.</summary>
        Friend ReadOnly Property err_db_creation() As String
            Get
                Return ResourceManager.GetString("err_db_creation")
            End Get
        End Property
    End Module
End Namespace
