' Works out a file's text encoding and line-break style, and turns both into display names.
' DetectEncoding checks the first bytes for a byte order mark. When none matches, it passes the
' whole file to GetCode, which rejects binary data, returns the caller's default for pure ASCII,
' looks for ISO-2022-JP escape sequences and otherwise scores Shift_JIS, EUC-JP and UTF-8 byte
' patterns. getEncodName and GetNewLineName label the results of DetectEncoding and
' DetectNewLineType, and no state is kept between calls.
Namespace BRALATO
Module TextEncodingUtils

    ''' <summary>
    ''' ファイルパスからエンコードを取得します
    ''' </summary>
    Public Function DetectEncoding(filePath As String, defaultEnc As System.Text.Encoding) As System.Text.Encoding
        Using stream As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' The array holds four bytes (indices 0 to 3). Bytes that Read does not fill stay
            ' zero, so a file shorter than four bytes is compared against zeros; the UTF-32 LE
            ' BOM therefore needs all four bytes read, or a bare UTF-16 LE BOM would match it.
            Dim bom(3) As Byte
            Dim bomLength As Integer = stream.Read(bom, 0, bom.Length)

            '★BOM判定
            'UTF-32 LE BOM.
            If bomLength = 4 AndAlso bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then '&HFF, &HFE, &H00, &H00
                Return System.Text.Encoding.UTF32

                'UTF-32 BE BOM.
            ElseIf bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then '&H00, &H00, &HFE, &HFF
                Return New System.Text.UTF32Encoding(True, True)

                'UTF-8 BOM.
            ElseIf bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then '&HEF, &HBB, &HBF
                Return New System.Text.UTF8Encoding(True)

                'UTF-16 LE BOM.
            ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then '&HFF, &HFE
                ' Reached only after the UTF-32 LE test failed, so "FF FE 41 00" lands here while
                ' a full "FF FE 00 00" does not.
                Return System.Text.Encoding.Unicode

                'UTF-16 BE BOM.
            ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then '&HFE, &HFF
                Return System.Text.Encoding.BigEndianUnicode

            Else
                'BOMなしの場合、文字コードを判別する
                Dim enc As System.Text.Encoding = GetCode(System.IO.File.ReadAllBytes(filePath), defaultEnc)
                ' GetCode returns Nothing for binary data, and it passes a Nothing default
                ' straight through for pure ASCII; both cases end as UTF-8 without a BOM. An empty
                ' file reaches GetCode as an empty array and gets the default.
                If enc Is Nothing Then
                    Return New System.Text.UTF8Encoding(False)                  'UTF-8 BOMなし
                Else
                    Return enc
                End If
            End If
        End Using
    End Function

    ''' <summary>
    ''' 【文字コードの自動判別】
    ''' Jcode.pm (http://openlab.ring.gr.jp/Jcode/index-j.html)のEncodingメソッドを
    ''' VBに移植(?)したものです。
    ''' 引数に文字コードを調べたいバイト配列を指定してください。
    ''' 戻り値は見つかったエンコードです。ASCIIのみの場合はデフォルトエンコード、バイナリの場合はNothingを返す。
    ''' </summary>
    Private Function GetCode(bytes() As Byte, defaultEnc As System.Text.Encoding) As System.Text.Encoding
        ' The passes run in a fixed order and the first decisive one returns: binary, ASCII,
        ' ISO-2022-JP escapes, then three scoring loops. An empty array counts as ASCII.
        Dim len As Integer = bytes.Length
        Dim i As Integer
        Dim c1, c2, c3, c4 As Byte
        Dim isBinary As Boolean = False

        For i = 0 To len - 1
            c1 = bytes(i)
            ' The scan does not stop at the first such byte, so a later zero byte can still turn
            ' binary data into UTF-16.
            If (c1 <= &H6 OrElse c1 = &H7F OrElse c1 = &HFF) Then
                'バイナリファイルである
                isBinary = True
                ' A zero followed by a byte up to 0x7F returns UTF-16 LE at once, so "41 00 42 00"
                ' matches at index 1. The two bytes "41 00" have nothing after the zero, stay
                ' binary and give Nothing.
                If (c1 = &H0 AndAlso i < len - 1 AndAlso bytes(i + 1) <= &H7F) Then
                    'もしかするとUTF-16と思われる場合
                    Return System.Text.Encoding.Unicode
                End If
            End If
        Next i
        If (isBinary) Then
            Return Nothing      'バイナリファイルである
        End If

        'バイナリファイルではない
        Dim isAscii As Boolean = True
        For i = 0 To len - 1
            c1 = bytes(i)
            ' ESC counts as non-ASCII so that 7-bit ISO-2022-JP text goes on to the JIS pass
            ' instead of returning the default.
            If (c1 = &H1B OrElse &H80 <= c1) Then
                'ASCIIではない
                isAscii = False
                Exit For
            End If
        Next i
        If (isAscii) Then
            Return defaultEnc
        End If

        'JIS
        For i = 0 To (len - 3)
            ' Inputs under three bytes skip this loop. c4 and the six-byte sequence are read only
            ' when enough bytes remain, and any listed sequence returns code page 50220.
            c1 = bytes(i)
            c2 = bytes(i + 1)
            c3 = bytes(i + 2)
            If (c1 = &H1B) Then
                If (c2 = &H24 AndAlso c3 = &H40) Then
                    Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                ElseIf (c2 = &H24 AndAlso c3 = &H42) Then
                    Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                ElseIf (c2 = &H28 AndAlso (c3 = &H42 OrElse c3 = &H4A)) Then
                    Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                ElseIf (c2 = &H28 AndAlso c3 = &H49) Then
                    Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                ElseIf (i < len - 3) Then
                    c4 = bytes(i + 3)
                    If (c2 = &H24 AndAlso c3 = &H28 AndAlso c4 = &H44) Then
                        Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                    ElseIf (i < len - 5 AndAlso
                            c2 = &H26 AndAlso c3 = &H40 AndAlso c4 = &H1B AndAlso
                            bytes(i + 4) = &H24 AndAlso bytes(i + 5) = &H42) Then
                        Return System.Text.Encoding.GetEncoding(50220) 'ISO-2022-JP
                    End If
                End If
            End If
        Next i

        'Shift JIS
        Dim sjis As Integer = 0
        ' Raising i inside the body, on top of the For step, skips a match's trailing byte. For
        ' example, "82 A0 82 A2" scores sjis = 4 from indices 0 and 2 only.
        For i = 0 To (len - 2)
            c1 = bytes(i)
            c2 = bytes(i + 1)
            If ((&H81 <= c1 AndAlso c1 <= &H9F) OrElse (&HE0 <= c1 AndAlso c1 <= &HFC)) Then
                If ((&H40 <= c2 AndAlso c2 <= &H7E) OrElse (&H80 <= c2 AndAlso c2 <= &HFC)) Then
                    sjis += 2
                    i += 1
                End If
            End If
        Next i

        'EUC-JP
        Dim euc As Integer = 0
        For i = 0 To (len - 2)
            c1 = bytes(i)
            c2 = bytes(i + 1)
            ' The three-byte form led by 0x8F is tried only when both two-byte forms fail and
            ' three bytes remain.
            If ((&HA1 <= c1 AndAlso c1 <= &HFE AndAlso &HA1 <= c2 AndAlso c2 <= &HFE) OrElse (c1 = &H8E AndAlso &HA1 <= c2 AndAlso c2 <= &HDF)) Then
                euc += 2
                i += 1
            ElseIf (i < len - 2) Then
                c3 = bytes(i + 2)
                If (c1 = &H8F AndAlso &HA1 <= c2 AndAlso c2 <= &HFE AndAlso &HA1 <= c3 AndAlso c3 <= &HFE) Then
                    euc += 3
                    i += 2
                End If
            End If
        Next i

        'UTF-8
        Dim utf8 As Integer = 0
        For i = 0 To (len - 2)
            c1 = bytes(i)
            c2 = bytes(i + 1)
            ' Only two- and three-byte sequences score, so lead bytes from 0xF0 up add nothing to
            ' utf8.
            If ((&HC0 <= c1 AndAlso c1 <= &HDF) AndAlso (&H80 <= c2 AndAlso c2 <= &HBF)) Then
                utf8 += 2
                i += 1
            ElseIf (i < len - 2) Then
                c3 = bytes(i + 2)
                If ((&HE0 <= c1 AndAlso c1 <= &HEF) AndAlso (&H80 <= c2 AndAlso c2 <= &HBF) AndAlso (&H80 <= c3 AndAlso c3 <= &HBF)) Then
                    utf8 += 3
                    i += 2
                End If
            End If
        Next i

        'この中で最大のものを見つける
        If (euc > sjis AndAlso euc > utf8) Then
            'EUC-JP
            Return System.Text.Encoding.GetEncoding(51932)
        ElseIf (sjis > euc AndAlso sjis > utf8) Then
            'Shift JIS
            Return System.Text.Encoding.GetEncoding(932)
        ElseIf (utf8 > euc) Then
            'UTF-8
            Return New System.Text.UTF8Encoding(False)
        Else
            ' Reached when no counter is a strict maximum and utf8 does not exceed euc, such as
            ' all zero or euc = utf8 = 4; every tie therefore ends as UTF-8 without a BOM.
            Return New System.Text.UTF8Encoding(False) 'UTF-8
        End If
    End Function

    ''' <summary>
    ''' エンコードを文字列に変換します
    ''' </summary>
    ''' <param name="iEncoding">エンコード</param>
    ''' <returns>変換後の文字列</returns>
    Public Function getEncodName(iEncoding As System.Text.Encoding) As String
        If (iEncoding Is Nothing) Then
            iEncoding = New System.Text.UTF8Encoding(False)
        End If
        Dim encType As String = ""
        ' Code pages GetCode and DetectEncoding produce get fixed labels; any other uses WebName,
        ' and Nothing was already treated as UTF-8 without a BOM.
        Select Case iEncoding.CodePage
            Case 65001
                encType = "UTF-8"
            Case 1200
                encType = "UTF-16 LE"
            Case 1201
                encType = "UTF-16 BE"
            Case 12000
                encType = "UTF-32 LE"
            Case 12001
                encType = "UTF-32 BE"
            Case 932
                encType = "Shift_JIS"
            Case 51932
                encType = "EUC-JP"
            Case 50220
                encType = "ISO-2022-JP"
            Case Else
                encType = iEncoding.WebName
        End Select
        ' The suffix follows the preamble, not the code page: UTF8Encoding(True) gives "UTF-8
        ' (BOM付)" and UTF8Encoding(False) gives "UTF-8".
        If iEncoding.GetPreamble.Length > 0 Then
            encType &= " (BOM付)"
        End If
        Return encType
    End Function

    ''' <summary>
    ''' Only the first 4096 characters, decoded with the given encoding, are examined, so later line
    ''' breaks are never seen. The result is one of the three keys that GetNewLineName labels.
    ''' </summary>
    Public Function DetectNewLineType(filePath As String, encoding As System.Text.Encoding) As String
        Const BUFFER_SIZE As Integer = 4096
        Dim newLineCounts As New System.Collections.Generic.Dictionary(Of String, Integer) From {
            {vbCrLf, 0},
            {vbLf, 0},
            {vbCr, 0}
        }

        Using fs As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Using sr As New System.IO.StreamReader(fs, encoding)
                Dim buffer(BUFFER_SIZE - 1) As Char
                ' One Read may return fewer characters than asked for; charsRead bounds the chunk
                ' so unfilled slots are not counted.
                Dim charsRead As Integer = sr.Read(buffer, 0, BUFFER_SIZE)
                Dim chunk As String = New String(buffer, 0, charsRead)

                ' CRLF also counts toward LF and CR. "a\r\nb\r\n" scores 2/2/2, and the tie goes
                ' to the first-inserted key, CRLF. "a\nb\n" scores 0/2/0 and gives LF.
                newLineCounts(vbCrLf) = chunk.Split(New String() {vbCrLf}, System.StringSplitOptions.None).Length - 1
                newLineCounts(vbLf) = chunk.Split(New String() {vbLf}, System.StringSplitOptions.None).Length - 1
                newLineCounts(vbCr) = chunk.Split(New String() {vbCr}, System.StringSplitOptions.None).Length - 1
            End Using
        End Using

        ' OrderByDescending is stable, so on equal counts insertion order decides. An empty chunk
        ' returns CRLF.
        Return newLineCounts.OrderByDescending(Function(kv) kv.Value).First().Key
    End Function

    Public Function GetNewLineName(newline As String) As String
        Select Case newline
            Case vbCrLf
                Return "CRLF(Windows)"
            Case vbLf
                Return "LF(Unix/Linux/macOS)"
            Case vbCr
                Return "CR(Macintosh)"
            Case Else
                Return "不明"
        End Select
    End Function
End Module
End Namespace
