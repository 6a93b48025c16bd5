' Handles check and double-click events on a Foxtable form. Checking a row needs a value in
' DropBox1; the row is then marked 选中 and tagged with the current 开票流水单号, and TextBox5 shows the
' checked total.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.WinForm

Public Module UserCode
    Public Sub BeforeCheckRow(ByVal e As RowColEventArgs)

        Dim DropBox1 As WinForm.DropDownBox
        DropBox1 = e.Form.Controls("DropBox1")

        ' Setting e.Cancel blocks the check, so AfterCheckRow only sees rows checked after
        ' DropBox1 has a value.
        If DropBox1.Value = "" Then
            MessageBox.Show("请先选择单位")
            e.Cancel = True
        End If
    End Sub
    Public Sub AfterCheckRow(ByVal e As RowColEventArgs)
        If e.Row.Checked = True Then
            e.Row("选中") = "选中"
            e.Row("开票流水单号") = Vars("当前开票流水单号")
        Else
            e.Row("选中") = ""
            e.Row("开票流水单号") = ""
        End If

        DataTables("dbo_钱款流水").Load(True)

        Dim Textbox5 As WinForm.TextBox
        Textbox5 = e.Form.Controls("TextBox5")
        ' The sum is recomputed after every check or uncheck; two marked rows of 100 and 50 show
        ' 150.
        Textbox5.Text = Tables("开票编辑_Table1").Compute("sum(流水金额)", "选中='选中'")

    End Sub
    Public Sub DoubleClick(ByVal e As CellClickEventArgs)

        Dim DropBox1 As WinForm.DropDownBox
        DropBox1 = e.Form.Controls("DropBox1")

        ' A double-click fills DropBox1, which satisfies the test in BeforeCheckRow.
        DropBox1.Value = e.Row("单位编号")

    End Sub

End Module
