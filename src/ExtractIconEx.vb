Imports System.Runtime.InteropServices

Namespace BRALATO
''' <summary>
''' システム DLL からアイコンを 1 つ取り出す。
''' DLL や shell32 の呼び出しが無い環境（Mono on Linux など）では、LargeIcon は透明な 32x32 の
''' プレースホルダーになり、Nothing にはならない。
''' </summary>
Public Class ExtractIconEx

    ''' <summary>
    ''' Calls the Unicode entry point. Only the large icon is requested, so the small-icon pointer
    ''' is passed as zero and one icon is asked for.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractIconExW", CharSet:=CharSet.Unicode)>
    Private Shared Function NativeExtractIconEx(lpszFile As String, nIconIndex As Integer, ByRef phiconLarge As IntPtr, phiconSmall As IntPtr, nIcons As UInteger) As UInteger
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Never Nothing after construction: it holds either the extracted icon or the transparent
    ''' placeholder.
    ''' </summary>
    Public ReadOnly Property LargeIcon As Icon

    ''' <param name="path">例: "%SystemRoot%\System32\shell32.dll"（環境変数は展開される）</param>
    ''' <param name="index">DLL 内のアイコンの番号</param>
    Public Sub New(path As String, index As Integer)
        Dim hLarge As IntPtr = IntPtr.Zero
        Try
            ' The returned count is not used. Success is judged by whether hLarge was filled.
            NativeExtractIconEx(Environment.ExpandEnvironmentVariables(path), index, hLarge, IntPtr.Zero, 1)
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try

        ' A zero handle covers a missing file, an out-of-range index and a missing DLL alike.
        If hLarge = IntPtr.Zero Then
            LargeIcon = CreatePlaceholder()
        Else
            ' FromHandle はハンドルを所有しないので、複製してからハンドルを破棄する
            LargeIcon = CType(Icon.FromHandle(hLarge).Clone(), Icon)
            DestroyIcon(hLarge)
        End If
    End Sub

    ''' <summary>透明な 32x32 のアイコンを作る。</summary>
    Private Shared Function CreatePlaceholder() As Icon
        ' A new 32x32 bitmap starts fully transparent. The icon is cloned before the bitmap is
        ' disposed.
        Using bmp As New Bitmap(32, 32)
            Return CType(Icon.FromHandle(bmp.GetHicon()).Clone(), Icon)
        End Using
    End Function

End Class
End Namespace
