' While the drop-down box's list is open, this filters 下拉单位选择_Table1 by the typed text, and an
' empty box clears the filter.
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 文本改变
    ''' </summary>
    ''' <param name="e">可用于取消的引发事件的事件参数</param>
    Public Sub AT0tHkAPpn2mdO8fK(ByVal e As ControlEventArgs)
        Dim box As DropDownBox = e.Sender
        If Not box.DroppedDown Then Exit Sub

        '筛选区域
        Dim t As Foxtable.Table = Tables("下拉单位选择_Table1")
        If box.Text = "" Then
            t.Filter = ""
        Else
            ' Single quotes are doubled so the text stays one literal, e.g. ab'c gives '%ab''c%',
            ' which matches either column containing it.
            Dim s As String = "'" & "%" & Replace(box.Text, "'", "''") & "%" & "'"
            t.Filter = "单位名称 Like " & s & " Or 联系人 Like " & s
        End If

    End Sub


End Module
