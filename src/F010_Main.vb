' Declares the main window of a Markdown viewer and editor: its designer-created controls, its
' disposal override, and the state that its event handlers share. The controls are WithEvents
' fields, so handlers can bind to them with Handles clauses. The open file's folder, path,
' Encoding and line ending sit beside defaults read from the ini file when the form is
' constructed, and one Markdig pipeline is built per form for rendering. Timers, file watchers and
' busy or initialized flags carry state between events, and two user32 imports give access to
' window flashing and synthetic mouse messages.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Markdig
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32

Namespace BRALATO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base Form is disposed even if disposing the component
        ' container throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True), not
            ' from a finalizer, and only if it was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs last so the base class releases the window handle after the owned components
            ' are gone.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These controls are created by the designer, and WithEvents lets their events be handled
    ''' through Handles clauses; reassigning a field moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents WebView21 As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CloseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BtnLeftView As System.Windows.Forms.Button
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Friend WithEvents CmbHistory As System.Windows.Forms.ComboBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TslEncoding As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OpenBrowserToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The editor is a PasteAwareTextBox, not a plain TextBox, so code that handles it must use
    ''' that type's members.
    ''' </summary>
    Friend WithEvents txtEditor As PasteAwareTextBox
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents HelpToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel9 As System.Windows.Forms.Panel
    Friend WithEvents Panel11 As System.Windows.Forms.Panel
    Friend WithEvents BtnTreeView As System.Windows.Forms.Button
    Friend WithEvents Panel10 As System.Windows.Forms.Panel
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents Panel12 As System.Windows.Forms.Panel
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents BtnEditorView As System.Windows.Forms.Button
    Friend WithEvents EolStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Splitter3 As System.Windows.Forms.Splitter
    Friend WithEvents pnlShortcut As System.Windows.Forms.Panel
    Friend WithEvents lvwShortcutView As System.Windows.Forms.ListView
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbShortcutAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbShortcutEdit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbShortcutDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShortcutAddToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShortcutEditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShortcutDeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShortcutOpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbShortcutOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents OpenExplorerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel13 As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip3 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbMoveUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents TsbClose As System.Windows.Forms.ToolStripButton
    Friend WithEvents TsbOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TsbSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents TsbSaveAs As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbUndo As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRedo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbReplace As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbOpenBrowser As System.Windows.Forms.ToolStripButton
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveButtonTimer As System.Windows.Forms.Timer
    Friend WithEvents ShortcutViewTimer As System.Windows.Forms.Timer
    Friend WithEvents DebugToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HtmlAnalysisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TreeContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AddFavoriteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Public constant, so other classes can read the window title text without a form instance.
    ''' </summary>
    Public Const APP_TITLE As String = "山本式 Markdown Viewer"
    ''' <summary>
    ''' Starts at 0, the first tab.
    ''' </summary>
    Private _settingsTabIndex As Integer = 0

    '設定オブジェクトの型安全な参照
    Private _currentSettings As AppSettings

    ' 現在表示中のmdファイルが保存されているフォルダのパス
    Private currentMdDirectory As String = ""
    ' 現在表示中のmdファイルのファイルパス
    Private currentMdFile As String = ""
    ' 現在表示中のmdファイルのエンコーディング
    Private currentEncoding As Encoding = Nothing
    ' 現在表示中のmdファイルの改行コード
    Private currentEOL As String = ""
    ' デフォルトのエンコーディング
    Private defaultEncode As Encoding = Common1.GetEncodingFromKey(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Encode", "utf8_nobom"))
    ' デフォルトの改行コード
    Private defaultEOL As String = Common1.GetEolFromKey(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "EOL", "CrLf"))

#Region "ウィンドウサイズ、位置、状態を記録"
    ''' <summary>
    ''' Field initializers run before this body, so the ini lookups for the default encoding and
    ''' line ending, the DPI scale and the icon objects are already done when InitializeComponent
    ''' creates the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Declarations"
    ''' <summary>
    ''' These three layout values start at 0 and keep that value until code assigns them.
    ''' </summary>
    Private leftWidth As Integer = 0          ' 左側パネルの幅
    Private editorView As Integer = 0         ' 編集ウィンドウの表示状態
    Private treeWidth As Integer = 0          ' ツリービューの幅

    ''' <summary>
    ''' Ratio of the screen's horizontal DPI to the 96-DPI baseline; at 144 DPI it is 144 / 96 =
    ''' 1.5, so a 20-pixel size becomes 30.
    ''' </summary>
    Private scaleFactor As Single = Graphics.FromHwnd(IntPtr.Zero).DpiX / 96.0F

    ''' <summary>
    ''' Each icon field is built from a system DLL path that still contains the %SystemRoot%
    ''' variable, plus a resource index, at form construction.
    ''' </summary>
    Private iconQuestion As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 210)
    Private iconExclamation As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 277)
    Private iconSettingsWindow As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 212)
    Private iconSettings As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 314)
    Private iconDirectory As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 3)
    Private iconNewDoc As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 0)
    Private iconPrinter As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 225)
    Private iconOpen As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 294)
    ''' <summary>
    ''' Unlike the shell32 icons around it, this one and the next come from wmploc.dll and
    ''' imageres.dll.
    ''' </summary>
    Private iconAdd As New ExtractIconEx("%SystemRoot%\System32\wmploc.dll", 11)
    Private iconEdit As New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 247)
    Private iconDelete As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 131)
    Private iconRecycleBin As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 31)
    Private iconFind As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 22)
    Private iconReplace As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 293)
    Private iconUp As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 305)

    ''' <summary>
    ''' Created empty with the form; images are added to it elsewhere.
    ''' </summary>
    Private imageList1 As New ImageList

    ''' <summary>
    ''' Fixed at 300 milliseconds and read-only, so it cannot change after construction.
    ''' </summary>
    Private ReadOnly userInteractionThreshold As TimeSpan = TimeSpan.FromMilliseconds(300)

    Private shortcutWatcher As FileSystemWatcher  ' shortcuts.xmlの変更を監視
    Private iniWatcher As FileSystemWatcher  ' yms.iniの変更を監視
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread unless SynchronizingObject is
    ''' set, so handlers that touch controls must marshal to the UI thread.
    ''' </summary>
    Private debounceTimer As System.Timers.Timer  ' 遅延実行用タイマー
    ''' <summary>
    ''' Holds -1 until an insertion position has been set.
    ''' </summary>
    Private insertIndex As Integer = -1               ' ショートカットに追加するときの挿入位置
    Private scrollTimer As System.Windows.Forms.Timer ' スクロールタイマー
    Private treePath As String = ""                   ' 本来のcurrentmdDirectory（ツリービューの状態を復元の際に一時的に退避）

    Private highlightJsThemeUrl As String             ' highlight.jsのテーマ
    ''' <summary>
    ''' The Paste.Options value from the Markdown section of the ini file, with "1" as the fallback
    ''' argument, is converted implicitly from String to the MarkdownPasteOptionFlags enum.
    ''' </summary>
    Private editorPasteOptions As Common1.MarkdownPasteOptionFlags = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Paste.Options", "1")  ' テキストエディタの貼り付けオプション
    Private isHtmlInitialized As Boolean = False      ' HTML表示機能の初期化済フラグ（初回の更新用）
    Private isInitialized As Boolean = False          ' Mainフォームの初期化済フラグ
    Private isFirstLoad As Boolean = True             ' 初回ロードフラグ
    ''' <summary>
    ''' Typed on Single, so the values it handles are floating-point sizes.
    ''' </summary>
    Private fontSizeDebouncer As New Debouncer(Of Single)()

    ''' <summary>
    ''' FLASHW_ALL is FLASHW_CAPTION (1) or FLASHW_TRAY (2), which flashes both the caption and the
    ''' taskbar button.
    ''' </summary>
    Private Const FLASHW_ALL As UInteger = 3
    ''' <summary>
    ''' 12 is &amp;HC, the Win32 value that keeps the window flashing until it comes to the
    ''' foreground; it can be combined with FLASHW_ALL as 3 Or 12 = 15.
    ''' </summary>
    Private Const FLASHW_TIMERNOFG As UInteger = 12

    ''' <summary>
    ''' The structure is passed ByRef because the Win32 function takes a pointer to it.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As Boolean
    End Function

    Private isShortcutViewBusy As Boolean = False         ' ショートカットビューの処理中フラグ

    Private isContextMenuSelection As Boolean = False

    Private previousTreeNode As TreeNode = Nothing
    Private previousTreePath As String = ""

    ''' <summary>
    ''' Standard Win32 message IDs; sending a down message followed by an up message imitates a left
    ''' click.
    ''' </summary>
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    ''' <summary>
    ''' SendMessage is synchronous: it returns only after the target window's procedure has
    ''' processed the message. For these mouse messages, lParam packs the client coordinates as (y
    ''' &lt;&lt; 16) Or x, so x = 10 and y = 5 gives &amp;H5000A.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr,
                                        ByVal wMsg As Integer,
                                        ByVal wParam As Integer,
                                        ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread. It starts disabled, so nothing fires
    ''' until code enables it, and calling Stop and then Start restarts the full 500 ms wait.
    ''' </summary>
    Private WithEvents UpdateTimer As New System.Windows.Forms.Timer With {
        .Interval = 500,    ' 遅延時間を500ミリ秒に設定
        .Enabled = False
        }

    ''' <summary>
    ''' Built once per form and kept read-only, so every render uses the same extension set.
    ''' UseEmojiAndSmiley(False) turns on emoji shortcodes but not text smileys, and
    ''' UseYamlFrontMatter makes the parser treat a leading YAML block as front matter, not body
    ''' text.
    ''' </summary>
    Private ReadOnly _pipeline As MarkdownPipeline = New MarkdownPipelineBuilder() _
        .UseAdvancedExtensions() _
        .UseMathematics() _
        .UseEmojiAndSmiley(False) _
        .UseYamlFrontMatter() _
        .Build()

    ''' <summary>
    ''' Holds Nothing until a context menu is assigned.
    ''' </summary>
    Private currentContextMenu As System.Windows.Forms.ContextMenuStrip = Nothing

    Private isChangingText As Boolean = False             ' テキスト変更中フラグ（htmlビュー用）
    Private scrollDirection As Integer = 0                ' スクロール方向を記録する変数
    Private dragStartPoint As Point = Point.Empty         ' ドラッグの開始位置を記録する変数
    ''' <summary>
    ''' These four values start cleared: the flags are False, the direction is 0, and the drag start
    ''' is Point.Empty.
    ''' </summary>
    Private shortcutHandled As Boolean = False            ' ショートカットキーの処理済フラグ

    ''' <summary>
    ''' Public, so code outside the form can read or set the search state; both words start as
    ''' Nothing and the options start at -1.
    ''' </summary>
    Public SearchWord As String = Nothing
    Public ReplaceWord As String = Nothing
    Public SearchOptions As Long = -1

    ' ToastFormのインスタンス参照
    Private activeToast As ToastForm

    ''' <summary>
    ''' Public, so other classes can read the active theme from the form instance.
    ''' </summary>
    Public currentTheme As AppThemeUtil.AppTheme

    ''' <summary>
    ''' Holds Nothing until a data URL string is stored.
    ''' </summary>
    Private faviconDataUrlCache As String = Nothing
#End Region
End Class


End Namespace
