' Exposes one shared AppBase through Default and builds per-application data directory paths by
' joining a base path read from EmbeddedStrings with the assembly name from AssyInfo.
Option Strict On
Option Explicit On
Option Infer On

Namespace My

    Public Class AppBase

        Public Const BaseAppDataDirectory As String = "\Application Data"
        Public Const BasePersistantAppDataDirectory As String = "\Application"

        Public ReadOnly Property AppDataDirectory() As String
            Get
                ' The path is recomputed on every access. The first read triggers EmbeddedStrings'
                ' shared constructor.
                Return IO.Path.Combine(App.Persistence.EmbeddedStrings.ReadString(291), Info.AssemblyName)
            End Get
        End Property


        Public ReadOnly Property PersistentAppDataDirectory() As String
            Get
                Return IO.Path.Combine(App.Persistence.EmbeddedStrings.ReadString(326), Info.AssemblyName)
            End Get
        End Property


        ''' <summary>
        ''' AssyInfo captures Assembly.GetCallingAssembly during construction, which here is
        ''' AppBase's own assembly.
        ''' </summary>
        Public ReadOnly Info As AssyInfo = New AssyInfo()
        ''' <summary>
        ''' Created during AppBase's shared initialization, so Default never returns Nothing.
        ''' </summary>
        Private Shared Provider As AppBase = New AppBase

        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return Provider
            End Get
        End Property

    End Class

End Namespace
