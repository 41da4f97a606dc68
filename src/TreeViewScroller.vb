' Sends WM_HSCROLL with SB_LEFT to a TreeView's window, which moves its horizontal scroll to the
' leftmost position.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace BRALATO
''' <summary>
''' ウインドウの横スクロールを確実にするためのクラス
''' </summary>
Public Class TreeViewScroller

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    End Function


    Private Const SB_HORZ As Integer = 0
    Private Const WM_HSCROLL As Integer = &H114
    Private Const SB_LEFT As Integer = 6

    Public Shared Sub ScrollTreeViewLeft(tv As TreeView)
        Try
            ' Reading tv.Handle creates the native window if it does not exist yet. Any exception
            ' is swallowed, so the call never fails.
            SendMessage(tv.Handle, WM_HSCROLL, SB_LEFT, 0)
        Catch ex As Exception
            ' user32 が無い環境（Mono）ではスクロールしない
        End Try
    End Sub


End Class
End Namespace
