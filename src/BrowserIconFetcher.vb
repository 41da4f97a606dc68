Imports Microsoft.Win32

Namespace BRALATO
Friend Module BrowserIconFetcher

    ''' <summary>
    ''' http リンクに登録されているプログラム（既定のブラウザ）のパスを返す。
    ''' 見つからないときは ""。例外は出さない。
    ''' </summary>
    Public Function GetDefaultBrowserPath() As String
        Try
            Dim progId As String
            ' The ProgId under UserChoice names the class whose open command launches http links.
            Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\http\UserChoice")
                If key Is Nothing Then Return ""
                progId = TryCast(key.GetValue("ProgId"), String)
            End Using
            If String.IsNullOrEmpty(progId) Then Return ""

            Dim command As String
            Using key = Registry.ClassesRoot.OpenSubKey(progId & "\shell\open\command")
                If key Is Nothing Then Return ""
                ' The default, unnamed value holds the full command line.
                command = TryCast(key.GetValue(""), String)
            End Using
            If String.IsNullOrEmpty(command) Then Return ""

            ' 例: "C:\Program Files\...\msedge.exe" --single-argument %1
            command = command.Trim()
            ' A quoted command returns the text between the first pair of quotes. A lone opening
            ' quote returns everything after it.
            If command.StartsWith("""") Then
                Dim endQuote As Integer = command.IndexOf(""""c, 1)
                If endQuote < 0 Then Return command.Substring(1)
                Return command.Substring(1, endQuote - 1)
            End If
            ' Unquoted commands are cut just after the first ".exe", ignoring case, so paths with
            ' spaces survive; for example, C:\App Dir\b.exe %1 gives C:\App Dir\b.exe.
            Dim exeEnd As Integer = command.IndexOf(".exe", StringComparison.OrdinalIgnoreCase)
            If exeEnd >= 0 Then Return command.Substring(0, exeEnd + 4)
            ' With no ".exe", the first space-separated token is taken.
            Return command.Split(" "c)(0)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' プログラムのアイコンを返す。取れないときは例外（呼び出し側で代わりのアイコンにする）。
    ''' </summary>
    Public Function GetAppIcon(path As String) As Icon
        ' Failures such as an empty or missing path propagate as exceptions.
        Return Icon.ExtractAssociatedIcon(path)
    End Function

End Module
End Namespace
