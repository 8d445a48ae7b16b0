Imports System.ServiceModel

Namespace RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel

    ''' <summary>
    ''' Communication failure that keeps its fault text in a field of its own and hands it back
    ''' through FaultMessage.
    ''' </summary>
    Public Class CFFaultException
        Inherits CommunicationException

        Private _message As String

        ''' <summary>
        ''' The text is stored exactly as given, Nothing included.
        ''' </summary>
        Public Sub New(ByVal faultMessage As String)
            _message = faultMessage
        End Sub

        Public ReadOnly Property FaultMessage As String
            Get
                Return _message
            End Get
        End Property

    End Class

End Namespace
