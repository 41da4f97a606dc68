Namespace BRALATO
''' <summary>アイコン付きコンボボックスの項目。表示・検索にはテキストが使われる。</summary>
Public Class ComboItem
    Public Property Text As String
    Public Property Icon As Image

    ''' <summary>
    ''' Returning Text lets the combo box show and search items by Text without a DisplayMember.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
End Namespace
