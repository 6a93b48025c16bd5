' Settles the selected items in 钱款流水_Table1 against the amount in NumericComboBox1 for the entry
' held in Vars 钱款流水当前行. The sum of 流水金额 over rows whose 应收款状态 is 选中 is compared with the payment.
' If they match, each such row becomes 选中-已收 and its 备注 gets the entry's 流水单号. On a shortfall or
' surplus the user must confirm, and an entry for the difference is then added to dbo_钱款流水. After
' any completed path the held entry is saved, the form closes and dbo_钱款流水 reloads.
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
        Dim amountBox As WinForm.NumericComboBox
        t = Tables("钱款流水_Table1")
        amountBox = e.Form.Controls("NumericComboBox1")

        Dim payment As Double = amountBox.Value
        ' Example: selected items of 300 and 200 give an itemsTotal of 500.
        Dim itemsTotal As Double = t.Compute("sum(流水金额)", "应收款状态='选中'")

        ' Rounding to two decimals absorbs floating-point error, e.g. a sum of 0.1 and 0.2 against
        ' a payment of 0.3 still counts as an exact match.
        If Math.Round(itemsTotal - payment, 2) = 0 Then
            For Each r As Row In t.Rows
                If r.Item("应收款状态") = "选中" Then
                    ' The note is appended, not replaced, so a row keeps every earlier 单号 note.
                    ' The 查看 query in AQU6yoftJsrCpoLsu finds these rows by this 备注 text.
                    r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                    r.Item("应收款状态") = "选中-已收"
                    r.Save()
                End If
            Next
            ' Only the held entry changes here; it is saved after the branches.
            Vars.Var("钱款流水当前行")("状态") = "已出票"
        ElseIf (itemsTotal - payment > 0 And itemsTotal > 0) Then
            Dim answer As DialogResult = MessageBox.Show("汇款金额小于应收应付金额，是否继续？", "提示",
                                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = System.Windows.Forms.DialogResult.Yes Then
                For Each r As Row In t.Rows
                    If r.Item("应收款状态") = "选中" Then
                        r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        r.Item("应收款状态") = "选中-已收"
                        ' Unlike the other two branches, this one also sets each settled row's 状态
                        ' to 已出票.
                        r.Item("状态") = "已出票"
                        r.Save()
                    End If
                Next

                Vars.Var("钱款流水当前行")("状态") = "已出票"

                ' Shortfall, e.g. payment 450, itemsTotal 500. A new entry of 50 is recorded. 汇出 maps
                ' to 应付 and 汇入 to 应收; any other direction leaves it blank.
                Dim differenceRow As Row = Tables("dbo_钱款流水").AddNew
                differenceRow.Item("日期") = Date.Today
                ' The number is HK followed by the 14-digit yyyyMMddHHmmss timestamp.
                differenceRow.Item("流水单号") = "HK" & Format(Date.Now, "yyyyMMddHHmmss")
                differenceRow.Item("单位编号") = Vars.Var("钱款流水当前行")("单位编号")
                differenceRow.Item("单位名称") = Vars.Var("钱款流水当前行")("单位名称")
                If Vars.Var("钱款流水当前行")("流水方向") = "汇出" Then
                    differenceRow.Item("流水方向") = "应付"
                ElseIf Vars.Var("钱款流水当前行")("流水方向") = "汇入" Then
                    differenceRow.Item("流水方向") = "应收"
                End If
                differenceRow.Item("流水金额") = itemsTotal - payment
                ' 公账 becomes 差额 and 现金 becomes 差额现金. The new-entry query in AQU6yoftJsrCpoLsu
                ' excludes 差额现金 rows, so it does not list a cash difference.
                If Vars.Var("钱款流水当前行")("流水方式") = "公账" Then
                    differenceRow.Item("流水方式") = "差额"
                ElseIf Vars.Var("钱款流水当前行")("流水方式") = "现金" Then
                    differenceRow.Item("流水方式") = "差额现金"
                End If
                differenceRow.Item("经手人") = User.Name
                differenceRow.Item("备注") = Vars.Var("钱款流水当前行")("流水单号") & "的应收/应付金额"
                differenceRow.Item("状态") = "已出票"
                differenceRow.Save()

            Else
                ' Answering No returns before anything is changed or saved, and the form stays
                ' open.
                Exit Sub
            End If
        ElseIf itemsTotal - payment < 0 And itemsTotal > 0 Then
            Dim answer As DialogResult = MessageBox.Show("汇款金额大于应收应付金额，是否继续？", "提示",
                                                       MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = System.Windows.Forms.DialogResult.Yes Then
                For Each r As Row In t.Rows
                    If r.Item("应收款状态") = "选中" Then
                        r.Item("备注") = r.Item("备注") & "--单号" & Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        r.Item("应收款状态") = "选中-已收"
                        r.Save()
                    End If
                Next

                Vars.Var("钱款流水当前行")("状态") = "已出票"

                Dim differenceRow As Row = Tables("dbo_钱款流水").AddNew
                differenceRow.Item("日期") = Date.Today
                differenceRow.Item("流水单号") = "HK" & Format(Date.Now, "yyyyMMddHHmmss")
                differenceRow.Item("单位编号") = Vars.Var("钱款流水当前行")("单位编号")
                differenceRow.Item("单位名称") = Vars.Var("钱款流水当前行")("单位名称")
                differenceRow.Item("流水方向") = Vars.Var("钱款流水当前行")("流水方向")
                ' Surplus, e.g. payment 600, itemsTotal 500. A 100 entry keeps the payment's direction.
                differenceRow.Item("流水金额") = payment - itemsTotal
                differenceRow.Item("流水方式") = "差额"
                differenceRow.Item("经手人") = User.Name
                differenceRow.Item("备注") = Vars.Var("钱款流水当前行")("流水单号") & "的多余金额"
                ' The row is marked 选中, and the new-entry query only picks rows with an empty
                ' 应收款状态, so this row is not listed there.
                differenceRow.Item("应收款状态") = "选中"
                differenceRow.Save()

            Else
                Exit Sub
            End If
        End If
        ' This is also reached when itemsTotal ≤ 0 and the amounts differ. In that case no items were
        ' marked.
        Vars.Var("钱款流水当前行").Save()
        e.Form.Close()
        ' Reloading dbo_钱款流水 brings in the rows saved above, including any new difference entry.
        DataTables("dbo_钱款流水").Load(True)

    End Sub


End Module
