' Any key press in the drop-down box opens its list if it is closed, so the text filter applies at
' once.
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 键事件
    ''' </summary>
    ''' <param name="e">可用于取消操作的事件参数</param>
    Public Sub A1HQVTuZpWfZMPl8K(ByVal e As ControlKeyPressEventArgs)
        Dim box As DropDownBox = e.Sender
        If Not box.DroppedDown Then
            box.OpenDropDown()
        End If
    End Sub


End Module
