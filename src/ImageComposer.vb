Imports System.Drawing.Drawing2D

Namespace BRALATO
''' <summary>
''' Produces icon images: one function loads a large icon from a system folder DLL by index. Another
''' draws a second icon at half size over the bottom-right corner of a base icon.
''' </summary>
Friend Module ImageComposer

    ''' <summary>
    ''' システムフォルダの DLL からアイコンを取り出す。取れない環境では透明なプレースホルダー。
    ''' </summary>
    ''' <param name="dllName">例: "shell32.dll"</param>
    Public Function GetIconFromDll(dllName As String, index As Integer) As Icon
        Return New ExtractIconEx("%SystemRoot%\System32\" & dllName, index).LargeIcon
    End Function

    ''' <summary>
    ''' ベースアイコンの右下に、半分の大きさのオーバーレイを重ねた画像を返す。
    ''' </summary>
    Public Function ComposeIcons(baseIcon As Icon, overlay As Icon) As Image
        Dim baseBmp As Bitmap = baseIcon.ToBitmap()
        ' Integer division halves the size. For example, a 32×32 base gives a 16×16 overlay drawn
        ' at (16, 16).
        Dim w As Integer = baseBmp.Width \ 2
        Dim h As Integer = baseBmp.Height \ 2
        Using g As Graphics = Graphics.FromImage(baseBmp)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            Using overlayBmp As Bitmap = overlay.ToBitmap()
                g.DrawImage(overlayBmp, baseBmp.Width - w, baseBmp.Height - h, w, h)
            End Using
        End Using
        Return baseBmp
    End Function

End Module
End Namespace
