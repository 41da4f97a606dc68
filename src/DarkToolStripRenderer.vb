Namespace BRALATO
''' <summary>
''' ダークテーマ用のメニュー・ツールバー描画
''' </summary>
Public Class DarkToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' This is the same colour as DarkBarBack in AppThemeUtil, so dark menus match dark tool
    ''' strips.
    ''' </summary>
    Private Shared ReadOnly BackColorDark As Color = Color.FromArgb(45, 45, 48)
    Private Shared ReadOnly SelectedColor As Color = Color.FromArgb(62, 62, 64)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(63, 63, 70)

    ''' <summary>
    ''' Fills the whole affected area with one flat colour instead of the professional gradient.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(BackColorDark)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    ''' <summary>
    ''' Top-level strips get no border. Only drop-downs get a one-pixel frame.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        ' 枠はドロップダウンだけに描く
        If TypeOf e.ToolStrip Is ToolStripDropDown Then
            Using p As New Pen(BorderColor)
                ' Width - 1 and Height - 1 keep the right and bottom edges inside the strip,
                ' because DrawRectangle draws one pixel past its size.
                e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The icon column is painted the same dark colour so the light default margin does not show.
    ''' </summary>
    Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(BackColorDark)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    ''' <summary>
    ''' Menu items and buttons share FillSelected. Unhighlighted items draw nothing and leave the
    ''' strip background visible.
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        FillSelected(e)
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        FillSelected(e)
    End Sub

    ' 選択中・押下中の項目を強調色で塗る
    Private Sub FillSelected(e As ToolStripItemRenderEventArgs)
        ' Disabled items never highlight, even when hovered or pressed.
        If e.Item.Enabled AndAlso (e.Item.Selected OrElse e.Item.Pressed) Then
            Using b As New SolidBrush(SelectedColor)
                ' Item graphics use local coordinates, so the rectangle starts at the origin and
                ' takes the item's size.
                e.Graphics.FillRectangle(b, New Rectangle(Point.Empty, e.Item.Size))
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' Only the colour is changed, then the base class draws, so text layout and mnemonics stay
        ' standard.
        e.TextColor = If(e.Item.Enabled, Color.White, Color.Gray)
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
        ' Submenu and drop-down arrows are always drawn white.
        e.ArrowColor = Color.White
        MyBase.OnRenderArrow(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        Using p As New Pen(BorderColor)
            If e.Vertical Then
                ' Separators are inset 4 pixels at each end; for example, a horizontal separator
                ' 60 wide and 7 high is drawn from x 4 to x 56 at y 3.
                Dim x = e.Item.Width \ 2
                e.Graphics.DrawLine(p, x, 4, x, e.Item.Height - 4)
            Else
                Dim y = e.Item.Height \ 2
                e.Graphics.DrawLine(p, 4, y, e.Item.Width - 4, y)
            End If
        End Using
    End Sub
End Class
End Namespace
