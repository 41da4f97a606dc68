Namespace BRALATO
''' <summary>
''' ちらつき防止のダブルバッファ付きタブ。IsDarkMode の時はタブを暗色で自前描画する。
''' </summary>
Public Class DoubleBufferedTabControl
    Inherits TabControl

    Private _isDarkMode As Boolean = False

    Public Sub New()
        ' Double buffering paints off-screen first, which cuts flicker on redraw.
        Me.DoubleBuffered = True
    End Sub

    Public Property IsDarkMode As Boolean
        Get
            Return _isDarkMode
        End Get
        Set(value As Boolean)
            _isDarkMode = value
            ' ライトは標準描画に戻す
            Me.DrawMode = If(value, TabDrawMode.OwnerDrawFixed, TabDrawMode.Normal)
            ' Invalidate repaints at once, so the new drawing mode shows without waiting for
            ' another redraw.
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        ' The selected tab gets the lighter highlight shade and the others get the dark bar
        ' colour.
        Dim selected = (e.Index = Me.SelectedIndex)
        Using b As New SolidBrush(If(selected, Color.FromArgb(62, 62, 64), Color.FromArgb(45, 45, 48)))
            e.Graphics.FillRectangle(b, e.Bounds)
        End Using
        ' Tab text is always white, centred both ways within the tab bounds.
        TextRenderer.DrawText(e.Graphics, Me.TabPages(e.Index).Text, Me.Font, e.Bounds, Color.White,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        ' The base call still raises DrawItem for any other subscribers.
        MyBase.OnDrawItem(e)
    End Sub
End Class
End Namespace
