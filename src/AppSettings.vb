Namespace BRALATO
''' <summary>
''' ini から読んだ表示設定のスナップショット。変更のあった項目だけを再適用するために使う。
''' </summary>
Public Class AppSettings
    ''' <summary>
    ''' Flags lets Diff combine several changed items into one value; for example, Theme and
    ''' TableStripe both differing gives 1 Or 4 = 5.
    ''' </summary>
    <Flags>
    Public Enum AppSettingsChange
        None = 0
        Theme = 1
        HighlightTheme = 2
        TableStripe = 4
    End Enum

    Public Property Theme As AppThemeUtil.AppTheme
    Public Property HighlightTheme As String
    Public Property TableStripe As Boolean

    ''' <summary>
    ''' other と異なる項目を返す
    ''' </summary>
    Public Function Diff(other As AppSettings) As AppSettingsChange
        Dim result = AppSettingsChange.None
        ' Each differing item ORs in its own bit, so identical snapshots return None.
        If Theme <> other.Theme Then result = result Or AppSettingsChange.Theme
        If HighlightTheme <> other.HighlightTheme Then result = result Or AppSettingsChange.HighlightTheme
        If TableStripe <> other.TableStripe Then result = result Or AppSettingsChange.TableStripe
        Return result
    End Function

    ''' <summary>
    ''' other の値を写す
    ''' </summary>
    Public Sub ApplyFrom(other As AppSettings)
        ' Copies the values, so a later Diff against a fresh snapshot reports only items changed
        ' since this call.
        Theme = other.Theme
        HighlightTheme = other.HighlightTheme
        TableStripe = other.TableStripe
    End Sub
End Class
End Namespace
