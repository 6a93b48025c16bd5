Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode


    ''' <summary>
    ''' 单击
    ''' </summary>
    ''' <param name="e">可用于取消的引发事件的事件参数</param>
    Public Sub AVS0wBnQ4blDbkG5x(ByVal e As ControlEventArgs)
        Dim t As Foxtable.Table
        Dim ncb As WinForm.NumericComboBox
        t = Tables("钱款流水_Table1")
        ncb = e.Form.Controls("NumericComboBox1")

        Dim a As Double = ncb.Value
        ' a is the payment, b is the total of the selected items. Example: items 300 + 200 give b
        ' = 500.
        Dim b As Double = t.Compute("sum(流水金额)", "应收款状态='选中'")

        If Math.Round(b - a, 2) = 0 Then
            For Each r As Row In t.Rows
                If r.Item("应收款状态") = "选中" Then
                    ' This appended number is what view mode searches remarks for.
                    r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                    r.Item("应收款状态") = "选中-已收"
                    r.Save()
                End If
            Next
            Vars.Var("钱款流水当前行")("状态") = "已出票"
        ElseIf (b - a > 0 And b > 0) Then
            Dim fruitDistribution As DialogResult = MessageBox.Show("汇款金额小于应收应付金额，是否继续？", "提示",
                                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If fruitDistribution = System.Windows.Forms.DialogResult.Yes Then
                For Each r As Row In t.Rows
                    If r.Item("应收款状态") = "选中" Then
                        r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        r.Item("应收款状态") = "选中-已收"
                        r.Item("状态") = "已出票"
                        r.Save()
                    End If
                Next

                Vars.Var("钱款流水当前行")("状态") = "已出票"

                ' Shortfall, e.g. a = 450, b = 500. A new entry of 50 is recorded. 汇出 maps to 应付
                ' and 汇入 to 应收; any other direction leaves it blank.
                Dim cccry As Row = Tables("dbo_钱款流水").AddNew
                cccry.Item("日期") = Date.Today
                cccry.Item("流水单号") = "HK" & Format(Date.Now, "yyyyMMddHHmmss")
                cccry.Item("单位编号") = Vars.Var("钱款流水当前行")("单位编号")
                cccry.Item("单位名称") = Vars.Var("钱款流水当前行")("单位名称")
                If Vars.Var("钱款流水当前行")("流水方向") = "汇出" Then
                    cccry.Item("流水方向") = "应付"
                ElseIf Vars.Var("钱款流水当前行")("流水方向") = "汇入" Then
                    cccry.Item("流水方向") = "应收"
                End If
                cccry.Item("流水金额") = b - a
                If Vars.Var("钱款流水当前行")("流水方式") = "公账" Then
                    cccry.Item("流水方式") = "差额"
                ElseIf Vars.Var("钱款流水当前行")("流水方式") = "现金" Then
                    ' 差额现金 entries are skipped by the new-mode load.
                    cccry.Item("流水方式") = "差额现金"
                End If
                cccry.Item("经手人") = User.Name
                cccry.Item("备注") = Vars.Var("钱款流水当前行")("流水单号") & "的应收/应付金额"
                cccry.Item("状态") = "已出票"
                cccry.Save()

            Else
                ' Declining returns without saving or closing.
                Exit Sub
            End If
        ElseIf b - a < 0 And b > 0 Then
            Dim fruitDistribution As DialogResult = MessageBox.Show("汇款金额大于应收应付金额，是否继续？", "提示",
                                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If fruitDistribution = System.Windows.Forms.DialogResult.Yes Then
                For Each r As Row In t.Rows
                    If r.Item("应收款状态") = "选中" Then
                        r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        r.Item("应收款状态") = "选中-已收"
                        r.Save()
                    End If
                Next

                Vars.Var("钱款流水当前行")("状态") = "已出票"

                Dim cccry As Row = Tables("dbo_钱款流水").AddNew
                cccry.Item("日期") = Date.Today
                cccry.Item("流水单号") = "HK" & Format(Date.Now, "yyyyMMddHHmmss")
                cccry.Item("单位编号") = Vars.Var("钱款流水当前行")("单位编号")
                cccry.Item("单位名称") = Vars.Var("钱款流水当前行")("单位名称")
                cccry.Item("流水方向") = Vars.Var("钱款流水当前行")("流水方向")
                ' Surplus, e.g. a = 600, b = 500. A 100 entry keeps the payment's direction.
                cccry.Item("流水金额") = a - b
                cccry.Item("流水方式") = "差额"
                cccry.Item("经手人") = User.Name
                cccry.Item("备注") = Vars.Var("钱款流水当前行")("流水单号") & "的多余金额"
                ' 选中 plus the payment number in the remark makes it appear checked when this
                ' payment is viewed.
                cccry.Item("应收款状态") = "选中"
                cccry.Save()

            Else
                Exit Sub
            End If
        End If
        ' This is also reached when b ≤ 0 and the amounts differ. In that case no items were
        ' marked.
        Vars.Var("钱款流水当前行").Save()
        e.Form.Close()
        DataTables("dbo_钱款流水").Load(True)

    End Sub


End Module
