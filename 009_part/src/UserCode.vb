' Handles check and double-click events on the 钱款流水_Table1 table. Double-clicking a row filters to
' its unit and stores the unit in a shared variable. A check is refused if that stored unit is
' empty, unless the state is "新增". After a check, rows are regrouped and 流水金额 is totaled by
' checked state.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.WinForm

Public Module UserCode

    Public Sub BeforeCheckRow(ByVal e As Foxtable.RowColEventArgs)

        ' When the state is "新增", the unit check is skipped.
        If Vars.Var("钱款流水当前行状态") <> "新增" Then
            If Vars.Var("钱款流水当前行")("单位编号") = "" Then
                MessageBox.Show("当前单位不能为空")
                e.Cancel = True
            End If
        End If

    End Sub

    Public Sub AfterCheckRow(ByVal e As Foxtable.RowColEventArgs)

        If e.Row.Checked Then
            e.Row("应收款状态") = "选中"
        Else
            e.Row("应收款状态") = ""
        End If

        Dim sg As New Foxtable.SubtotalGroup()
        sg.GroupOn = "应收款状态"
        sg.TotalOn = "流水金额"

        With Tables("钱款流水_Table1")
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(sg)

            ' Rebuilding subtotals totals checked and unchecked rows apart.
            .Subtotal(False)
        End With


    End Sub

    Public Sub DoubleClick(ByVal e As Foxtable.CellClickEventArgs)
        ' Doubling quotes keeps a value like O'Neil from ending the filter text early.
        Tables("钱款流水_Table1").Filter = "单位编号='" & Replace(e.Row("单位编号"), "'", "''") & "'"
        Vars.Var("钱款流水当前行")("单位编号") = e.Row("单位编号")
        Vars.Var("钱款流水当前行")("单位名称") = e.Row("单位名称")


    End Sub

End Module
