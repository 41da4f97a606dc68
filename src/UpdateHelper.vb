' Stores the update-check interval in the ini file and decides from the last-check timestamp
' whether a check is due; IsVersionCheckDue takes a day count like GetUpdateCycle's result. It
' also downloads a page and extracts a version and a date from its HTML.
Namespace BRALATO
Module UpdateHelper
    Public Const MAX_CYCLE_DAYS As Integer = 30

    ''' <summary>
    ''' 設定ファイルからバージョンチェック周期を取得する。
    ''' </summary>
    Public Function GetUpdateCycle() As Integer
        Dim iniPath As String = IniFileUtil.GetIniPath()
        Dim raw As String = IniFileUtil.GetIniData(iniPath, "VersionCheck", "CycleDays", "1")
        Dim val As Integer = 1
        ' Bad stored values read as 1, so "0", "45" and "abc" all give 1, whereas SaveUpdateCycle
        ' clamps 45 to 30.
        If Integer.TryParse(raw, val) Then
            If (val < 1) OrElse (val > MAX_CYCLE_DAYS) Then
                val = 1
            End If
        Else
            val = 1
        End If
        Return val
    End Function

    ''' <summary>
    ''' 設定ファイルにバージョンチェック周期を保存する。
    ''' </summary>
    Public Sub SaveUpdateCycle(days As Integer)
        days = Math.Max(1, Math.Min(days, MAX_CYCLE_DAYS))
        Dim iniPath As String = IniFileUtil.GetIniPath()
        IniFileUtil.SetIniData(iniPath, "VersionCheck", "CycleDays", days.ToString())
    End Sub

    ''' <summary>
    ''' バージョンチェックの実行要否を返します。
    ''' </summary>
    ''' <param name="iCycleDays">バージョンチェック周期(日)</param>
    ''' <returns>実行する=True 実行しない=False</returns>
    Public Function IsVersionCheckDue(iCycleDays As Integer) As Boolean
        Dim ret As Boolean = False
        Dim lastchecked As DateTime
        ' A missing key yields the parseable MinValue text and so is always due; text in another
        ' format fails parsing and is due too.
        If DateTime.TryParseExact(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "VersionCheck", "LastCheckedAt", DateTime.MinValue.ToString("yyyy/MM/dd HH:mm:ss")), "yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, lastchecked) Then
            ' Days truncates, so with a cycle of 1 a check made 23 hours ago is not yet due.
            If Date.Now.Subtract(lastchecked).Days >= iCycleDays Then
                ret = True
            End If
        Else
            ret = True
        End If
        Return ret
    End Function
    Public Async Function GetVectorHtmlAsync(url As String) As Task(Of String)
        Using client As New System.Net.Http.HttpClient()
            Return Await client.GetStringAsync(url)
        End Using
    End Function
    Public Function ParseVersionAndDate(html As String) As (String, String)
        ' Each pattern takes its own first match, so the date is the first "dddd.dd.dd" anywhere
        ' in the page; a miss gives an empty string.
        Dim versionMatch = System.Text.RegularExpressions.Regex.Match(html, "<span class=""version"">([\d\.]+)</span>")
        Dim dateMatch = System.Text.RegularExpressions.Regex.Match(html, "(\d{4}\.\d{2}\.\d{2})")

        Dim version As String = If(versionMatch.Success, versionMatch.Groups(1).Value, "")
        Dim releaseDate As String = If(dateMatch.Success, dateMatch.Groups(1).Value, "")

        Return (version, releaseDate)
    End Function
End Module
End Namespace
