' Prepares the JavaScript-based web resources. It first restores missing files under the web
' source root, then initializes highlighting and math in order.
Imports System.Threading.Tasks

Namespace BRALATO
Module WebSourceHelper

    ''' <summary>
    ''' 非同期でJS系のwebリソースを初期化する
    ''' </summary>
    Public Async Function InitializeWebSourcesAsync() As Task
        ' WebSourceをdataフォルダへ移行した初回はフォールバックから補完する。
        Try
            ' A failed restore is ignored, so both managers still initialize.
            WebSourceFallbackManager.RestoreMissingFiles(WebSourceFallbackManager.GetWebSourceRootPath(IniFileUtil.GetIniPath()))
        Catch ex As Exception
        End Try

        Await HighlightJsManager.InitializeAsync()
        Await MathJaxManager.InitializeAsync()

    End Function

End Module
End Namespace
