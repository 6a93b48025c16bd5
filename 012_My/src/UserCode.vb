' Drives a searchable dropdown for picking a unit. Typing filters the shared table
' 表内下拉单位选择_Table1, arrow keys move its current row, and Enter writes that row's 单位编号 into the
' form's DropDownBox and closes it. The close handler then commits the chosen value.
Option Compare Text
Imports System
Imports Foxtable
Imports System.Net.Mail
Imports System.Drawing
Imports System.Windows.Forms

Public Module UserCode

#Region "UserCode1"

    Public Sub A0Cp8UnE7K3fgvq57(e As Foxtable.DropDownClosedEventArgs)
        '检测是否是调用表内下拉单位选择的
        If e.Form.DropTable IsNot Nothing Then
            ' When the dropdown edits a table cell, finishing the edit commits it; otherwise the
            ' box writes its own value.
            e.Form.DropTable.FinishEditing()
        Else
            e.Form.DropDownBox.WriteValue()
        End If
    End Sub

    Public Sub AA1qWJbhkQaGedkJy(e As Foxtable.ControlEventArgs)
        '获取文本框的文本内容
        Dim 单位名称联系人 As String = e.Form.Controls("TextBox1").Text
        Dim tb As Table = Tables("表内下拉单位选择_Table1")
        If 单位名称联系人 = "" Then
            '文本框为空时执行
            tb.Filter = ""
        Else
            单位名称联系人 = "'%" + 单位名称联系人.Replace("'", "''") + "%'"
            '构造过滤表达式
            tb.Filter = "单位名称 Like " + 单位名称联系人 + " Or 联系人 Like " + 单位名称联系人
        End If

    End Sub

    Public Sub A6NhhPyLDDx82AXxf(e As Foxtable.ControlKeyEventArgs)
        Dim tb As Table = Tables("表内下拉单位选择_Table1")
        Select Case e.KeyValue
            Case Keys.Up
                '上箭头 向上移动
                tb.Position -= 1
                ' Cancelling keeps the arrow keys from their default handling in the text box.
                e.Cancel = True
            Case Keys.Down
                '下箭头 向下移动
                tb.Position += 1
                e.Cancel = True
            Case Keys.Enter
                '回车     表示选择当前候选
                If tb.Current Is Nothing = False Then
                    '获取所需数据
                    e.Form.DropDownBox.Value = tb.Current("单位编号")
                End If
                ' Enter is cancelled and the dropdown closes even when no row is current.
                e.Cancel = True
                '调用CloseDropdown方法关闭下拉区
                e.Form.DropDownBox.CloseDropdown()
        End Select
    End Sub

#End Region

End Module
