Namespace BRALATO
''' <summary>
''' highlight.js のテーマ（CSSファイル名と説明）
''' </summary>
Public Class HighlightjsTheme
    Public Property Name As String
    Public Property Comment As String
End Class
End Namespace
