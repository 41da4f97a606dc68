' A stand-in for the WebView2 control (Microsoft.Web.WebView2), because that renderer needs Edge on Windows and is not available here.
' It renders nothing and runs no script: it keeps the last document and the last posted message and shows their text in the pane.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Microsoft.Web.WebView2.WinForms

    Public Class CoreWebView2CreationProperties
    End Class

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        ' The pane: the text of the last document or message, read-only.
        Friend ReadOnly Pane As New RichTextBox With {.ReadOnly = True, .Dock = DockStyle.Fill, .BackColor = Color.White}

        Public Sub New()
            Controls.Add(Pane)
        End Sub

        Public Property AllowExternalDrop As Boolean = True
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property ZoomFactor As Double = 1.0

        Public Property DefaultBackgroundColor As Color
            Get
                Return Pane.BackColor
            End Get
            Set(value As Color)
                Pane.BackColor = value
            End Set
        End Property

        ' Nothing until EnsureCoreWebView2Async has run.
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing,
                                                Optional controllerOptions As Core.CoreWebView2ControllerOptions = Nothing) As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.CompletedTask
        End Function

        Public Function ExecuteScriptAsync(script As String) As Task(Of String)
            Return CoreWebView2.ExecuteScriptAsync(script)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' Shows the text of an HTML string: head, scripts and styles dropped, tags removed, entities decoded.
        Friend Sub ShowHtml(html As String)
            Dim text = Regex.Replace(html, "<(head|script|style)\b[\s\S]*?</\1>|<!--[\s\S]*?-->", "", RegexOptions.IgnoreCase)
            text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))
            Pane.Text = text.Trim()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
    End Class

    Public Class CoreWebView2ControllerOptions
    End Class

    Public Enum CoreWebView2HostResourceAccessKind
        Allow = 1
    End Enum

    Public Enum CoreWebView2PrintDialogKind
        Browser = 0
    End Enum

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
    End Class

    Public Class CoreWebView2NavigationStartingEventArgs
        Inherits EventArgs
        Friend Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property Cancel As Boolean
    End Class

    Public Class CoreWebView2NewWindowRequestedEventArgs
        Inherits EventArgs
        Friend Sub New(uri As String)
            Me.Uri = uri
        End Sub
        Public ReadOnly Property Uri As String
        Public Property Handled As Boolean
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Private ReadOnly message As String
        Friend Sub New(message As String)
            Me.message = message
        End Sub
        Public Function TryGetWebMessageAsString() As String
            Return message
        End Function
    End Class

    Public Class CoreWebView2
        Private ReadOnly view As WinForms.WebView2

        Friend Sub New(view As WinForms.WebView2)
            Me.view = view
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings()

        ' The last HTML given to NavigateToString, and the last string posted to the page.
        Public ReadOnly Property DocumentHtml As String
        Public ReadOnly Property LastPostedMessage As String
        ' What tests read: the folder mapped to each host name, the last script run, and how often the print dialog and the developer tools were asked for.
        Public ReadOnly Property FolderMappings As New Dictionary(Of String, String)
        Public ReadOnly Property LastScript As String
        Public ReadOnly Property PrintUICount As Integer
        Public ReadOnly Property DevToolsCount As Integer

        Public Event NavigationStarting As EventHandler(Of CoreWebView2NavigationStartingEventArgs)
        Public Event NewWindowRequested As EventHandler(Of CoreWebView2NewWindowRequestedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        ' No page serves files here, so a mapping is only kept.
        Public Sub SetVirtualHostNameToFolderMapping(hostName As String, folderPath As String, accessKind As CoreWebView2HostResourceAccessKind)
            FolderMappings(hostName) = folderPath
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            _DocumentHtml = htmlContent
            view.ShowHtml(htmlContent)
        End Sub

        ' The program's page puts a posted string in as its body, so the pane shows its text too.
        Public Sub PostWebMessageAsString(webMessageAsString As String)
            _LastPostedMessage = webMessageAsString
            view.ShowHtml(webMessageAsString)
        End Sub

        ' No script runs: the answer is the JSON of undefined, "null".
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            _LastScript = javaScript
            Return Task.FromResult("null")
        End Function

        Public Sub ShowPrintUI(printDialogKind As CoreWebView2PrintDialogKind)
            _PrintUICount += 1
        End Sub

        Public Sub OpenDevToolsWindow()
            _DevToolsCount += 1
        End Sub

        ' What the page would do: tests call these to raise the events, then read the returned args.
        Public Sub RaiseWebMessage(message As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(message))
        End Sub

        Public Function RaiseNavigationStarting(uri As String) As CoreWebView2NavigationStartingEventArgs
            Dim args As New CoreWebView2NavigationStartingEventArgs(uri)
            RaiseEvent NavigationStarting(Me, args)
            Return args
        End Function

        Public Function RaiseNewWindowRequested(uri As String) As CoreWebView2NewWindowRequestedEventArgs
            Dim args As New CoreWebView2NewWindowRequestedEventArgs(uri)
            RaiseEvent NewWindowRequested(Me, args)
            Return args
        End Function
    End Class

End Namespace
