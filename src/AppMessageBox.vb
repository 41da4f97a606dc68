Namespace BRALATO
''' <summary>
''' アプリ共通のメッセージボックス
''' </summary>
Public NotInheritable Class AppMessageBox
    ''' <summary>
    ''' The private constructor stops instantiation, so callers use only the shared Show.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        ' Passes all four arguments straight through and returns the user's choice.
        Return MessageBox.Show(text, caption, buttons, icon)
    End Function
End Class
End Namespace
