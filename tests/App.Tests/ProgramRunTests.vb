Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the built program as its users do (mono App.exe, files on the command line) and closes
''' its windows the way a window manager does (WM_DELETE_WINDOW), so the real start and the real
''' Form1_Closing run.
''' </summary>
Public Class ProgramRunTests
    ''' <summary>
    ''' Xlib bindings used to find and close the program's windows from outside its process;
    ''' display, window and atom handles are pointer-sized, so IntPtr carries them on 64-bit Linux.
    ''' </summary>
    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XDefaultRootWindow(display As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XInternAtom(display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XQueryTree(display As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XFetchName(display As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XSendEvent(display As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ByRef ev As XClientMessageEvent) As Integer
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XFlush(display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Mirrors Xlib's XClientMessageEvent: Sequential layout keeps C's field order and padding,
    ''' each IntPtr stands for a C long, and l0 to l4 are the five longs of the message data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure XClientMessageEvent
        Public type As Integer
        Public serial As IntPtr
        Public sendEvent As Integer
        Public display As IntPtr
        Public window As IntPtr
        Public messageType As IntPtr
        Public format As Integer
        Public l0 As IntPtr, l1 As IntPtr, l2 As IntPtr, l3 As IntPtr, l4 As IntPtr
    End Structure

    ''' <summary>The names of the top-level windows on the display.</summary>
    Private Shared Function TopWindows(display As IntPtr) As Dictionary(Of IntPtr, String)
        Dim found As New Dictionary(Of IntPtr, String)
        Dim root, parent, children As IntPtr, count As Integer
        ' Only direct children of the root window are listed; children points at a C array of
        ' count window ids.
        XQueryTree(display, XDefaultRootWindow(display), root, parent, children, count)
        For i = 0 To count - 1
            ' Element i of that array sits i times the pointer size bytes in, e.g. byte 16 for i =
            ' 2 on a 64-bit system.
            Dim w = Marshal.ReadIntPtr(children, i * IntPtr.Size)
            Dim name As IntPtr
            ' Windows without a name are left out, since XFetchName then returns zero or a null
            ' name.
            If XFetchName(display, w, name) <> 0 AndAlso name <> IntPtr.Zero Then found(w) = Marshal.PtrToStringAnsi(name)
        Next
        Return found
    End Function

    Private Shared Sub CloseWindow(display As IntPtr, w As IntPtr)
        ' Type 33 is the X ClientMessage event; a WM_PROTOCOLS message whose first 32-bit datum is
        ' the WM_DELETE_WINDOW atom is the close request a window manager sends, so the program's
        ' own closing code runs.
        Dim ev As New XClientMessageEvent With {.type = 33, .window = w, .format = 32,
            .messageType = XInternAtom(display, "WM_PROTOCOLS", False),
            .l0 = XInternAtom(display, "WM_DELETE_WINDOW", False)}
        ' With propagation off and an empty event mask, the X server delivers the event to the
        ' client that created the window.
        XSendEvent(display, w, False, IntPtr.Zero, ev)
        ' Xlib buffers requests, so the flush sends the close now rather than at some later call.
        XFlush(display)
    End Sub

    Private Shared Function WaitForWindows(display As IntPtr, match As Func(Of String, Boolean), count As Integer) As List(Of IntPtr)
        ' Polls every half second for up to 90 seconds; it returns once at least count windows
        ' match, possibly more, and an empty list on timeout, so the caller's count assert reports
        ' the failure.
        Dim until = Date.Now.AddSeconds(90)
        Do
            Dim ws = TopWindows(display).Where(Function(kv) match(kv.Value)).Select(Function(kv) kv.Key).ToList()
            If ws.Count >= count Then Return ws
            Threading.Thread.Sleep(500)
        Loop While Date.Now < until
        Return New List(Of IntPtr)
    End Function

    Private Shared Function StartProgram(appData As String, ParamArray files As String()) As Process
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", files.Select(Function(f) """" & f & """"))) With {.UseShellExecute = False}
        ' Points AppData at the test's folder so the program's settings file lives there;
        ' environment entries only apply with UseShellExecute off.
        psi.EnvironmentVariables("AppData") = appData
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub J01_J02_J09_StartOpensTheNamedFilesAndQuitKeepsTheSessionForTheNextStart()
        Dim dir = TempDir()
        Dim a = Path.Combine(dir, "alpha.md"), b = Path.Combine(dir, "beta.md")
        File.WriteAllText(a, "# alpha")
        File.WriteAllText(b, "# beta")
        Dim appData = Path.Combine(dir, "appdata")
        Dim ini = Path.Combine(appData, "AlvaLia", "App", "App.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(ini))
        File.WriteAllText(ini, "[VersionCheck]" & vbCrLf & "AutoCheck=0" & vbCrLf)
        Dim display = XOpenDisplay(IntPtr.Zero)
        ' A null display name makes XOpenDisplay use the DISPLAY variable, so the test needs a
        ' running X server.
        Assert.NotEqual(IntPtr.Zero, display)

        ' J02: the first file opens in this window, the second in a new one.
        Dim first = StartProgram(appData, a, b)
        Dim windows = WaitForWindows(display, Function(n) n.EndsWith("Markdown Viewer"), 2)
        Assert.Equal(2, windows.Count)
        ' J09: closing the windows keeps the session.
        For Each w In windows
            CloseWindow(display, w)
        Next
        ' WaitForExit returns False after 60 seconds, so the process must quit once both windows
        ' were asked to close.
        Assert.True(first.WaitForExit(60000))
        Threading.Thread.Sleep(3000)
        Dim saved = File.ReadAllText(ini)
        ' Either file name passes, so the test does not depend on which window's close wrote the
        ' setting last.
        Assert.Matches("FilePath=.*(alpha|beta)\.md", saved)
        Assert.Contains("Editor.Visible=1", saved)

        ' J01: a start with no file restores the last one, which its own close keeps again.
        Dim lastFile = Regex.Match(saved, "FilePath=(.*)").Groups(1).Value.Trim()
        Dim second = StartProgram(appData)
        windows = WaitForWindows(display, Function(n) n.EndsWith("Markdown Viewer"), 1)
        Assert.Single(windows)
        Threading.Thread.Sleep(3000)
        CloseWindow(display, windows(0))
        Assert.True(second.WaitForExit(60000))
        ' lastFile was trimmed because '.' in the pattern stops at \n but takes the \r of a CRLF
        ' line end, e.g. "/tmp/x/alpha.md\r" becomes "/tmp/x/alpha.md".
        Assert.Contains("FilePath=" & lastFile, File.ReadAllText(ini))
    End Sub
End Class
