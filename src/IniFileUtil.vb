' Reads and edits INI-style text files with case-insensitive section and key names, and locates
' this application's own settings file under AppData. Each reader and writer calls DetectEncoding,
' reads the whole file into lines and works on them in memory. Writers then pass the list through
' TrimEmptyLinesStrict and write the whole file back in the detected encoding, so the layout is
' normalised on every write. A trimmed line of the form [name] starts a section, lines starting
' with ';' are comments, and a key is the trimmed text before the first '='. SetIniDataSafe wraps
' SetIniData in a named mutex so that writers to a file of the same name take turns, and
' GetIniPath caches its result in strIniPath so its folder work runs once.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace BRALATO
Friend Module IniFileUtil
    ''' <summary>
    ''' Cache for GetIniPath: Nothing until the first call, and afterwards the full path of the .ini
    ''' file.
    ''' </summary>
    Private strIniPath As String = Nothing

    ''' <summary>
    ''' INIファイルから値を取得する
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="key">キー名</param>
    ''' <param name="defaultValue">見つからない場合の初期値</param>
    ''' <returns>取得した値。見つからない場合は初期値を返す</returns>
    Public Function GetIniData(filePath As String, section As String, key As String, Optional defaultValue As String = "") As String
        ' ファイルが存在しない場合は初期値を返す
        If Not File.Exists(filePath) Then
            ' A missing file is treated like a missing key, so callers need no existence check of
            ' their own.
            Return defaultValue
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = DetectEncoding(filePath)
        Dim lines As String() = File.ReadAllLines(filePath, encoding)
        ' Lines before the first header belong to the section named "" and so match only when
        ' section is empty. The first matching key wins, and later duplicates are never reached.
        Dim currentSection As String = ""

        For Each line As String In lines
            Dim trimmedLine As String = line.Trim()

            ' コメント行は無視
            If trimmedLine.StartsWith(";") OrElse trimmedLine = "" Then
                Continue For
            End If

            ' セクション行かチェック
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' Header text is trimmed inside the brackets, so '[ Main ]' matches the section
                ' name 'main'.
                currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
            ElseIf String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                ' キー・値行のチェック
                Dim parts As String() = trimmedLine.Split({"="c}, 2)
                If parts.Length = 2 AndAlso String.Equals(parts(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    ' The value is trimmed, so surrounding spaces cannot be stored and read back;
                    ' quotes are returned as they stand.
                    Return parts(1).Trim()
                End If
            End If
        Next

        ' 見つからない場合は初期値を返す
        Return defaultValue
    End Function

    ''' <summary>
    ''' INIファイルに値を書き込む
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="key">キー名</param>
    ''' <param name="value">設定する値</param>
    ''' <returns>書き込みが成功したら True、失敗したら False</returns>
    Public Function SetIniData(filePath As String, section As String, key As String, value As String) As Boolean
        ' ディレクトリが存在しない場合は作成
        Dim dirPath As String = Path.GetDirectoryName(filePath)
        ' GetDirectoryName returns an empty string for a bare file name, which means the current
        ' folder and needs no creation.
        If Not String.IsNullOrEmpty(dirPath) AndAlso Not Directory.Exists(dirPath) Then
            Directory.CreateDirectory(dirPath)
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = If(File.Exists(filePath), DetectEncoding(filePath), Encoding.Unicode)

        Dim lines As New List(Of String)()
        If File.Exists(filePath) Then
            lines.AddRange(File.ReadAllLines(filePath, encoding))
        End If

        ' sectionIndex is the header line of the target section; keyInsertIndex is the last line
        ' of that section, which is the line just before the next header, or -1 when no next
        ' header was found.
        Dim sectionIndex As Integer = -1
        Dim keyInsertIndex As Integer = -1
        Dim currentSection As String = ""

        ' セクション範囲とキー挿入位置を特定
        For i As Integer = 0 To lines.Count - 1
            Dim trimmedLine As String = lines(i).Trim()

            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                    ' A header was reached while inside the target section, so the line before it
                    ' closes the target's range.
                    keyInsertIndex = i - 1 ' 前セクションの最後の行
                End If
                currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()

                If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                    sectionIndex = i
                End If
            End If
        Next

        ' 該当セクションがファイル末尾にある場合の補正
        If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
            ' No later header ended the target section, so its range runs to the last line of the
            ' file.
            keyInsertIndex = lines.Count - 1
        End If

        Dim keyReplaced As Boolean = False

        ' キー書き込みまたは更新
        If sectionIndex >= 0 Then
            For i As Integer = sectionIndex + 1 To If(keyInsertIndex >= 0, keyInsertIndex, lines.Count - 1)
                Dim trimmedLine As String = lines(i).Trim()
                ' The key is matched as GetIniData reads it: the name before the first '=',
                ' trimmed. Comment and blank lines are never matched.
                If Not trimmedLine.StartsWith(";") AndAlso trimmedLine.Contains("=") AndAlso String.Equals(trimmedLine.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    ' The whole line is rebuilt as key=value with the caller's spelling of the
                    ' key, so indentation, spaces around '=' and the old key's case are not kept.
                    lines(i) = key & "=" & value
                    keyReplaced = True
                    Exit For
                End If
            Next
        End If

        ' キーが見つからなかった場合は追加
        If Not keyReplaced Then
            If sectionIndex >= 0 Then
                ' Inserting after keyInsertIndex puts the new key after any trailing blank line of
                ' the section; TrimEmptyLinesStrict then moves the blank back before the next
                ' header. In the example above, key z becomes [A], x=1, z=3, blank, [B], y=2.
                Dim insertPos As Integer = If(keyInsertIndex >= 0, keyInsertIndex + 1, lines.Count)
                lines.Insert(insertPos, key & "=" & value)
            Else
                ' セクションが見つからなければファイル末尾に追加
                If lines.Count > 0 AndAlso lines.Last().Trim() <> "" Then
                    ' This separator before the new header matches what TrimEmptyLinesStrict would
                    ' insert anyway.
                    lines.Add("")
                End If
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            End If
        End If

        ' セクション間に空行を確実に挟む
        lines = TrimEmptyLinesStrict(lines)

        ' ファイルに書き込む
        File.WriteAllLines(filePath, lines, encoding)

        ' True is returned whenever no exception escapes; IO errors propagate to the caller rather
        ' than turning into False.
        Return True
    End Function

    ''' <summary>
    ''' 排他制御付き SetIniData
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="key">キー名</param>
    ''' <param name="value">設定する値</param>
    ''' <returns>書き込みが成功したら True、失敗したら False</returns>
    Public Function SetIniDataSafe(filePath As String, section As String, key As String, value As String) As Boolean
        ' 使用するファイル名に基づいて Mutex 名を作成
        Dim mutexName As String = "Global\IniWriteMutex_" & Path.GetFileName(filePath)

        ' The name is built from the file name alone, so files with the same name in different
        ' folders share one lock. The Global\ prefix makes the mutex visible across sessions on
        ' Windows, and opening a name that already exists joins that mutex.
        Dim mutex As New Mutex(False, mutexName)
        Dim result As Boolean = False
        Try
            ' 排他ロックを取得（5秒以内に取得できなければ失敗）
            If mutex.WaitOne(5000) Then
                ' Any exception from SetIniData is caught below and leaves result False.
                result = SetIniData(filePath, section, key, value)
            End If
        Catch ex As Exception
            ' エラー発生時は失敗として扱う
        Finally
            Try
                ' ReleaseMutex throws when this thread does not own the mutex, as after a
                ' timed-out wait; the catch absorbs that so Dispose still runs.
                mutex.ReleaseMutex()
            Catch ex As Exception
                ' ロック解放時のエラーは無視
            End Try
            mutex.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' INIファイルからキーを削除する
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="key">キー名</param>
    Public Sub DelIniKey(filePath As String, section As String, key As String)
        ' ファイルが存在しない場合は処理を終了
        If Not File.Exists(filePath) Then
            Exit Sub
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = DetectEncoding(filePath)
        Dim lines As New List(Of String)(File.ReadAllLines(filePath, encoding))
        Dim indicesToRemove As New List(Of Integer)()
        Dim sectionIndex As Integer = -1
        ' withinSection turns on at every header naming the target and off at any other header, so
        ' the key is removed from every block of that section, not only the first.
        Dim withinSection As Boolean = False

        ' ファイルを読み込み、対象のキーを検索して削除対象のインデックスを保存する
        For i As Integer = 0 To lines.Count - 1
            Dim trimmedLine As String = lines(i).Trim()

            ' セクション行かチェック
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                Dim sectionName As String = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                If String.Equals(sectionName, section, StringComparison.OrdinalIgnoreCase) Then
                    withinSection = True
                    sectionIndex = i
                Else
                    withinSection = False ' 別のセクションになった場合
                End If
            ElseIf withinSection AndAlso Not trimmedLine.StartsWith(";") AndAlso trimmedLine.Contains("=") AndAlso String.Equals(trimmedLine.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                ' The match rule is the one SetIniData uses: the trimmed text before the first
                ' '=', with comment lines excluded. Every matching line is collected, so duplicate
                ' keys all go.
                indicesToRemove.Add(i)
            End If
        Next

        ' 削除対象のインデックスを降順にしてリストから削除
        If indicesToRemove.Count > 0 Then
            ' Removing from the highest index down keeps the lower, still pending indices valid;
            ' the list is collected in ascending order and Sort keeps it that way.
            indicesToRemove.Sort()
            For i As Integer = indicesToRemove.Count - 1 To 0 Step -1
                lines.RemoveAt(indicesToRemove(i))
            Next
        End If

        ' セクションが空になった場合、セクションも削除
        If sectionIndex >= 0 Then
            Dim hasKeys As Boolean = False
            ' Scans from the header up to the next header for a remaining key line; comments and
            ' blank lines do not count, so a section holding only comments is treated as empty.
            For i As Integer = sectionIndex + 1 To lines.Count - 1
                Dim trimmedLine As String = lines(i).Trim()
                If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                    Exit For
                End If
                If Not trimmedLine.StartsWith(";") AndAlso trimmedLine <> "" AndAlso trimmedLine.Contains("=") Then
                    hasKeys = True
                    Exit For
                End If
            Next

            If Not hasKeys Then
                ' The header is found again by name and the first matching one is removed; only
                ' the header line goes, and any comment lines of the section are kept.
                For i As Integer = 0 To lines.Count - 1
                    Dim trimmedLine As String = lines(i).Trim()
                    If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                        Dim sectionName As String = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                        If String.Equals(sectionName, section, StringComparison.OrdinalIgnoreCase) Then
                            lines.RemoveAt(i)
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        lines = TrimEmptyLinesStrict(lines)

        ' 更新された内容をファイルに書き込む
        File.WriteAllLines(filePath, lines, encoding)
    End Sub

    ''' <summary>
    ''' INIファイルからセクションを削除する
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    Public Sub DelIniSection(filePath As String, section As String)
        ' ファイルが存在しない場合は処理を終了
        If Not File.Exists(filePath) Then
            Exit Sub
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = DetectEncoding(filePath)
        Dim lines As New List(Of String)(File.ReadAllLines(filePath, encoding))
        Dim withinSection As Boolean = False

        ' ファイルを先頭から読み込み、指定されたセクションを検索して削除する
        Dim i As Integer = 0
        ' Removing at i shifts the next line into position i, so i only advances when a line is
        ' kept. Lines before the first header are kept. Example: [A], a=1, [B], b=2, [A], c=3 with
        ' section A leaves [B], b=2.
        While i < lines.Count
            Dim trimmedLine As String = lines(i).Trim()

            ' セクション行かチェック
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' セクション名が一致するかを確認
                Dim sectionName As String = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                ' Every header resets the flag, so a block ends at the next header with a
                ' different name, and each block with the target name is removed.
                withinSection = String.Equals(sectionName, section, StringComparison.OrdinalIgnoreCase)
            End If

            ' 指定されたセクションの範囲内であれば削除
            If withinSection Then
                lines.RemoveAt(i)
            Else
                i += 1
            End If
        End While

        lines = TrimEmptyLinesStrict(lines)

        ' 更新された内容をファイルに書き込む
        File.WriteAllLines(filePath, lines, encoding)
    End Sub

    ''' <summary>
    ''' ファイルの文字コードを自動判定する関数
    ''' </summary>
    ''' <param name="filePath">ファイルのパス</param>
    ''' <returns>判定された文字コード</returns>
    Private Function DetectEncoding(filePath As String) As Encoding
        ' バイナリデータを読み込む
        Dim fileBytes As Byte() = File.ReadAllBytes(filePath)

        ' BOMチェックでUTF-8を判定
        If fileBytes.Length >= 3 AndAlso fileBytes(0) = &HEF AndAlso fileBytes(1) = &HBB AndAlso fileBytes(2) = &HBF Then
            Return Encoding.UTF8 ' UTF-8 (BOM付き)
        End If

        ' ファイル先頭のBOMバイトでUTF-32およびUTF-16を確認
        If fileBytes.Length >= 4 Then
            ' The UTF-32 little-endian mark begins with the UTF-16 little-endian mark, so it is
            ' tested first; otherwise such files would be read as UTF-16.
            If fileBytes(0) = &HFF AndAlso fileBytes(1) = &HFE AndAlso fileBytes(2) = &H0 AndAlso fileBytes(3) = &H0 Then
                Return Encoding.UTF32 ' UTF-32 (Little Endian)
            ElseIf fileBytes(0) = &H0 AndAlso fileBytes(1) = &H0 AndAlso fileBytes(2) = &HFE AndAlso fileBytes(3) = &HFF Then
                ' The arguments select big-endian byte order with a byte order mark.
                Return New UTF32Encoding(True, True) ' UTF-32 (Big Endian)
            End If
        End If

        If fileBytes.Length >= 2 Then
            If fileBytes(0) = &HFF AndAlso fileBytes(1) = &HFE Then
                Return Encoding.Unicode ' UTF-16 (Little Endian)
            ElseIf fileBytes(0) = &HFE AndAlso fileBytes(1) = &HFF Then
                Return Encoding.BigEndianUnicode ' UTF-16 (Big Endian)
            End If
        End If

        ' UTF-8 (BOMなし)の確認
        ' 一部のバイトシーケンスは UTF-8 に固有のため、システムの既定文字コードと異なる可能性を評価
        Try
            ' Invalid UTF-8 sequences decode to replacement characters, which encode back to
            ' different bytes, so an exact round trip shows the data is valid UTF-8. Pure ASCII
            ' and an empty file also pass and are treated as UTF-8.
            Dim utf8Text As String = Encoding.UTF8.GetString(fileBytes)
            If Encoding.UTF8.GetBytes(utf8Text).SequenceEqual(fileBytes) Then
                Return Encoding.UTF8
            End If
        Catch
            ' UTF-8 の判別に失敗した場合は次のステップに進む
        End Try

        ' デフォルトで Shift_JIS を返す
        Return Encoding.GetEncoding(932)
    End Function

    ''' <summary>
    ''' セクション全体を取得する関数
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <returns>セクションのリスト</returns>
    Public Function GetIniSections(filePath As String) As List(Of String)
        Dim sections As New List(Of String)()

        ' ファイルが存在しない場合は空のリストを返す
        If Not File.Exists(filePath) Then
            Return sections
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = DetectEncoding(filePath)
        Dim lines As String() = File.ReadAllLines(filePath, encoding)

        For Each line As String In lines
            Dim trimmedLine As String = line.Trim()

            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                Dim newSection As String = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()

                ' 新しいセクションが既存のセクションと重複していない場合に追加
                If Not sections.Exists(Function(s) String.Equals(s, newSection, StringComparison.OrdinalIgnoreCase)) Then
                    sections.Add(newSection)
                End If
            End If
        Next

        Return sections
    End Function

    ''' <summary>
    ''' 指定されたセクション内のキー一覧を取得する
    ''' </summary>
    ''' <param name="filePath">INIファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <returns>キーのリスト</returns>
    Public Function GetIniKeys(filePath As String, section As String) As List(Of String)
        Dim keys As New List(Of String)()

        ' ファイルが存在しない場合は空のリストを返す
        If Not File.Exists(filePath) Then
            Return keys
        End If

        ' 文字コードを自動判定してファイル読み込み
        Dim encoding As Encoding = DetectEncoding(filePath)
        Dim lines As String() = File.ReadAllLines(filePath, encoding)
        ' Keys before the first header are listed only when section is empty.
        Dim currentSection As String = ""

        For Each line As String In lines
            Dim trimmedLine As String = line.Trim()

            ' セクション行をチェック
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
            ElseIf String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                ' キー=値行をチェック（コメント行は GetIniData と同じく読み飛ばす）
                If trimmedLine.Contains("=") AndAlso Not trimmedLine.StartsWith(";") Then
                    Dim parts As String() = trimmedLine.Split({"="c}, 2)
                    Dim key As String = parts(0).Trim()

                    ' キーが既存のキーと重複していない場合に追加
                    If Not keys.Exists(Function(k) String.Equals(k, key, StringComparison.OrdinalIgnoreCase)) Then
                        keys.Add(key)
                    End If
                End If
            End If
        Next

        Return keys
    End Function

    ''' <summary>
    ''' 先頭・末尾の空行を削除する関数
    ''' </summary>
    ''' <param name="lines">ファイルの行リスト</param>
    ''' <returns>正規化された行リスト</returns>
    Private Function TrimEmptyLines(lines As List(Of String)) As List(Of String)
        ' Works on a copy, so the caller's list is unchanged; only blank or whitespace-only lines
        ' at the very start and end go, and inner blank lines stay.
        Dim newLines As New List(Of String)(lines)

        ' ファイルの先頭や末尾に不要な空行を削除
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(0))
            newLines.RemoveAt(0)
        End While
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(newLines.Count - 1))
            newLines.RemoveAt(newLines.Count - 1)
        End While

        Return newLines
    End Function

    ''' <summary>
    ''' INIファイルのパスを返す
    ''' </summary>
    ''' <returns>INIファイルのパス</returns>
    Public Function GetIniPath() As String
        ' INIファイルのパス取得済みならそれを使う
        If String.IsNullOrEmpty(strIniPath) Then
            ' The path is built from AppData, a fixed vendor folder, the assembly name, and
            ' finally the assembly name with '.ini'.
            Dim appData As String = Environment.GetEnvironmentVariable("AppData")
            Dim appName As String = My.Application.Info.AssemblyName
            Dim subName As String = "" ' サブフォルダ名は使用しない

            ' 新しいパス
            strIniPath = Path.Combine(appData, "AlvaLia", appName)
            ' oldDir is the earlier location directly under AppData. Its contents are moved only
            ' while the new folder does not yet exist, so the move runs at most once.
            Dim oldDir As String = Path.Combine(appData, appName)

            ' 旧パスが存在し、新しいパスが存在しない場合にファイルを移動
            If Not Directory.Exists(strIniPath) AndAlso Directory.Exists(oldDir) Then
                MoveDirectoryContents(oldDir, strIniPath)

                ' 移動後に旧フォルダが残っていれば削除を試みる
                If Directory.Exists(oldDir) Then
                    Try
                        ' A non-recursive Delete fails on a folder that is not empty; the catch
                        ' lets GetIniPath carry on.
                        Directory.Delete(oldDir)
                    Catch ex As Exception
                        ' 削除失敗しても無視（例：他プロセスが使用中）
                    End Try
                End If
            End If

            If Not Directory.Exists(strIniPath) Then
                Directory.CreateDirectory(strIniPath)
            End If
            ' subName is empty, so this branch does not run and the file sits directly in the
            ' application folder.
            If subName.Length > 0 Then
                strIniPath = Path.Combine(strIniPath, subName)
                If Not Directory.Exists(strIniPath) Then
                    Directory.CreateDirectory(strIniPath)
                End If
            End If

            strIniPath = Path.Combine(strIniPath, appName & ".ini")
            ' From here strIniPath names the file itself; a blank first line is removed before any
            ' reader sees the file.
            RemoveLeadingBlankLine(strIniPath)

            ' appID ファイルを作成（存在しない場合のみ）
            Dim appIdPath As String = Path.GetDirectoryName(strIniPath)
            ' The .appid file sits beside the ini and holds GetAppId's value plus a newline in
            ' UTF-16; it is written once and not refreshed.
            appIdPath = Path.Combine(appIdPath, My.Application.Info.AssemblyName & ".appid")
            If Not File.Exists(appIdPath) Then
                File.WriteAllText(appIdPath, GetAppId() & Environment.NewLine, Encoding.Unicode)
            End If
        End If

        Return strIniPath
    End Function

    ''' <summary>
    ''' 先頭行が空白なら削除する
    ''' </summary>
    ''' <param name="path"></param>
    Private Sub RemoveLeadingBlankLine(path As String)
        If Not File.Exists(path) Then
            Return
        End If

        Dim lines As New List(Of String)
        Dim enc As Encoding

        ' The file is read and written back in the encoding the other readers detect, so a
        ' Shift_JIS or UTF-16 file stays as it is.
        Using sr As New StreamReader(path, DetectEncoding(path), True)
            enc = sr.CurrentEncoding
            Dim l As String
            While Not sr.EndOfStream
                l = sr.ReadLine
                lines.Add(l)
            End While
        End Using

        ' Only one leading blank line is removed per call, and the file is rewritten only when
        ' that happens; StreamWriter ends every line, the last one included, with a newline.
        If lines.Count > 0 AndAlso String.IsNullOrWhiteSpace(lines(0)) Then
            lines.RemoveAt(0)

            Using sw As New StreamWriter(path, False, enc)
                For Each l As String In lines
                    sw.WriteLine(l)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' セクション間が空白１行になるようにする
    ''' </summary>
    ''' <param name="lines"></param>
    ''' <returns></returns>
    Private Function TrimEmptyLinesStrict(lines As List(Of String)) As List(Of String)
        ' Rebuilds the list: every blank line is dropped, trailing spaces are cut, and one blank
        ' line is put before each header that follows a key or comment. A header directly after
        ' another header gets no blank because afterSection stays True. Example: [A], blank,
        ' blank, x=1, [B] becomes [A], x=1, blank, [B].
        Dim result As New List(Of String)
        Dim afterSection As Boolean = False

        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i)
            Dim trimmed As String = line.TrimEnd()

            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' セクション開始時に、直前が空行でなければ空行を1つ挿入
                If Not afterSection AndAlso result.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(result(result.Count - 1)) Then
                    result.Add("")
                End If
                result.Add(trimmed)
                afterSection = True
            ElseIf Not String.IsNullOrWhiteSpace(trimmed) Then
                ' 空行はスキップ（複数空行をまとめる）
                result.Add(trimmed)
                afterSection = False
            End If
        Next

        ' 先頭・末尾の空行を削除
        While result.Count > 0 AndAlso String.IsNullOrWhiteSpace(result(0))
            result.RemoveAt(0)
        End While
        While result.Count > 0 AndAlso String.IsNullOrWhiteSpace(result(result.Count - 1))
            result.RemoveAt(result.Count - 1)
        End While

        Return result
    End Function

    ''' <summary>
    ''' ディレクトリと中身を移動する
    ''' </summary>
    ''' <param name="oldPath"></param>
    ''' <param name="newPath"></param>
    Private Sub MoveDirectoryContents(oldPath As String, newPath As String)
        If Not Directory.Exists(newPath) Then
            Directory.CreateDirectory(newPath)
        End If

        ' 直下のファイルを移動
        For Each srcFile As String In Directory.GetFiles(oldPath)
            Dim destFile As String = Path.Combine(newPath, Path.GetFileName(srcFile))
            ' File.Move does not overwrite, so a file of the same name already at the destination
            ' raises an exception that passes up through GetIniPath.
            File.Move(srcFile, destFile)
        Next

        ' 直下のサブフォルダを再帰的に移動
        For Each subDir As String In Directory.GetDirectories(oldPath)
            Dim destSubDir As String = Path.Combine(newPath, Path.GetFileName(subDir))
            ' Each subfolder is emptied by the recursive call and then deleted recursively, which
            ' also clears empty folders left inside it; oldPath itself is left for the caller to
            ' remove.
            MoveDirectoryContents(subDir, destSubDir) ' 再帰移動
            Directory.Delete(subDir, True) ' 元のサブフォルダを削除
        Next
    End Sub

    ''' <summary>
    ''' アプリケーションのID(短いハッシュ)を返す
    ''' </summary>
    ''' <returns></returns>
    Private Function GetAppId() As String
        ' The input is the assembly name plus a fixed suffix, so the id is the same on every run
        ' and machine for a given assembly name.
        Dim input As String = My.Application.Info.AssemblyName & ":{D70997F0-5152-4C32-83E6-DC6C9D9985C3}"

        Using sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = sha256.ComputeHash(inputBytes)
            ' SHA-256 yields 32 bytes, which become 64 lowercase hex digits once BitConverter's
            ' dashes are removed.
            Dim hashString As String = BitConverter.ToString(hashBytes).Replace("-", "").ToLower()
            Dim hashParts As New List(Of String)

            ' 8文字ずつに分割（JavaScriptの match(/.{1,8}/g) に相当）
            For i As Integer = 0 To hashString.Length - 1 Step 8
                hashParts.Add(hashString.Substring(i, Math.Min(8, hashString.Length - i)))
            Next

            Return String.Join("-", hashParts)
        End Using
    End Function
End Module
End Namespace
