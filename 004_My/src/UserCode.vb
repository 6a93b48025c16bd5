' Prepares two grids when the form event fires: row height 30, the same named styling function for
' both, then one subtotal grouping per table that totals an amount column for each group key.
Option Compare Text
Imports Foxtable

Public Module UserCode


#Region "表单代码"
    '注意：
    '1、表单内代码不要随意移动，否则可能出现未知错误
    '2、代理事件请不要在代码窗口中直接输入（请使用窗口最上方的两个下拉列表）
    '3、如果代码较多，可以使用（Ctrl+M,Ctrl+O）将函数折叠，使用（Ctrl+M,Ctrl+P）展开 


    Public Sub AmgOGhfXGqfOCZQtp(ByVal e As Foxtable.FormEventArgs)
        Tables("开票流水明细窗口_Table1").DefaultRowHeight = 30
        Tables("开票流水明细窗口_Table2").DefaultRowHeight = 30
        Functions.Execute("设置表格样式", "开票流水明细窗口_Table1")
        Functions.Execute("设置表格样式", "开票流水明细窗口_Table2")
        Dim stg2 As Foxtable.SubtotalGroup
        stg2 = New Foxtable.SubtotalGroup
        stg2.GroupOn = "品名"
        stg2.TotalOn = "金额"
        With Tables("开票流水明细窗口_Table1")
            ' Clearing first means rerunning the handler replaces the grouping instead of adding a
            ' duplicate.
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(stg2)
            .Subtotal(False)
        End With


        '第一个分组条件
        Dim stg1 As Foxtable.SubtotalGroup
        ' Table2 repeats the same steps, with its own group and total columns.
        stg1 = New Foxtable.SubtotalGroup
        stg1.GroupOn = "开票流水单号"
        stg1.TotalOn = "流水金额"
        With Tables("开票流水明细窗口_Table2")
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(stg1)
            .Subtotal(False)
        End With

    End Sub

#End Region

End Module
