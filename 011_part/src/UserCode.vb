' Prepares the settlement form. The mode in Vars 钱款流水当前行状态 chooses which 应收/应付 rows fill
' 钱款流水_Table1. Rows already holding 选中 are ticked, and every input control is disabled once the
' current dbo_钱款流水 entry is 已出票.
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 窗体打开
    ''' </summary>
    ''' <param name="e">可用于取消打开窗体等操作</param>
    Public Sub AQU6yoftJsrCpoLsu(ByVal e As FormEventArgs)
        Dim directionBox As WinForm.ComboBox = e.Form.Controls("ComboBox2")
        Dim methodBox As WinForm.ComboBox = e.Form.Controls("ComboBox3")
        Dim datePicker As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim amountBox As WinForm.NumericComboBox = e.Form.Controls("NumericComboBox1")
        Dim itemsTable As WinForm.Table = e.Form.Controls("Table1")
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")

        Dim r As Row
        If Vars.Var("钱款流水当前行状态") = "新增" Then

            ' 新增 lists only unsettled rows, those with an empty or null 应收款状态, and excludes 差额现金
            ' entries.
            Tables("钱款流水_Table1").Fill("select * from dbo_钱款流水 where (流水方向='应收' or 流水方向='应付') and (应收款状态='' or 应收款状态 is null) and 流水方式 <> '差额现金'", "LiteInvoiceNew2024", False)
        ElseIf Vars.Var("钱款流水当前行状态") = "查看" Then
            ' 查看 lists rows that the settle handler tagged by appending this entry's 流水单号 to 备注.
            ' Quotes in the number are doubled for the SQL literal.
            Tables("钱款流水_Table1").Fill("select * from dbo_钱款流水 where (流水方向='应收' or 流水方向='应付') and 应收款状态 like '%选中%' and 备注 like '%" & Replace(Vars.Var("钱款流水当前行")("流水单号") & "", "'", "''") & "%'", "LiteInvoiceNew2024", False)
        End If

        If Tables("dbo_钱款流水").Current IsNot Nothing AndAlso Tables("dbo_钱款流水").Current.Item("状态") = "已出票" Then
            directionBox.Enabled = False
            methodBox.Enabled = False
            datePicker.Enabled = False
            unitBox.Enabled = False
            amountBox.Enabled = False
            itemsTable.Enabled = False
            unitNameBox.Enabled = False
        End If
        For Each r In Tables("钱款流水_Table1")
            ' Contains is used, so rows with 选中 and rows with 选中-已收 both show as ticked.
            r.Checked = r.Item("应收款状态").contains("选中")
        Next
        Functions.Execute("设置表格样式", "钱款流水_Table1")
        Tables("钱款流水_Table1").DefaultRowHeight = 35
    End Sub


End Module
