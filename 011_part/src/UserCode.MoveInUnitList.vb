' While the drop-down list is open, the Up and Down keys move the current row of 下拉单位选择_Table1.
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 键按下事件
    ''' </summary>
    ''' <param name="e">包含事件数据的事件参数</param>
    Public Sub AbTuS7AiXEDSgzC9x(ByVal e As ControlKeyEventArgs)
        Dim box As DropDownBox = e.Sender
        If Not box.DroppedDown Then Exit Sub

        Dim t As Foxtable.Table = Tables("下拉单位选择_Table1")

        If e.KeyCode = Keys.Up Then '如果按下向上的方向键
            t.Position -= 1
            ' The handled arrow key is cancelled here, and every other key passes through
            ' unchanged.
            e.Cancel = True
        ElseIf e.KeyCode = Keys.Down Then '如果按下向下的方向键
            t.Position += 1
            e.Cancel = True
        End If

    End Sub


End Module
