' Sets a row's 抵扣状态 to 已勾选 when the row is checked, or to an empty string otherwise.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub AfterCheckRow(ByVal e As Foxtable.RowColEventArgs)
        If e.Row.Checked = True Then
            e.Row!抵扣状态 = "已勾选"
        Else
            e.Row!抵扣状态 = ""
        End If
    End Sub

End Module
