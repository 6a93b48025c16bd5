' Hides the tables named in a fixed list, sets the application title, and opens the 开票流水明细窗口 form
' whenever the main table becomes 开票流水, a name compared case-insensitively under Option Compare
' Text.
Option Compare Text
Imports Foxtable
Imports Foxtable.Utilities
Partial Public Module UserCode
	'此模块用于放置公用代码(可供当前项目所有事件代码调用的函数或Sub)
	'在此模块中点击鼠标右键,选择“在代码窗中打开”,即可向此模块写代码

	Sub Ar3scHW6xvlRaEDjE()
        '按需隐藏视图
        Dim notVisibles As New List(Of String)
        notVisibles.Add("dbo_开票流水明细表")
        notVisibles.Add("dbo_开票流水")
        notVisibles.Add("表格样式")

        For Each tb As Table In Tables
            ' List.Contains compares names exactly, ignoring Option Compare Text.
            If notVisibles.Contains(tb.Name) Then
                tb.Visible = False
            End If
        Next

        OO_00oOO.ApplicationTitle = "纺织开票助手"
    End Sub

    Sub MainTableChanged()
        If MainTable.Name = "开票流水" Then
            Forms("开票流水明细窗口").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub
End Module
