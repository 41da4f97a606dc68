' Reads and rewrites INI-style text files line by line, keeping each file in the encoding
' DetectEncoding picks from its byte-order mark or content. Every lookup rescans the whole file: a
' line trimmed to "[name]" opens a section, and section and key names compare case-insensitively.
' The writers SetIniData, DelIniKey and DelIniSection load all lines into a list, edit it, pass it
' through TrimEmptyLinesStrict and write the whole file back, so blank lines are normalised on
' every write. GetIniPath builds the settings file path once and caches it in strIniPath.
' SetIniDataSafe runs SetIniData under a named mutex shared between processes.
Imports System.IO
Imports System.IO.File
Imports System.Text

Namespace BRALATO
Module IniControl

    ''' <summary>
    ''' Cached result of GetIniPath: Nothing until its first call, after which the path is returned
    ''' without checking the folders again.
    ''' </summary>
    Private strIniPath As String = Nothing

    ''' <summary>
    ''' iniのデータを返す
    ''' iniFilePath　:iniのパス
    ''' section　:読み込みたいiniデータのSection名　※大文字小文字の区別無し
    ''' key　:読み込みたいiniデータのkey　※大文字小文字の区別無し
    ''' defaultValue -> データファイルが存在しない、データが存在しないときに返す値
    '''                 省略しない場合や、defaultValueで指定されたのが ""　（かヌル)　ならば "" が返される
    ''' </summary>
    ''' <param name="filePath">iniのパス</param>
    ''' <param name="section">読み込みたいiniデータのSection名 ※大文字小文字の区別無し</param>
    ''' <param name="key">読み込みたいiniデータのkey ※大文字小文字の区別無し</param>
    ''' <param name="defaultValue">データファイルが存在しない、データが存在しないときに返す値。省略しない場合や、defaultValueで指定されたのが "" （かヌル)ならば "" が返される</param>
    ''' <returns></returns>
    Public Function GetIniData(ByVal filePath As String,
                               ByVal section As String,
                               ByVal key As String,
                               Optional ByVal defaultValue As String = "") As String

        ' ファイルが存在しない場合は default value を返す
        If Not File.Exists(filePath) Then
            ' A missing file is not created here; the caller's default comes back unchanged.
            Return defaultValue
        End If

        ' ファイルが存在する場合

        ' エンコードを自動判別
        Dim encoding As Text.Encoding = DetectEncoding(filePath)

        ' ファイル内容を読み込み
        Dim lines As String() = File.ReadAllLines(filePath, encoding)

        ' セクション名をキーから取り出し、対象のセクションだったら
        ' そのセクション中のkeyを探す。
        '
        ' keyが見つかればその値を返し、
        ' セクション内にkeyが見つからなければ、defaultvalueを返す
        ' セクションが見つからない場合は default value を返す

        Dim currentSection As String = ""
        ' Scans top to bottom and returns the first match. Example: with [App], Size=1, [app],
        ' Size=2, GetIniData(path, "APP", "size") returns "1".
        For Each line In lines
            Dim trimmedLine As String = line.Trim()

            ' コメントまたは空行スキップ
            If trimmedLine.StartsWith(";") OrElse trimmedLine = "" Then
                Continue For
            End If

            ' セクション定義
            If trimmedLine.StartsWith("[") AndAlso trimmedLine.EndsWith("]") Then
                ' Inner text is trimmed, so "[ App ]" names section "App". Lines before any header
                ' belong to section "", which matches only when section is passed as "".
                currentSection = trimmedLine.Substring(1, trimmedLine.Length - 2).Trim()
                Continue For
            End If

            ' 対象セクションなら key をチェック
            If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                ' Splitting into at most two parts keeps later "=" signs in the value: "Url = a=b"
                ' gives key "Url" and value "a=b". Lines without "=" are ignored.
                Dim parts As String() = trimmedLine.Split("="c, 2)
                If parts.Length = 2 Then
                    If String.Equals(parts(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        ' Only surrounding spaces are removed; quotes or a trailing ";" note after
                        ' the value are returned as part of it.
                        Return parts(1).Trim()
                    End If
                End If
            End If
        Next

        ' 該当キーがない場合は default を返す
        Return defaultValue

    End Function

    ''' <summary>
    ''' 指定された INI ファイルに、指定セクション/キーへ指定のデータを追記する。
    ''' ファイルがない場合はファイルを新規作成。
    ''' セクションがない場合は新規作成。
    ''' キーがない場合は新規作成し、ある場合は値を上書き。
    ''' </summary>
    ''' <param name="filePath">INI ファイルのパス</param>
    ''' <param name="section">書き込み先のセクション名</param>
    ''' <param name="key">書き込み先のキー</param>
    ''' <param name="value">書き込む値</param>
    ''' <returns>保存成功なら True、失敗なら False</returns>
    Public Function SetIniData(ByVal filePath As String,
                               ByVal section As String,
                               ByVal key As String,
                               ByVal value As String) As Boolean


        ' 1. ファイルが既存の場合はエンコードを自動判別
        '    新規の場合は Unicode (UTF-16) を採用
        ' デフォルト Unicode = UTF16LE
        Dim encoding As System.Text.Encoding =
            If(File.Exists(filePath), DetectEncoding(filePath), System.Text.Encoding.Unicode)

        ' 2. ファイル内容を読み込み、List(Of String) にする
        '    存在しない場合は空リストからスタート
        Dim lines As New List(Of String)
        If File.Exists(filePath) Then
            lines.AddRange(File.ReadAllLines(filePath, encoding))
        End If

        ' 3. セクション/キーを探し、なければ追記し、あれば更新する
        '   (a) セクション位置を探す
        '   (b) セクションがあればキー部分を更新 or 末尾に追記
        '   (c) セクションがなければ新規追加

        ' セクション開始行とセクション終端のインデックス
        Dim sectionStartIndex As Integer = -1
        ' After the scan, sectionStartIndex holds the last header with the target name, and
        ' sectionEndIndex holds the line before the next header, or the last line when the file
        ' ends inside that section. Edits therefore go to the last block with that name.
        Dim sectionEndIndex As Integer = -1
        Dim currentSection As String = ""

        ' まずセクションの開始・終了を特定
        ' すなわち「[...]」間を探す
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                    ' 前にあったセクションが目的セクションなら終端として i-1 を設定
                    sectionEndIndex = i - 1
                End If
                ' 新しいセクション
                currentSection = line.Substring(1, line.Length - 2).Trim()
                If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                    sectionStartIndex = i
                End If
            End If
        Next
        ' 末尾まで行って終わった場合、末尾を終端として設定
        If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
            sectionEndIndex = lines.Count - 1
        End If

        ' セクションが見つかった場合
        Dim foundKey As Boolean = False
        If sectionStartIndex >= 0 Then
            For i As Integer = sectionStartIndex + 1 To If(sectionEndIndex >= 0, sectionEndIndex, lines.Count - 1)
                Dim trimmedLine As String = lines(i).Trim()
                ' コメント行/空行はスキップ
                If trimmedLine.StartsWith(";") OrElse trimmedLine = "" Then
                    Continue For
                End If
                ' key チェック (例: key=value の行)
                If trimmedLine.Contains("=") AndAlso String.Equals(trimmedLine.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    ' 既存の key が見つかったので更新
                    lines(i) = key & "=" & value
                    ' Only lines whose name before the first "=", trimmed, is the key, case
                    ' ignored, reach here, as GetIniData reads them. The whole line is replaced,
                    ' dropping any indentation and spacing.
                    foundKey = True
                    ' Only the first matching line is rewritten; later duplicates of the key in
                    ' the same block stay as they were.
                    Exit For
                End If
            Next

            ' key がセクション内に無い場合は末尾に新規追記
            If Not foundKey Then
                ' The new key goes right after the block's last line, even if that line is blank
                ' or a comment; TrimEmptyLinesStrict later drops the blank lines in between.
                Dim insertPos As Integer = If(sectionEndIndex >= 0, sectionEndIndex + 1, lines.Count)
                lines.Insert(insertPos, key & "=" & value)
            End If

        Else
            ' セクション自体が見つからない場合
            ' 一番下（ファイル末尾）に [section] と key=value を追記
            If lines.Count > 0 AndAlso lines.Last().Trim() <> "" Then
                lines.Add("")  ' セクション追記前に空行を挿入して見やすく
            End If
            lines.Add("[" & section & "]")
            ' For a new file the result is just this header and key line, written as UTF-16 LE
            ' with a byte-order mark, which DetectEncoding recognises on the next read.
            lines.Add(key & "=" & value)
        End If
        ' 空行は最後に
        lines = TrimEmptyLinesStrict(lines)

        ' 4. ファイル書き込み (存在しなければ新規作成)
        File.WriteAllLines(filePath, lines, encoding)

        ' Reaching this line always gives True; read or write errors surface as exceptions from
        ' File rather than as False.
        Return True
    End Function

    ''' <summary>
    ''' 排他制御とエラーハンドリングを行う安全版の書き込み。
    ''' 名前付きミューテックスで複数プロセス間の書き込みを排他する。
    ''' </summary>
    Public Function SetIniDataSafe(ByVal filePath As String,
                                   ByVal section As String,
                                   ByVal key As String,
                                   ByVal value As String) As Boolean
        ' ミューテックス名は必要に応じて固有にします
        Dim mutexName As String = "Global\IniWriteMutex_" & Path.GetFileName(filePath)
        ' The name depends only on the file name, so writers of same-named files in different
        ' folders also wait on each other. The "Global\" prefix shares the mutex across sessions.
        Dim mutex As New System.Threading.Mutex(False, mutexName)
        Dim result As Boolean = False

        ' result stays False when the wait times out after 5000 ms or when SetIniData throws,
        ' since the exception is caught here.
        Try
            ' ロック取得まで待機（5秒でタイムアウト）
            If mutex.WaitOne(5000) Then
                ' 書き込み処理
                result = SetIniData(filePath, section, key, value)
            End If

        Catch ex As Exception
        Finally
            Try
                ' ReleaseMutex throws when this thread does not own the mutex, as after a timeout;
                ' the inner Catch absorbs that so Dispose still runs.
                mutex.ReleaseMutex()
            Catch ex As Exception
            End Try
            mutex.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 指定されたINIファイル中の指定されたセクションの指定されたキーを削除する
    ''' (ただし、セクションに他の行が残る場合はセクションは消さない)
    ''' </summary>
    ''' <param name="filePath">iniファイルのパス</param>
    ''' <param name="section">セクション名</param>
    ''' <param name="key">削除したいキー名</param>
    Public Sub DelIniKey(ByVal filePath As String, ByVal section As String, ByVal key As String)

        ' A missing file is left missing; nothing is written.
        If Not File.Exists(filePath) Then
            Exit Sub
        End If

        ' エンコードを自動判別
        Dim ddd As Text.Encoding = DetectEncoding(filePath)

        ' 全行を読み込み
        Dim lines As New List(Of String)(File.ReadAllLines(filePath, ddd))

        ' The file is rewritten even when no key matches, so its blank lines are normalised
        ' anyway.
        Dim indexesToRemove As New List(Of Integer)
        Dim sectionIndex As Integer = -1
        Dim isTargetSection As Boolean = False

        ' セクション全体を把握するために走査
        For i As Integer = 0 To lines.Count - 1
            Dim trimmed As String = lines(i).Trim()

            ' コメント行や空行
            If trimmed.StartsWith(";") OrElse trimmed = "" Then
                Continue For
            End If

            ' セクション開始行
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' セクション名をチェック
                Dim currentSection As String = trimmed.Substring(1, trimmed.Length - 2).Trim()
                ' 指定セクションなら sectionIndex を更新
                If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then
                    isTargetSection = True
                    ' sectionIndex ends on the last header with the target name, while matching
                    ' key lines are collected from every block of that section, not only the
                    ' first.
                    sectionIndex = i
                Else
                    isTargetSection = False
                End If
                Continue For
            End If

            ' 指定セクション内で key を検索
            If isTargetSection AndAlso
               (Not trimmed.StartsWith(";")) AndAlso
               trimmed.Contains("=") AndAlso
               String.Equals(trimmed.Split("="c)(0).Trim(), key, StringComparison.OrdinalIgnoreCase) Then

                ' 削除対象の行番号を記録
                indexesToRemove.Add(i)
            End If
        Next

        ' まず、indexesToRemove を後ろから削除していきます
        If indexesToRemove.Count > 0 Then
            ' Indexes are already ascending from the scan. Removing from the highest down keeps
            ' the lower indexes valid while the list shrinks.
            indexesToRemove.Sort()
            For i As Integer = indexesToRemove.Count - 1 To 0 Step -1
                lines.RemoveAt(indexesToRemove(i))
            Next
        End If

        ' セクションが存在したかチェックして、
        ' そのセクションに "key=..." が再度検索してヒットしないならセクション自体を削除するか決める
        If sectionIndex >= 0 Then
            ' 同じセクション内に次のセクションやEOFまでの間に 1 行でも「key=形式の行」があるかを簡単にチェック
            Dim hasMoreRows As Boolean = False
            ' Only the block after sectionIndex is checked. Example: deleting k from [A] holding
            ' ";note" and "k=1" leaves no "=" line, so the [A] header is removed and ";note" stays
            ' where it was.
            For i As Integer = sectionIndex + 1 To lines.Count - 1
                Dim t As String = lines(i).Trim()
                ' 次の行が別セクション
                If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                    Exit For
                End If
                ' コメント or 空行はスキップ
                If t.StartsWith(";") OrElse t = "" Then
                    Continue For
                End If
                ' 「=」を含む普通のデータ行があれば「他の行が残っている」とみなす
                If t.Contains("=") Then
                    hasMoreRows = True
                    Exit For
                End If
            Next

            ' 追加の行がなかった場合、このセクション行も削除する
            If Not hasMoreRows Then
                ' The header is found again by name rather than by sectionIndex, and the first
                ' header with that name is the one removed.
                For i As Integer = 0 To lines.Count - 1
                    Dim t As String = lines(i).Trim()
                    If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                        Dim st As String = t.Substring(1, t.Length - 2).Trim()
                        If String.Equals(st, section, StringComparison.OrdinalIgnoreCase) Then
                            ' 該当セクション行だけ削除
                            lines.RemoveAt(i)
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' 空行をきれいに削除
        lines = TrimEmptyLinesStrict(lines)

        ' ファイル書き込み
        File.WriteAllLines(filePath, lines, ddd)
    End Sub

    ''' <summary>
    ''' 指定されたINIファイル中の指定されたセクションを削除する
    ''' </summary>
    ''' <param name="filePath">iniファイルのパス</param>
    ''' <param name="section">削除したいセクション名</param>
    Public Sub DelIniSection(ByVal filePath As String, ByVal section As String)

        If Not File.Exists(filePath) Then
            Exit Sub
        End If

        ' 現在のエンコードを検出
        Dim ddd As Text.Encoding = DetectEncoding(filePath)

        ' 全行を読み込み
        Dim lines As New List(Of String)(File.ReadAllLines(filePath, ddd))

        ' 走査して、[section] から次の [nextSection] または ファイル末尾まで削除
        Dim isInSection As Boolean = False
        Dim keptLines As New List(Of String)
        ' Each header line sets isInSection, so the target header and every line under it up to
        ' the next header are dropped, for every block with that name. Lines before the first
        ' header are kept.
        For i As Integer = 0 To lines.Count - 1
            Dim trimmed As String = lines(i).Trim()
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                Dim currentSection As String = trimmed.Substring(1, trimmed.Length - 2).Trim()
                isInSection = String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase)
            End If

            If Not isInSection Then
                keptLines.Add(lines(i))
            End If
        Next
        lines = keptLines

        ' 空行をきれいに削除
        lines = TrimEmptyLinesStrict(lines)

        ' 最後にファイルへ書き込み
        File.WriteAllLines(filePath, lines, ddd)
    End Sub

    ''' <summary>
    ''' BOM の有無などに応じてエンコードを判定する簡易関数
    ''' </summary>
    Private Function DetectEncoding(ByVal filePath As String) As System.Text.Encoding
        ' The whole file is read into memory. If no byte-order mark is found, the full content is
        ' checked.
        Dim bytes() As Byte = File.ReadAllBytes(filePath)

        ' BOM チェック
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            Return Encoding.UTF8
        End If
        ' UTF-32 LE is tested before UTF-16 LE, because its BOM FF FE 00 00 also begins with FF FE.
        If bytes.Length >= 4 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE AndAlso bytes(2) = &H0 AndAlso bytes(3) = &H0 Then
            Return Encoding.UTF32
        End If
        If bytes.Length >= 4 AndAlso bytes(0) = &H0 AndAlso bytes(1) = &H0 AndAlso bytes(2) = &HFE AndAlso bytes(3) = &HFF Then
            Return New UTF32Encoding(bigEndian:=True, byteOrderMark:=True)
        End If
        If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
            Return Encoding.Unicode
        End If
        If bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
            Return Encoding.BigEndianUnicode
        End If

        ' UTF-8（BOMなし）判定
        Try
            ' Without a byte-order mark, the bytes count as UTF-8 when decoding and re-encoding
            ' gives them back unchanged. Invalid sequences turn into replacement characters that
            ' re-encode differently, so the comparison fails. Pure ASCII and an empty file both
            ' pass.
            Dim str As String = Encoding.UTF8.GetString(bytes)
            Dim reEncoded() As Byte = Encoding.UTF8.GetBytes(str)
            ' Encoding.UTF8 emits a byte-order mark when used with File.WriteAllLines, so a file
            ' detected here gains one on the next write.
            If bytes.SequenceEqual(reEncoded) Then
                Return Encoding.UTF8
            End If
        Catch ex As Exception
            ' UTF-8 ではない場合
        End Try

        ' 最後にデフォルト（Shift-JIS）
        Return Encoding.GetEncoding(932)
    End Function

    ''' <summary>
    ''' 指定されたINIファイル中の、全てのセクションのリストを返す。
    ''' </summary>
    ''' <param name="filePath">iniファイルのパス</param>
    ''' <returns>セクション名のリスト（重複なし）</returns>
    Public Function GetIniSections(ByVal filePath As String) As List(Of String)

        ' A missing file gives an empty list, not Nothing.
        Dim sections As New List(Of String)()
        If Not File.Exists(filePath) Then
            Return sections
        End If

        ' 1) エンコードを検出
        Dim encoding = DetectEncoding(filePath)

        ' 2) すべての行を読み込む
        Dim lines = File.ReadAllLines(filePath, encoding)

        For Each line In lines
            Dim trimmed = line.Trim()

            ' セクション開始行（[～]）であれば抽出
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                Dim sectionName = trimmed.Substring(1, trimmed.Length - 2).Trim()

                ' 重複を防ぐ
                If Not sections.Exists(Function(s) String.Equals(s, sectionName, StringComparison.OrdinalIgnoreCase)) Then
                    sections.Add(sectionName)
                End If
            End If
        Next

        Return sections

    End Function

    ''' <summary>
    ''' 指定されたINIファイル中の、指定したセクションに含まれるキーのリストを返す。
    ''' </summary>
    ''' <param name="filePath">iniファイルのパス</param>
    ''' <param name="section">キーを取得するセクション名</param>
    ''' <returns>該当セクションのキー名リスト（重複なし）</returns>
    Public Function GetIniKeys(ByVal filePath As String, ByVal section As String) As List(Of String)

        ' A missing file gives an empty list, not Nothing.
        Dim keys As New List(Of String)()
        If Not File.Exists(filePath) Then
            Return keys
        End If

        ' エンコード検出
        Dim encoding = DetectEncoding(filePath)
        Dim lines = File.ReadAllLines(filePath, encoding)

        ' 現在どのセクションを走査中か
        Dim currentSection As String = ""

        For Each line In lines
            Dim trimmed = line.Trim()

            ' セクション開始の判定
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                currentSection = trimmed.Substring(1, trimmed.Length - 2).Trim()
                Continue For
            End If

            ' 走査中のセクションが目的セクションならキーを収集
            If String.Equals(currentSection, section, StringComparison.OrdinalIgnoreCase) Then

                ' Comment lines are skipped, as GetIniData skips them.
                If trimmed.Contains("=") AndAlso Not trimmed.StartsWith(";") Then
                    ' "key=..." という形式の行を想定
                    Dim parts = trimmed.Split("="c, 2)
                    ' Only the text before the first "=" is taken and trimmed, so "Url = a=b" adds
                    ' "Url".
                    Dim keyName = parts(0).Trim()
                    ' 重複を避けるため
                    If Not keys.Exists(Function(k) String.Equals(k, keyName, StringComparison.OrdinalIgnoreCase)) Then
                        keys.Add(keyName)
                    End If
                End If

            End If
        Next

        Return keys

    End Function

    ''' <summary>
    ''' 空行のみを削除（先頭・末尾）する簡易関数
    ''' </summary>
    Private Function TrimEmptyLines(ByVal lines As List(Of String)) As List(Of String)
        ' Works on a copy, leaving the caller's list untouched. Blank lines inside the list are
        ' kept, unlike in TrimEmptyLinesStrict.
        Dim newLines As New List(Of String)(lines)

        ' 先頭の空行をカット
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(0))
            newLines.RemoveAt(0)
        End While

        ' 末尾の空行をカット
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(newLines.Count - 1))
            newLines.RemoveAt(newLines.Count - 1)
        End While

        Return newLines
    End Function

    ''' <summary>
    ''' iniファイルパスを返す
    ''' </summary>
    ''' <returns>iniファイルのフルパス</returns>
    Public Function GetIniPath() As String

        ' iniフォルダ名などの取得
        If String.IsNullOrEmpty(strIniPath) Then

            ' 1. ベースとなる AppData のパス
            Dim appData As String = Environment.GetEnvironmentVariable("AppData")

            ' 2. iniフォルダ名を決める
            '    アプリケーションのアセンブリ名を付ける
            Dim iniFolderName As String = My.Application.Info.AssemblyName
            Dim sOrg As String = ""

            ' The result is AppData, then a fixed subfolder, then the assembly name, then assembly
            ' name plus ".ini". For an assembly named Tool it ends in "\Tool\Tool.ini".
            strIniPath = Path.Combine(appData, "AlvaLia", iniFolderName)

            Dim anotherstrIniPath As String = Path.Combine(appData, iniFolderName)

            ' Contents of the older AppData\<assembly name> folder are moved only while the new
            ' folder does not exist. MoveDirectoryContents creates that folder, so later runs skip
            ' the move.
            If Not Directory.Exists(strIniPath) AndAlso
                    Directory.Exists(anotherstrIniPath) Then

                MoveDirectoryContents(anotherstrIniPath, strIniPath)
            End If

            ' これで指定したサブフォルダが存在しない場合は作成する
            If sOrg.Length > 0 Then
                strIniPath = Path.Combine(strIniPath, sOrg)
                If Not Directory.Exists(strIniPath) Then
                    Directory.CreateDirectory(strIniPath)
                End If
            End If

            ' 3. iniファイル名を決める（アセンブリ名 + ".ini"）
            strIniPath = Path.Combine(strIniPath, iniFolderName & ".ini")

            ' Runs only while the cache is empty, so a blank first line is cleared at most once
            ' per process, before the first read through this path.
            Call RemoveLeadingBlankLine(strIniPath)

        End If

        Return strIniPath

    End Function

    ''' <summary>
    ''' 「ファイルの先頭にある完全な空行」を削除する。
    ''' </summary>
    Private Sub RemoveLeadingBlankLine(ByVal path As String)
        If Not File.Exists(path) Then Return

        ' StreamReader で読み込み（BOM を自動検出して利用する）
        Dim allLines As New List(Of String)
        Dim detectedEncoding As Text.Encoding

        ' The file is read and written back in the encoding DetectEncoding gives, so a Shift_JIS
        ' or UTF-16 file stays as it is.
        Using reader As New StreamReader(path, DetectEncoding(path), True)
            ' The encoding is captured before reading, so the file is written back in the encoding
            ' DetectEncoding chose.
            detectedEncoding = reader.CurrentEncoding
            While Not reader.EndOfStream
                allLines.Add(reader.ReadLine())
            End While
        End Using

        ' 先頭行が空文字（または空白のみ）だったら削除
        If allLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(allLines(0)) Then
            ' Only one blank line is removed; a second one becomes the new first line. The file is
            ' rewritten only when a line was actually removed.
            allLines.RemoveAt(0)

            ' 再度書き込み
            Using writer As New StreamWriter(path, False, detectedEncoding)
                For Each line In allLines
                    writer.WriteLine(line)
                Next
            End Using
        End If
    End Sub


    ' ------------------------------------------------------------
    ' ヘルパー: 空行を除去し、セクション行の前にだけ空行を入れる関数
    ' ------------------------------------------------------------
    Private Function TrimEmptyLinesStrict(ByVal lines As List(Of String)) As List(Of String)
        ' Drops every blank or whitespace-only line, trims trailing spaces, and puts one blank
        ' line before each header that follows other content. Example: "a=1", "", "", "[B]", "  ",
        ' "b=2" becomes "a=1", "", "[B]", "b=2".
        Dim newLines As New List(Of String)()
        ' True right after a header was added, so two headers in a row get no blank line between
        ' them.
        Dim sectionPersisted As Boolean = False

        For i As Integer = 0 To lines.Count - 1
            ' Only the end is trimmed, so a line with leading spaces such as " [B]" is not treated
            ' as a header here and keeps its indentation.
            Dim trimmed = lines(i).TrimEnd()

            ' セクション行であれば常に残す
            If trimmed.StartsWith("[") AndAlso trimmed.EndsWith("]") Then
                ' セクション前に空行を追加
                If Not sectionPersisted AndAlso newLines.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(newLines.Last()) Then
                    newLines.Add("")  ' セクション行の前に空行を追加
                End If
                ' セクション行を追加
                newLines.Add(trimmed)
                sectionPersisted = True
            Else
                ' 空行を除外しつつ追加
                If Not String.IsNullOrWhiteSpace(trimmed) Then
                    newLines.Add(trimmed)
                    sectionPersisted = False
                End If
            End If
        Next

        ' 先頭の空行を削除
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(0))
            newLines.RemoveAt(0)
        End While

        ' 末尾の空行を削除
        While newLines.Count > 0 AndAlso String.IsNullOrWhiteSpace(newLines(newLines.Count - 1))
            newLines.RemoveAt(newLines.Count - 1)
        End While

        Return newLines
    End Function

    ''' <summary>
    ''' Moves every file and subfolder of oldPath into newPath, recursing into subfolders. oldPath
    ''' itself is left in place, now empty. File.Move throws if a file with the same name is already
    ''' in the destination, which GetIniPath avoids by calling this only when the new folder is
    ''' missing.
    ''' </summary>
    Private Sub MoveDirectoryContents(oldPath As String, newPath As String)
        ' 移動先フォルダが存在しない場合は作成する
        If Not Directory.Exists(newPath) Then
            Directory.CreateDirectory(newPath)
        End If

        ' ファイルの移動
        For Each srcFile In Directory.GetFiles(oldPath)
            Dim fileName As String = Path.GetFileName(srcFile)
            Dim destFile As String = Path.Combine(newPath, fileName)

            ' ファイルの移動
            File.Move(srcFile, destFile)
        Next

        ' サブディレクトリの移動
        For Each dir In Directory.GetDirectories(oldPath)
            ' The recursive call creates the matching destination folder first. The source
            ' subfolder is then deleted together with anything still left in it.
            Dim directoryName As String = Path.GetFileName(dir)
            Dim destDir As String = Path.Combine(newPath, directoryName)

            ' サブディレクトリを再帰的に移動
            MoveDirectoryContents(dir, destDir)

            ' 元のサブディレクトリを削除
            Directory.Delete(dir, True) ' trueで再帰的削除
        Next
    End Sub

End Module
End Namespace
