' Handles table events: editing is allowed only while the 钱款流水 form is open, and a changed 单位编号
' refills 单位名称 from dbo_单位信息. Rows with a 开票流水单号 cannot be deleted. Double-click and 新增钱款流水 store
' a mode and row in Vars, then open the form.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub PrepareEdit(e As Foxtable.RowColEventArgs)
        ' Grid edits are cancelled while the form is closed.
        If Not Forms("钱款流水").Opened Then
            e.Cancel = True
        End If
    End Sub

    Public Sub DataColChanging(e As Foxtable.DataColEventArgs)
        '当单位编号改变时，把单位名称跟着改了
        If e.DataCol.Name = "单位编号" Then
            Dim dr As Foxtable.DataRow
            ' Single quotes are doubled to keep the SQL literal intact. If no unit matches, 单位名称
            ' keeps its old value.
            dr = DataTables("dbo_单位信息").SQLFind("单位编号='" & Convert.ToString(e.DataRow("单位编号")).Replace("'", "''") & "'", "", 0)
            If dr IsNot Nothing Then e.DataRow("单位名称") = dr("单位名称")
        End If
    End Sub

    Public Sub DataColChanged(e As Foxtable.DataColEventArgs)
        '当单位编号改变时，把单位名称跟着改了
        If e.DataCol.Name = "单位编号" Then
            Dim dr As Foxtable.DataRow
            dr = DataTables("dbo_单位信息").SQLFind("单位编号='" & Convert.ToString(e.DataRow("单位编号")).Replace("'", "''") & "'", "", 0)
            If dr IsNot Nothing Then e.DataRow("单位名称") = dr("单位名称")
        End If
    End Sub
    Public Sub BeforeDeleteDataRow(e As Foxtable.DataRowEventArgs)

        ' Only rows with an empty 开票流水单号 may be deleted.
        If e.DataRow("开票流水单号") = "" Then
            e.Continue = True
        Else
            MessageBox.Show("不能删除有开票数据的流水单")
            e.Cancel = True
        End If
    End Sub

    Public Sub CurrentChanged(e As Foxtable.TableEventArgs)
        If e.Table.Name = "dbo_钱款流水" Then
        End If
    End Sub
    Public Sub DoubleClick(e As Foxtable.CellClickEventArgs)
        ' Both Vars are set before Open, so they are in place when the form opens.
        Vars("钱款流水当前行状态") = "查看"
        Vars("钱款流水当前行") = e.Row
        Forms("钱款流水").Open
    End Sub
    Public Sub 新增钱款流水()
        Dim r As Foxtable.Row = Tables("dbo_钱款流水").AddNew()
        ' The number is HK followed by a 14-digit timestamp down to the second.
        r("流水单号") = "HK" & Format(Date.Now, "yyyyMMddHHmmss")
        Vars("钱款流水当前行状态") = "新增"
        Vars("钱款流水当前行") = r
        Forms("钱款流水").Open()
    End Sub
End Module
