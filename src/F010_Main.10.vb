' Main window of a Markdown viewer: the constructor builds the designer layout, and Dispose
' releases designer components before the base form. At construction it reads the text encoding
' and paste options from the INI file and builds one Markdig pipeline. It also sets up user32
' calls for flashing the window and a 500 ms timer that starts disabled.
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Windows.Markup
Imports Markdig
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports NBnkUtils
Imports NBnkUtils.IniFileUtil
Imports NBnkUtils.Common1
Imports System.Security.Permissions
Imports System.Text
Imports BRALATO.AppSettings
Imports BRALATO.AppThemeUtil

Namespace BRALATO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 1 がコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。

    Friend WithEvents TslEOL As ToolStripStatusLabel

    Public Const APP_TITLE As String = "吉田式 Markdown Viewer"

    ''' <summary>
    ''' Read once per form from the Markdown section's Encode key, falling back to utf8_nobom when
    ''' the key is absent.
    ''' </summary>
    Private defaultEncode As System.Text.Encoding = Common1.GetEncodingFromKey(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Encode", "utf8_nobom"))

    ''' <summary>
    ''' MinValue stands for no interaction recorded yet.
    ''' </summary>
    Private lastUserInteraction As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Paste.Options is a flag value and defaults to 1 when missing.
    ''' </summary>
    Private editorPasteOptions As MarkdownPasteOptionFlags = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Paste.Options", 1L)

    ' API宣言
    <DllImport("user32.dll")>
    Private Shared Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, wMsg As Int32, wParam As Int32, lParam As Int32) As Integer
    End Function

    ''' <summary>
    ''' Sequential layout keeps the fields in native order; cbSize must hold the structure size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As UInt32
        Public hwnd As IntPtr
        Public dwFlags As UInt32
        Public uCount As UInt32
        Public dwTimeout As UInt32
    End Structure

    Private Const FLASHW_ALL As UInt32 = 3
    ''' <summary>
    ''' 12 keeps flashing until the window reaches the foreground.
    ''' </summary>
    Private Const FLASHW_TIMERNOFG As UInt32 = 12

    Private WithEvents UpdateTimer As New Timer With {
        .Interval = 500,  ' 0.5秒間隔（適宜調整）
        .Enabled = False
     }

    ''' <summary>
    ''' Smileys are turned off while emoji shortcodes stay on. Front matter is parsed rather than
    ''' shown as text.
    ''' </summary>
    Private ReadOnly _pipeline As MarkdownPipeline = New MarkdownPipelineBuilder().UseAdvancedExtensions().UseMathematics().UseEmojiAndSmiley(False).UseYamlFrontMatter().Build()

    ' キャッシュ用変数
End Class
End Namespace
