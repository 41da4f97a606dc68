' Packs a text file's encoding, byte-order mark and line ending into one flags value, and turns
' that value back into a .NET Encoding and a newline string.
Namespace BRALATO
Module EncodingOptions
    <Flags()>
    Public Enum TextEncodingFlags
        None = 0

        ' エンコーディング種別（排他）
        BOM = 1 << 0
        ''' <summary>
        ''' The encoding kinds sit in bits 1–4 with BOM in bit 0, and line endings start at bit 8,
        ''' so the two masks below never overlap.
        ''' </summary>
        ShiftJIS = 1 << 1
        UTF16 = 1 << 2
        UTF8 = 1 << 3
        UTF32 = 1 << 4

        ' 改行コード（排他）
        LF = 1 << 8
        CRLF = 1 << 9
        CR = 1 << 10
    End Enum

    Public Function GetNewLine(flags As TextEncodingFlags) As String
        ' Only bits 8–10 are kept. None of them, or several, such as LF Or CR = &H500, match no
        ' case and give Environment.NewLine.
        Select Case flags And &H700 ' マスク：0000 0111 0000 0000（=LF|CRLF|CR）
            Case TextEncodingFlags.CRLF
                Return Environment.NewLine
            Case TextEncodingFlags.LF
                Return vbLf
            Case TextEncodingFlags.CR
                Return vbCr
            Case Else
                Return Environment.NewLine
        End Select
    End Function


    Public Function GetEncoding(flags As TextEncodingFlags) As System.Text.Encoding
        Dim hasBOM As Boolean = (flags And TextEncodingFlags.BOM) = TextEncodingFlags.BOM

        ' BOM and the line-ending bits are masked off, so the value must hold exactly one encoding
        ' bit. None or more than one leads to the UTF-8 branch.
        Select Case (flags And &HFE) ' マスク：0000 0000 1111 1110（=BOM 以外のエンコーディング）
            Case TextEncodingFlags.UTF8
                Return If(hasBOM, New System.Text.UTF8Encoding(True), New System.Text.UTF8Encoding(False))
            Case TextEncodingFlags.UTF16
                ' Encoding.Unicode is little-endian and writes a BOM; UnicodeEncoding(False,
                ' False) is little-endian without one.
                Return If(hasBOM, System.Text.Encoding.Unicode, New System.Text.UnicodeEncoding(False, False))
            Case TextEncodingFlags.UTF32
                Return If(hasBOM, System.Text.Encoding.UTF32, New System.Text.UTF32Encoding(False, False))
            Case TextEncodingFlags.ShiftJIS
                ' The BOM bit has no effect for Shift_JIS.
                Return System.Text.Encoding.GetEncoding("shift_jis")
            Case Else
                Return If(hasBOM, New System.Text.UTF8Encoding(True), New System.Text.UTF8Encoding(False))
        End Select
    End Function


End Module
End Namespace
