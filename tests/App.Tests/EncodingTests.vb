''' <summary>
''' Writes a Shift_JIS sample and a UTF-8-with-BOM sample to temporary files and checks that
''' TextEncodingUtils picks the right code page and line end for each, even when the fallback
''' encoding points the other way.
''' </summary>
Public Class EncodingTests
    Shared Sub New()
        ' Code page 932 comes from this provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Private Shared Function WriteTemp(bytes As Byte()) As String
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, bytes)
        Return path
    End Function

    <Fact>
    Public Sub DetectsShiftJisAndUtf8WithBomAndTheirLineEnds()
        Dim sjis = Encoding.GetEncoding("shift_jis")
        Dim sjisPath = WriteTemp(sjis.GetBytes("# 見出し" & vbCrLf & "日本語の本文です。" & vbCrLf))
        Dim enc = TextEncodingUtils.DetectEncoding(sjisPath, New UTF8Encoding(False))
        Assert.Equal(932, enc.CodePage)
        Assert.Equal(vbCrLf, TextEncodingUtils.DetectNewLineType(sjisPath, enc))
        Assert.Equal("CRLF(Windows)", TextEncodingUtils.GetNewLineName(vbCrLf))

        Dim utf8Path = WriteTemp(New UTF8Encoding(True).GetPreamble().Concat(Encoding.UTF8.GetBytes("a" & vbLf & "本文" & vbLf)).ToArray())
        ' The BOM decides the encoding even with Shift_JIS as the fallback.
        enc = TextEncodingUtils.DetectEncoding(utf8Path, sjis)
        Assert.Equal(65001, enc.CodePage)
        Assert.Equal(vbLf, TextEncodingUtils.DetectNewLineType(utf8Path, enc))
        Assert.Equal("LF(Unix/Linux/macOS)", TextEncodingUtils.GetNewLineName(vbLf))
    End Sub
End Class
