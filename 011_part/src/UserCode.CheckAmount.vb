' Rejects a negative amount when the value changes by showing a message and cancelling the change;
' zero is accepted.
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 值改变
    ''' </summary>
    ''' <param name="e">可用于取消的引发事件的事件参数</param>
    Public Sub Aj5Dj7Gey5YzT3Z5m(ByVal e As ControlEventArgs)
        If e.Sender.Value < 0 Then
            MessageBox.Show("请输入正确金额")
            e.Cancel = True
        End If
    End Sub


End Module
