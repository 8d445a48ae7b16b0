Imports RenleTro.Logger

Namespace GalaxyTrack_Mobile
    ''' <summary>
    ''' Owns the handheld's scanner for frmInitSpaTag: each StartScan arms it for one scan.
    ''' </summary>
    Public Class BarcodeControl
        ''' <summary>
        ''' Set only by InitBarcode; StartScan, StopScan and TermBarcode all call through it, so
        ''' they need a successful InitBarcode first.
        ''' </summary>
        Private m_Barcode2 As Symbol.Barcode2.Barcode2

        Public ReadOnly Property Barcode2() As Symbol.Barcode2.Barcode2
            Get
                Return m_Barcode2
            End Get
        End Property

        Public Function InitBarcode() As Boolean
            ' Any failure in creating or enabling the scanner is logged and reported as False
            ' instead of being thrown.
            Try
                m_Barcode2 = New Symbol.Barcode2.Barcode2()
                m_Barcode2.Enable()
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "InitBarcode(): {0}", ex.Message)
                Return False
            End Try
        End Function

        Public Sub StartScan()
            m_Barcode2.Scan()
        End Sub

        Public Sub StopScan()
            m_Barcode2.ScanCancel()
        End Sub

        Public Sub TermBarcode()
            ' Releases the scanner, so a later StartScan needs InitBarcode to create a new
            ' instance.
            m_Barcode2.Dispose()
        End Sub
    End Class
End Namespace
