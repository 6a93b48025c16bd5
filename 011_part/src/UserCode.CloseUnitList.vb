' When the drop-down box loses focus, this closes its list if the list is still open.
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 失去焦点
    ''' </summary>
    ''' <param name="e">可用于取消的引发事件的事件参数</param>
    Public Sub A8okVzajxTOOURV6E(ByVal e As ControlEventArgs)
        Dim box As DropDownBox = e.Sender
        If box.DroppedDown Then
            box.CloseDropdown(False)
        End If
    End Sub


End Module
