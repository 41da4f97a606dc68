Namespace BRALATO
''' <summary>
''' 連続した呼び出しをまとめ、最後の呼び出しから delayMs 何も来なかったときに、最後の値で 1 回だけ
''' action を実行する。Windows Forms のタイマーを使うので、UI スレッドから呼べば UI スレッドで実行される。
''' </summary>
Public Class Debouncer(Of T)

    Private timer As Timer
    Private lastValue As T
    Private lastAction As Action(Of T)

    ''' <summary>
    ''' Each call overwrites the stored value and action and restarts the wait, so only the last
    ''' call's action runs, with the last value.
    ''' </summary>
    Public Sub Debounce(delayMs As Integer, value As T, action As Action(Of T))
        lastValue = value
        lastAction = action
        ' The timer is created on the first call and reused afterwards.
        If timer Is Nothing Then
            timer = New Timer()
            AddHandler timer.Tick, AddressOf Timer_Tick
        End If
        ' 呼ばれるたびに待ち時間をやり直す
        timer.Stop()
        timer.Interval = delayMs
        timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' Stopping first gives one run per burst. A Debounce call made from inside the action
        ' starts a new wait.
        timer.Stop()
        lastAction(lastValue)
    End Sub

End Class
End Namespace
