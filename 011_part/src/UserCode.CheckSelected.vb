' When the form opens, ticks each row of 钱款流水_Table1 whose 应收款状态 is exactly 选中, and leaves other
' rows' checked state unchanged.
Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 窗体打开
    ''' </summary>
    ''' <param name="e">可用于取消打开窗体等操作</param>
    Public Sub AnY6PzlfdEI1PIgPk(ByVal e As FormEventArgs)

        For Each r As Row In Tables("钱款流水_Table1").Rows
            If r.Item("应收款状态") = "选中" Then
                r.Checked = True
            End If
        Next
    End Sub


End Module
