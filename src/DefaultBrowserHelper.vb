' Opens a file with the program the operating system associates with its type by handing the path
' to the shell, and reports a missing file or a start failure in a message box instead of
' throwing.
Imports System.Diagnostics

Namespace BRALATO
Module DefaultBrowserHelper

    ''' <summary>
    ''' デフォルトのブラウザ（既定のブラウザ）でファイルを直接開く
    ''' </summary>
    ''' <param name="filePath">開くHTMLファイルのパス</param>
    Public Sub OpenHtmlInDefaultBrowser(ByVal filePath As String)

        Try
            ' The existence check comes first so a missing path gets its own message rather than a
            ' shell error.
            If System.IO.File.Exists(filePath) Then

                ' ファイルパスを直接指定してProcessを開始することで、
                ' OSの関連付けに従ってデフォルトブラウザで開きます。
                Process.Start(New ProcessStartInfo(filePath) With {
                    .UseShellExecute = True ' シェルの機能を使用してファイルを開く
                })
            Else
                MessageBox.Show("指定されたファイルが見つかりません: " & filePath)
            End If
        Catch ex As Exception
            MessageBox.Show("ファイルを開く際にエラーが発生しました: " & ex.Message)
        End Try

    End Sub

End Module
End Namespace
