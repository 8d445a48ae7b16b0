' Stand-in for the OpenNETCF Smart Device Framework (Environment2, WindowsCE.DateTimeHelper).
Namespace OpenNETCF

    Public NotInheritable Class Environment2
        ''' <summary>Milliseconds since the system started.</summary>
        Public Shared ReadOnly Property TickCount() As Integer
            Get
                Return Environment.TickCount
            End Get
        End Property
    End Class

End Namespace

Namespace OpenNETCF.WindowsCE

    ''' <summary>
    ''' The device clock: a set keeps the value as an offset from this machine's clock, which is
    ''' never changed; reads then run on from the value set.
    ''' </summary>
    Public NotInheritable Class DateTimeHelper
        Private Shared m_Offset As TimeSpan = TimeSpan.Zero

        Public Shared Property LocalTime() As Date
            Get
                Return Date.Now.Add(m_Offset)
            End Get
            Set(ByVal value As Date)
                m_Offset = value.Subtract(Date.Now)
            End Set
        End Property
    End Class

End Namespace
