Namespace GalaxyTrack_Mobile
    ''' <summary>
    ''' A progress bar filled from the bottom up: Value 0 is empty, 100 is full.
    ''' </summary>
    Public Class VerticalProgressbar
        Inherits System.Windows.Forms.Control

        Private m_Value As Integer

        Public Property Value() As Integer
            Get
                Return m_Value
            End Get
            Set(ByVal value As Integer)
                ' Clamped to 0..100, so 150 stores 100 and -5 stores 0; Invalidate makes the
                ' control repaint with the new fill.
                m_Value = Math.Max(0, Math.Min(100, value))
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            ' The inner height, inside a one-pixel border on each side, is scaled by Value with
            ' integer division; a height of 52 and Value 25 give 50*25\100 = 12 pixels.
            Dim filled = (ClientSize.Height - 2) * m_Value \ 100
            e.Graphics.DrawRectangle(System.Drawing.Pens.Black, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            ' The fill starts at height-1-filled, so it grows up from the bottom border; with 52
            ' and 12 it covers rows 39..50.
            e.Graphics.FillRectangle(System.Drawing.Brushes.LimeGreen, 1, ClientSize.Height - 1 - filled, ClientSize.Width - 2, filled)
        End Sub
    End Class
End Namespace
