Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's own forms in the test process: the main window is created and shown as
''' the program does, and its message queue is pumped while a test waits.
''' </summary>
Public Module TestUi
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>The settings file of this test run (AppData points at a fresh folder).</summary>
    Public Function Ini() As String
        Return IniFileUtil.GetIniPath()
    End Function

    ''' <summary>A new empty folder for one test's files.</summary>
    Public Function TempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "apptest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private host As Control

    ''' <summary>
    ''' Runs a test's body on the one thread that owns every form of the test run, inside its
    ''' message loop, as the program's own code runs; failures come back to the test.
    ''' </summary>
    Public Sub RunUi(body As Action)
        If host Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            Dim ui As New Thread(
                Sub()
                    SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                    host = New Control()
                    host.CreateControl()
                    ready.Set()
                    Application.Run()
                End Sub) With {.IsBackground = True}
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            ready.WaitOne()
        End If
        host.Invoke(body)
    End Sub

    Public Sub Pump(Optional ms As Integer = 200)
        Dim until = Date.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Date.Now < until
    End Sub

    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 15000) As Boolean
        Dim until = Date.Now.AddMilliseconds(timeoutMs)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While Date.Now < until
        Return condition()
    End Function

    ''' <summary>
    ''' Gives the program what its start would otherwise fetch: a MathJax installation (the
    ''' version marker and the files MathJaxManager checks) and today's highlight.js check date.
    ''' </summary>
    Private Sub PrepareOffline()
        IniFileUtil.SetIniData(Ini(), "HighlightJs", "LastCheck", Date.Now.ToString("yyyy-MM-dd"))
        Dim root = MathJaxManager.GetRootPath()
        If MathJaxManager.IsReady() Then Return
        For Each name In {"tex-mml-chtml.js", "MathJax_Zero.woff", "MathJax_Main-Regular.woff", "MathJax_Math-Italic.woff", "MathJax_Size2-Regular.woff", "MathJax_Size4-Regular.woff"}
            Dim target = If(name.EndsWith(".js"), Path.Combine(root, name), Path.Combine(root, "output", "chtml", "fonts", "woff-v2", name))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllText(target, "//")
        Next
        File.WriteAllText(Path.Combine(root, ".bralato-mathjax-version"), "3.2.2")
    End Sub

    ''' <summary>
    ''' Creates and shows the main window and waits until Form1_Load has run to its end. The
    ''' update check is switched off so that no network error box stops the start.
    ''' </summary>
    Public Function OpenMain() As F010_Main
        IniFileUtil.SetIniData(Ini(), "VersionCheck", "AutoCheck", "0")
        PrepareOffline()
        ' The test process has arguments of its own, so the program takes them for dropped files
        ' and leaves the tree root empty, which it reports with a message box.
        Dim invalidRoot = AnswerNextDialog(DialogResult.OK, once:=False)
        Dim main As New F010_Main()
        main.Show()
        Assert.True(WaitFor(Function() GetField(main, "_currentSettings") IsNot Nothing, 20000), "Form1_Load did not finish")
        Pump(100)
        invalidRoot.Timer.Stop()
        Return main
    End Function

    Public Sub CloseMain(main As F010_Main)
        main.Close()
        Pump(100)
        main.Dispose()
    End Sub

    Public Function GetField(target As Object, name As String) As Object
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Do While t IsNot Nothing
            Dim f = t.GetField(name, Flags)
            If f IsNot Nothing Then Return f.GetValue(If(TypeOf target Is Type, Nothing, target))
            t = t.BaseType
        Loop
        Throw New MissingFieldException(name)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    ''' <summary>Calls a private member of the program as its own code would.</summary>
    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Return t.GetMethod(name, Flags).Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    ''' <summary>
    ''' Answers the next message box (or dialog form of the given type name) that the program
    ''' shows by clicking the button that gives the result (every one while the timer runs, with
    ''' once False); Said tells what the box showed.
    ''' </summary>
    Public Class DialogAnswer
        Public Said As String
        Public ReadOnly Timer As New System.Windows.Forms.Timer With {.Interval = 50}
    End Class

    Public Function AnswerNextDialog(result As DialogResult, Optional formTypeName As String = "MessageBoxForm", Optional once As Boolean = True) As DialogAnswer
        Dim answer As New DialogAnswer()
        AddHandler answer.Timer.Tick,
            Sub()
                Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = formTypeName AndAlso x.Visible)
                If f Is Nothing Then Return
                If once Then answer.Timer.Stop()
                Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                answer.Said = If(text IsNot Nothing, CStr(text.GetValue(f)), f.Text)
                Dim button = AllControls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = result)
                If button IsNot Nothing Then
                    button.PerformClick()
                Else
                    f.DialogResult = result
                    f.Close()
                End If
            End Sub
        answer.Timer.Start()
        Return answer
    End Function

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function
End Module
