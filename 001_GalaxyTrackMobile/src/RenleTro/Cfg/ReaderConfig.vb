Namespace RenleTro.Cfg
''' <summary>
''' Addresses of the readers the program talks to.
''' </summary>
Public Module ReaderConfig
    ''' <summary>The fixed inventory reader (LLRP); here the reader runs on this machine.</summary>
    Public Const gsSage96 As String = "127.0.0.1"
End Module
End Namespace
