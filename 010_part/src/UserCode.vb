' Event handlers for the forms of an invoicing ledger: money flows (钱款流水), deductions (抵扣流水),
' invoice flows (开票流水) with their detail lines, and unit (单位) pickers. The handlers share state
' through OO_00oOO.Vars entries such as 当前开票流水单号, 开票流水单据状态 (新增, 编辑 or 查看) and 开票总金额, so a window's
' load handler must set or read these before its submit and save handlers use them. The usual path
' is that a load handler fills the form tables with SQL, the user ticks rows, and a save handler
' writes status markers back with SQLReplaceFor or row saves. It then reloads the affected
' DataTables so that other windows show the change. Option Compare Text makes the module's VB
' string comparisons with = and Like case-insensitive.
Option Compare Text
Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' literal in the SQL and filter
    ''' strings built below; for example, a'b becomes a''b. Nothing converts to an empty string
    ''' through Convert.ToString.
    ''' </summary>
    Private Function SqlEscape(ByVal value As Object) As String
        Return System.Convert.ToString(value).Replace("'", "''")
    End Function

#Region "钱款流水"
    ''' <summary>
    ''' Fills the selection list according to 钱款流水当前行状态. In 新增 mode it shows open receivables and
    ''' payables whose 应收款状态 is still empty, leaving out 差额现金 rows. In 查看 mode it shows the marked
    ''' rows whose 备注 contains the current flow's 流水单号, which is the note that AVS0wBnQ4blDbkG5x
    ''' appends when it settles them. For any other state value the table keeps whatever it held
    ''' before.
    ''' </summary>
    Public Sub AQU6yoftJsrCpoLsu(ByVal e As Foxtable.FormEventArgs) '钱款流水单据选择窗口加载 填充应收应付流水 设置选中状态
        Dim directionBox As WinForm.ComboBox = e.Form.Controls("ComboBox2")
        Dim methodBox As WinForm.ComboBox = e.Form.Controls("ComboBox3")
        Dim datePicker As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim amountBox As WinForm.NumericComboBox = e.Form.Controls("NumericComboBox1")
        Dim itemsTable As WinForm.Table = e.Form.Controls("Table1")
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")

        Dim row As Row
        If OO_00oOO.Vars.Var("钱款流水当前行状态") = "新增" Then
            OO_00oOO.Tables("钱款流水_Table1").Fill("select * from dbo_钱款流水 where (流水方向='应收' or 流水方向='应付') and (应收款状态='' or 应收款状态 is null) and 流水方式 <> '差额现金'", "LiteInvoiceNew2024", False)
        ElseIf OO_00oOO.Vars.Var("钱款流水当前行状态") = "查看" Then
            OO_00oOO.Tables("钱款流水_Table1").Fill("select * from dbo_钱款流水 where (流水方向='应收' or 流水方向='应付') and 应收款状态 like '%选中%' and 备注 like '%" & SqlEscape(OO_00oOO.Vars.Var("钱款流水当前行")("流水单号")) & "%'", "LiteInvoiceNew2024", False)
        End If
        ' Once the current flow is 已出票, every input on the window is disabled so that a settled
        ' flow cannot be changed here. Nothing in this handler enables them again.
        If OO_00oOO.Tables("dbo_钱款流水").Current IsNot Nothing AndAlso OO_00oOO.Tables("dbo_钱款流水").Current("状态") = "已出票" Then
            directionBox.Enabled = False
            methodBox.Enabled = False
            datePicker.Enabled = False
            unitBox.Enabled = False
            amountBox.Enabled = False
            itemsTable.Enabled = False
            unitNameBox.Enabled = False
        End If

        ' Contains is used, so both 选中 and 选中-已收 rows come up ticked and already-settled items
        ' stay visible as selected.
        For Each row In OO_00oOO.Tables("钱款流水_Table1")
            row.Checked = row("应收款状态").contains("选中")
        Next

        OO_00oOO.Functions.Execute("设置表格样式", "钱款流水_Table1")
        OO_00oOO.Tables("钱款流水_Table1").DefaultRowHeight = 35
    End Sub
    ''' <summary>
    ''' Ticks only rows whose 应收款状态 is exactly 选中, so settled 选中-已收 rows are not ticked. It never
    ''' unticks a row.
    ''' </summary>
    Public Sub AnY6PzlfdEI1PIgPk(ByVal e As Foxtable.FormEventArgs) '窗口加载时 设置钱款流水选中状态
        Dim row As Row
        For Each row In OO_00oOO.Tables("钱款流水_Table1").Rows
            If row("应收款状态") = "选中" Then
                row.Checked = True
            End If
        Next
    End Sub
    Public Sub AZJgrWOvbiWzUTg37(ByVal e As Foxtable.FormEventArgs) '撤销编辑
        ' Discards unsaved edits of the current row, if there is one.
        If OO_00oOO.Tables("dbo_钱款流水").Current IsNot Nothing Then OO_00oOO.Tables("dbo_钱款流水").Current.Reject()
    End Sub

#End Region

#Region "抵扣流水"
    ''' <summary>
    ''' Commits the chosen value. When the dropdown belongs to a table cell (DropTable set), the
    ''' cell edit is finished; otherwise the form's DropDownBox writes its own value.
    ''' </summary>
    Public Sub A0Cp8UnE7K3fgvq57(ByVal e As Foxtable.DropDownClosedEventArgs) '关闭下拉时写入值
        If e.Form.DropTable IsNot Nothing Then
            e.Form.DropTable.FinishEditing()
        Else
            e.Form.DropDownBox.WriteValue()
        End If
    End Sub
#End Region

#Region "表内下拉单位选择"
    ''' <summary>
    ''' Filters the unit list as the user types, matching the text anywhere in 单位名称 or 联系人. Typing
    ''' ab gives the filter 单位名称 Like '%ab%' Or 联系人 Like '%ab%'. Empty text removes the filter.
    ''' </summary>
    Public Sub AA1qWJbhkQaGedkJy(ByVal e As Foxtable.ControlEventArgs) '按输入过滤单位
        Dim txt As String = e.Form.Controls("TextBox1").Text
        Dim t As Table = OO_00oOO.Tables("表内下拉单位选择_Table1")
        If txt = "" Then
            t.Filter = ""
        Else
            txt = "'%" & SqlEscape(txt) & "%'"
            t.Filter = "单位名称 Like " & txt & " Or 联系人 Like " & txt
        End If
    End Sub
    ''' <summary>
    ''' Up and Down move the list position by one, and Enter writes the current unit's 单位编号 into the
    ''' dropdown and closes it. Setting e.Cancel stops each handled key from also acting on the text
    ''' box.
    ''' </summary>
    Public Sub A6NhhPyLDDx82AXxf(ByVal e As Foxtable.ControlKeyEventArgs) '上下键移动 回车确定单位
        Dim t As Table = OO_00oOO.Tables("表内下拉单位选择_Table1")
        If e.KeyCode = Keys.Up Then
            t.Position = t.Position - 1
            e.Cancel = True
        ElseIf e.KeyCode = Keys.Down Then
            t.Position = t.Position + 1
            e.Cancel = True
        ElseIf e.KeyCode = Keys.Enter Then
            If t.Current IsNot Nothing Then
                e.Form.DropDownBox.Value = t.Current("单位编号")
            End If
            e.Cancel = True
            e.Form.DropDownBox.CloseDropdown()
        End If
    End Sub
#End Region

#Region "抵扣流水 抵扣 子窗口"
    '选择发票窗口
    Public Sub AAVyC3zcO4BG5Rso1(ByVal e As Foxtable.FormEventArgs) '抵扣流水详细添加 窗口加载 代码

        ' A new deduction number is made from dk and the current time to the second. It is stored
        ' in the shared variable that the copy, add and save handlers of this window read.
        If OO_00oOO.Vars.Var("当前抵扣流水状态") = "新增" Then
            OO_00oOO.Vars.Var("当前抵扣流水单号") = "dk" & Format(DateTime.Now, "yyyyMMddHHmmss")

            ' The left table lists 开入 invoice lines whose 抵扣状态 is still empty. The right table
            ' loads any rows already saved under the new number.
            OO_00oOO.Tables("抵扣流水_Table1").Fill("select 日期,单位编号,单位名称,dbo_开票流水.状态,方向,发票号码,品名,单价,数量,金额,抵扣状态 from dbo_开票流水 left join dbo_开票流水明细表 on dbo_开票流水.开票流水单号=dbo_开票流水明细表.开票流水单号 where (抵扣状态 is null or 抵扣状态 ='') and  方向='开入'", "LiteInvoiceNew2024", True)
            OO_00oOO.Tables("抵扣流水_Table2").Fill("select * from 抵扣流水 where 抵扣流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前抵扣流水单号")) & "'", "LiteInvoiceNew2024", False)
        ElseIf OO_00oOO.Vars.Var("当前抵扣流水状态") = "编辑" Then

            Dim row As Row
            OO_00oOO.Tables("抵扣流水_Table2").Fill("select * from 抵扣流水 where 抵扣流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前抵扣流水单号")) & "'", "LiteInvoiceNew2024", False)
            ' When editing, the left table shows the lines whose 抵扣状态 contains this deduction
            ' number, which AHFrB957OLIvldnd4 writes as the number followed by 已抵扣. All of them
            ' start ticked.
            OO_00oOO.Tables("抵扣流水_Table1").Fill("select 日期,单位编号,单位名称,dbo_开票流水.状态,方向,发票号码,品名,单价,数量,金额,抵扣状态 from dbo_开票流水 left join dbo_开票流水明细表 on dbo_开票流水.开票流水单号=dbo_开票流水明细表.开票流水单号 where 抵扣状态 like '%" & SqlEscape(OO_00oOO.Vars.Var("当前抵扣流水单号")) & "%'", "LiteInvoiceNew2024", True)

            For Each row In OO_00oOO.Tables("抵扣流水_Table1").Rows
                row.Checked = True
            Next


        End If
        ' Cells of 单位编号 in the detail table open the 表内下拉单位选择 form, whose filtering and key
        ' handling come from AA1qWJbhkQaGedkJy and A6NhhPyLDDx82AXxf.
        OO_00oOO.Tables("抵扣流水_Table2").Cols("单位编号").DropForm = "表内下拉单位选择"

        OO_00oOO.Functions.Execute("设置表格样式", "抵扣流水_Table1")
        OO_00oOO.Functions.Execute("设置表格样式", "抵扣流水_Table2")
        OO_00oOO.Tables("抵扣流水_Table1").DefaultRowHeight = 30
        OO_00oOO.Tables("抵扣流水_Table2").DefaultRowHeight = 30

    End Sub
    ''' <summary>
    ''' Rejects every unsaved change in both tables, which removes rows added by the copy or add
    ''' buttons, and then reloads 抵扣流水 so it matches the database again.
    ''' </summary>
    Public Sub AARAlFeintq6ZDe7j(ByVal e As Foxtable.FormEventArgs) '抵扣单据不保存关闭窗口时撤销本次抵扣
        Dim row As Row
        For Each row In OO_00oOO.Tables("抵扣流水_Table2")

            row.Reject()
        Next

        For Each row In OO_00oOO.Tables("抵扣流水_Table1")

            row.Reject()
        Next
        OO_00oOO.DataTables("抵扣流水").Load(True)
    End Sub
    ''' <summary>
    ''' Saves the deduction. For each ticked line, SQLReplaceFor stamps the number and 已抵扣 onto
    ''' every detail line in the database that has the same 发票号码, so the whole invoice is marked and
    ''' not just the one line.
    ''' </summary>
    Public Sub AHFrB957OLIvldnd4(ByVal e As Foxtable.ControlEventArgs) '保存抵扣信息并关闭窗口
        Dim row As Row
        For Each row In OO_00oOO.Tables("抵扣流水_Table1").Rows
            If row.Checked Then

                OO_00oOO.DataTables("dbo_开票流水明细表").SQLReplaceFor("抵扣状态", OO_00oOO.Vars.Var("当前抵扣流水单号") & "已抵扣", "发票号码='" & SqlEscape(row("发票号码")) & "'", False)
            Else
                ' Unchecked lines get their mark cleared, which releases them for another
                ' deduction, unless a ticked line of the same invoice (抵扣状态 mirrors the tick)
                ' keeps it.
                If OO_00oOO.Tables("抵扣流水_Table1").FindRow("发票号码='" & SqlEscape(row("发票号码")) & "' and 抵扣状态 <> ''") < 0 Then OO_00oOO.DataTables("dbo_开票流水明细表").SQLReplaceFor("抵扣状态", "", "发票号码='" & SqlEscape(row("发票号码")) & "'", False)
            End If
        Next
        ' The detail rows are saved after the marks, and then both invoice tables are reloaded so
        ' the lists show the new 抵扣状态 values.
        OO_00oOO.Tables("抵扣流水_Table2").Save()
        OO_00oOO.DataTables("开票流水").Load(True)
        OO_00oOO.DataTables("dbo_开票流水明细表").Load(True)

        e.Form.Close()
    End Sub
#End Region

#Region "抵扣流水 新增发票 责任链"
    ''选择发票
    Public Sub AgK6AXxj7MQmo9CbZ(ByVal e As Foxtable.ControlEventArgs) '选中抵扣 代码

        ' copied counts the rows added in this pass, so the message at the end fires only when no
        ' row was ticked. existing holds the row count from before the loop, which FindRow results
        ' are compared against.
        Dim copied As Integer = 0
        Dim existing As Integer = OO_00oOO.Tables("抵扣流水_Table2").Rows.Count
        Dim row As Row
        For Each row In OO_00oOO.Tables("抵扣流水_Table1").Rows
            If row.Checked Then
                ' FindRow returns -1 when there is no match; only rows there before this pass
                ' count. Exit Sub stops the loop, but rows already added earlier in this pass
                ' stay in Table2.
                Dim found As Integer = OO_00oOO.Tables("抵扣流水_Table2").FindRow("发票号码='" & row("发票号码") & "'")
                If found >= 0 AndAlso found < existing Then
                    MessageBox.Show("这张发票已经勾选抵扣")
                    Exit Sub
                End If
                copied = copied + 1
                ' Each ticked invoice line becomes a new detail row under the current deduction
                ' number. The invoice's 日期 goes into 发票日期, while 抵扣日期 is today.
                Dim copy As Row = OO_00oOO.Tables("抵扣流水_Table2").AddNew()
                copy("抵扣流水单号") = OO_00oOO.Vars.Var("当前抵扣流水单号")
                copy("抵扣日期") = DateTime.Today '日期

                copy("单位编号") = row("单位编号")
                copy("单位名称") = row("单位名称")
                copy("发票号码") = row("发票号码")
                copy("发票日期") = row("日期")
                copy("品名") = row("品名")
                copy("单价") = row("单价")
                copy("数量") = row("数量")
                copy("金额") = row("金额")
            End If
        Next
        ' Nothing copied means nothing was checked.
        If copied < 1 Then
            MessageBox.Show("请先勾选没抵扣的发票")
        End If
    End Sub

    ''' <summary>
    ''' Adds a blank detail row stamped with the current deduction number and today's date, for the
    ''' user to fill in by hand.
    ''' </summary>
    Public Sub AACXttiDN5f9R5khS(ByVal e As Foxtable.ControlEventArgs) '抵扣流水详细新增
        Dim row As Row = OO_00oOO.Tables("抵扣流水_Table2").AddNew()
        row("抵扣流水单号") = OO_00oOO.Vars.Var("当前抵扣流水单号")
        row("抵扣日期") = DateTime.Today '日期
    End Sub
#End Region

#Region "开票流水明细窗口"
    ''' <summary>
    ''' Styles both tables and adds subtotals: the line table is grouped by 品名 summing 金额, and the
    ''' flow table by 开票流水单号 summing 流水金额. The groups are cleared first so that they do not pile up
    ''' when the window loads again.
    ''' </summary>
    Public Sub AmgOGhfXGqfOCZQtp(ByVal e As Foxtable.FormEventArgs)
        OO_00oOO.Tables("开票流水明细窗口_Table1").DefaultRowHeight = 30
        OO_00oOO.Tables("开票流水明细窗口_Table2").DefaultRowHeight = 30
        OO_00oOO.Functions.Execute("设置表格样式", "开票流水明细窗口_Table1")
        OO_00oOO.Functions.Execute("设置表格样式", "开票流水明细窗口_Table2")

        Dim lineGroup As New Foxtable.SubtotalGroup
        lineGroup.GroupOn = "品名"
        lineGroup.TotalOn = "金额"

        With OO_00oOO.Tables("开票流水明细窗口_Table1")
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(lineGroup)
            .Subtotal(False)
        End With
        Dim flowGroup As New Foxtable.SubtotalGroup
        flowGroup.GroupOn = "开票流水单号"
        flowGroup.TotalOn = "流水金额"

        With OO_00oOO.Tables("开票流水明细窗口_Table2")
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(flowGroup)
            .Subtotal(False)
        End With
    End Sub
#End Region

#Region "单位信息"
    ''' <summary>
    ''' Unlocks the unit table for editing. AX3e8yVCdcdiioLx3 locks it again.
    ''' </summary>
    Public Sub AK63dKnBVDCsgkdRY(ByVal e As Foxtable.FormEventArgs) '编辑
        OO_00oOO.Tables("dbo_单位信息").AllowEdit = True
    End Sub
    Public Sub AX3e8yVCdcdiioLx3(ByVal e As Foxtable.FormEventArgs) '取消编辑
        ' Discards the edits, if there is a current row, and locks the table again.
        If OO_00oOO.Tables("dbo_单位信息").Current IsNot Nothing Then OO_00oOO.Tables("dbo_单位信息").Current.Reject()
        OO_00oOO.Tables("dbo_单位信息").AllowEdit = False
    End Sub

#End Region

#Region "钱款流水金额"
    ''' <summary>
    ''' Rejects a negative amount and cancels the event. Zero is accepted.
    ''' </summary>
    Public Sub Aj5Dj7Gey5YzT3Z5m(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value < 0 Then
            MessageBox.Show("请输入正确金额")
            e.Cancel = True
        End If
    End Sub
#End Region

#Region "抵扣流水 抵扣 删除一行 责任链"
    ''' <summary>
    ''' Deletes the current detail row and frees its invoice in the left table by unticking every
    ''' line with the same 发票号码 and clearing 抵扣状态 in memory. The invoice number is read before
    ''' Delete because the row cannot be used afterwards. The database mark is cleared when the
    ''' window is saved, since unticked lines are released there.
    ''' </summary>
    Public Sub A9AkANf3ptCZWvhN4(ByVal e As Foxtable.ControlEventArgs)
        If OO_00oOO.Tables("抵扣流水_Table2").Current IsNot Nothing Then
            Dim row As Foxtable.Row
            Dim invoiceNumber As String
            invoiceNumber = OO_00oOO.Tables("抵扣流水_Table2").Current("发票号码")
            OO_00oOO.Tables("抵扣流水_Table2").Current.Delete()
            For Each row In OO_00oOO.Tables("抵扣流水_Table1").Rows
                If row("发票号码") = invoiceNumber Then
                    row.Checked = False
                    row("抵扣状态") = ""
                End If
            Next
        End If
    End Sub

#End Region

#Region "开票编辑窗口加载"
    ''' <summary>
    ''' Loads the invoice edit window. Table1 gets the money flows linked to the current invoice
    ''' number and Table2 its detail lines. The 品名 column offers the values already used in
    ''' dbo_开票流水明细表 as a combo list.
    ''' </summary>
    Public Sub A9yataqjE5aZhSuae(ByVal e As Foxtable.FormEventArgs) '开票编辑窗口加载 按单据状态填写和锁定控件
        Dim directionBox As WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim datePicker As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim statusBox As WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim textBox3 As WinForm.TextBox = e.Form.Controls("TextBox3")
        Dim remarkBox As WinForm.TextBox = e.Form.Controls("TextBox4")
        Dim addLineButton As WinForm.Button = e.Form.Controls("Button1")
        Dim deleteLineButton As WinForm.Button = e.Form.Controls("Button2")
        Dim submitButton As WinForm.Button = e.Form.Controls("Button3")
        Dim issueButton As WinForm.Button = e.Form.Controls("Button4")
        Dim revokeButton As WinForm.Button = e.Form.Controls("Button5")
        Dim flowsTable As WinForm.Table = e.Form.Controls("Table1")
        Dim linesTable As WinForm.Table = e.Form.Controls("Table2")

        OO_00oOO.Tables("开票编辑_Table1").Fill("select * from dbo_钱款流水 where 开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "LiteInvoiceNew2024", False)
        OO_00oOO.Tables("开票编辑_Table2").Fill("select * from dbo_开票流水明细表 where 开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "LiteInvoiceNew2024", False)
        OO_00oOO.Tables("开票编辑_Table1").DefaultRowHeight = 30
        OO_00oOO.Tables("开票编辑_Table2").DefaultRowHeight = 30
        OO_00oOO.Tables("开票编辑_Table2").Cols("品名").ComboList = OO_00oOO.DataTables("dbo_开票流水明细表").SQLGetComboListString("品名", "", "")

        ' 新增 starts a draft (预开, today, blue) with the issue and revoke buttons off. 编辑 copies the
        ' stored header and shows 开票进行中. 查看 shows the stored status in red and disables every
        ' listed control except the revoke button. Any other value changes no control.
        Select Case OO_00oOO.Vars.Var("开票流水单据状态")
            Case "新增"
                statusBox.Value = "预开"
                datePicker.Value = DateTime.Today
                statusBox.ForeColor = Color.Blue
                issueButton.Enabled = False
                revokeButton.Enabled = False
                linesTable.Enabled = True
                OO_00oOO.Tables("开票编辑_Table2").AllowEdit = True
            Case "编辑"
                Dim invoiceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").SQLFind("开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "", 0)
                If invoiceRow IsNot Nothing Then
                    directionBox.Value = invoiceRow("方向")
                    datePicker.Value = invoiceRow("日期")
                    unitBox.Value = invoiceRow("单位编号")
                    unitNameBox.Value = invoiceRow("单位名称")
                    statusBox.Value = "开票进行中"
                    remarkBox.Value = invoiceRow("备注")
                End If
                linesTable.Enabled = True
                revokeButton.Enabled = False
                OO_00oOO.Tables("开票编辑_Table2").AllowEdit = True
            Case "查看"
                Dim invoiceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").SQLFind("开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "", 0)
                If invoiceRow IsNot Nothing Then
                    directionBox.Value = invoiceRow("方向")
                    datePicker.Value = invoiceRow("日期")
                    unitBox.Value = invoiceRow("单位编号")
                    unitNameBox.Value = invoiceRow("单位名称")
                    statusBox.Value = invoiceRow("状态")
                    remarkBox.Value = invoiceRow("备注")
                    statusBox.ForeColor = Color.Red
                End If
                directionBox.Enabled = False
                datePicker.Enabled = False
                unitBox.Enabled = False
                unitNameBox.Enabled = False
                statusBox.Enabled = False
                textBox3.Enabled = False
                remarkBox.Enabled = False
                addLineButton.Enabled = False
                deleteLineButton.Enabled = False
                submitButton.Enabled = False
                flowsTable.Enabled = False
                linesTable.Enabled = False
                issueButton.Enabled = False
        End Select
        ' The invoice total is taken from the loaded lines and kept in 开票总金额. ApLmioa2NKYglZai7
        ' compares it with the selected payments, and the line-delete and unit-change handlers
        ' recompute it.
        OO_00oOO.Vars.Var("开票总金额") = OO_00oOO.Tables("开票编辑_Table2").Compute("sum(金额)")
        OO_00oOO.Functions.Execute("设置表格样式", "开票编辑_Table1")
        OO_00oOO.Functions.Execute("设置表格样式", "开票编辑_Table2")

        ' Grouping the flows on 选中 shows separate 流水金额 totals for selected and unselected flows.
        Dim group As New Foxtable.SubtotalGroup
        group.GroupOn = "选中"
        group.TotalOn = "流水金额"

        With OO_00oOO.Tables("开票编辑_Table1")
            .SubtotalGroups.Clear()
            .SubtotalGroups.Add(group)
            .Subtotal(False)
        End With
    End Sub
    ''' <summary>
    ''' Reloads the invoice tables after the edit window closes so the main lists show any saved
    ''' changes.
    ''' </summary>
    Public Sub AeBeyr4Qqnai1k64y(ByVal e As Foxtable.FormEventArgs) '开票编辑窗口关闭后 重新加载开票流水
        OO_00oOO.DataTables("dbo_开票流水").Load(False)
        OO_00oOO.DataTables("dbo_开票流水明细表").Load(False)
    End Sub
#End Region

#Region "开票编辑保存关闭窗口"
    Public Sub ApLmioa2NKYglZai7(ByVal e As Foxtable.ControlEventArgs) '保存开票流水 修改应收/应付状态
        Dim datePicker As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim directionBox As WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim remarkBox As WinForm.TextBox = e.Form.Controls("TextBox4")

        ' Only rows whose stored 选中 column equals 选中 count. That marker is written by
        ' AIAJ0vobnFG17HNLs, not by the tick boxes.
        Dim selectedPayments As Double = OO_00oOO.Tables("开票编辑_Table1").Compute("sum(流水金额)", "选中='选中'")
        ' difference is the invoice total minus the selected payments. With lines totalling 1000 and
        ' selected payments of 800, difference is 200 and a receivable or payable of 200 is booked.
        ' With selected payments of 1200, difference is -200 and a remittance of 200 is booked in the
        ' else branch.
        Dim difference As Decimal = OO_00oOO.Vars.Var("开票总金额") - selectedPayments
        ' When the invoice exceeds the payments, both answers to the cash question book a 已出票 flow
        ' for the shortfall, linked to this invoice and marked 选中. They differ only in 流水方式 (差额现金
        ' or 差额汇款) and the note. A 开入 invoice gives 应付 and any other direction gives 应收.
        If difference > 0 Then
            Dim answer As DialogResult = MessageBox.Show("当前开票金额大于汇款金额，是否继续", "提示", MessageBoxButtons.YesNo)
            If answer = DialogResult.Yes Then
                Dim cashAnswer As DialogResult = MessageBox.Show("是否把差额记录为现金", "提示", MessageBoxButtons.YesNo)
                If cashAnswer = DialogResult.Yes Then
                    Dim differenceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_钱款流水").AddNew(1)
                    differenceRow("开票流水单号") = OO_00oOO.Vars.Var("当前开票流水单号")
                    differenceRow("流水单号") = "HK" & Format(DateTime.Now, "yyyyMMddHHmmss")
                    differenceRow("日期") = DateTime.Today '日期
                    differenceRow("单位编号") = unitBox.Value
                    differenceRow("单位名称") = unitNameBox.Value
                    differenceRow("状态") = "已出票"
                    If directionBox.Value = "开入" Then
                        differenceRow("流水方向") = "应付"
                    Else
                        differenceRow("流水方向") = "应收"
                    End If

                    differenceRow("流水金额") = difference
                    differenceRow("流水方式") = "差额现金"
                    differenceRow("经手人") = OO_00oOO.User.Name
                    differenceRow("选中") = "选中"
                    ' The note carries the invoice number and 流水方式 contains 差额, which is what
                    ' AJCS1DXMB4LdhtGlg matches when it deletes these rows on revoke.
                    differenceRow("备注") = "开票" & OO_00oOO.Vars.Var("当前开票流水单号") & "的应收款~~~开票金额大于汇款金额（记录为现金）"
                    differenceRow.Save()
                    '新增一笔钱款流水 已出票
                Else
                    Dim differenceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_钱款流水").AddNew(1)
                    differenceRow("开票流水单号") = OO_00oOO.Vars.Var("当前开票流水单号")
                    differenceRow("流水单号") = "HK" & Format(DateTime.Now, "yyyyMMddHHmmss")
                    differenceRow("日期") = DateTime.Today '日期
                    differenceRow("单位编号") = unitBox.Value
                    differenceRow("单位名称") = unitNameBox.Value
                    differenceRow("状态") = "已出票"
                    If directionBox.Value = "开入" Then
                        differenceRow("流水方向") = "应付"
                    Else
                        differenceRow("流水方向") = "应收"
                    End If

                    differenceRow("流水金额") = difference
                    differenceRow("流水方式") = "差额汇款"
                    differenceRow("经手人") = OO_00oOO.User.Name
                    differenceRow("选中") = "选中"
                    differenceRow("备注") = "开票" & OO_00oOO.Vars.Var("当前开票流水单号") & "的应收款~~~开票金额大于汇款金额"
                    differenceRow.Save()
                End If
            Else
                ' Declining the first prompt leaves the save unfinished and the window open, with
                ' nothing written.
                Exit Sub
            End If
        ElseIf difference < 0 Then
            Dim answer As DialogResult = MessageBox.Show("当前开票金额小于汇款金额，是否继续", "提示", MessageBoxButtons.YesNo)
            If answer = DialogResult.Yes Then
                '新增一笔钱款流水 已出票
                Dim differenceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_钱款流水").AddNew(1)
                differenceRow("流水单号") = "HK" & Format(DateTime.Now, "yyyyMMddHHmmss")
                differenceRow("日期") = DateTime.Today '日期
                differenceRow("单位编号") = unitBox.Value
                differenceRow("单位名称") = unitNameBox.Value

                If directionBox.Value = "开入" Then
                    differenceRow("流水方向") = "汇出"
                Else
                    differenceRow("流水方向") = "汇入"
                End If

                ' difference is negative here, so it is flipped to a positive amount.
                differenceRow("流水金额") = difference * -1
                differenceRow("流水方式") = "差额"
                differenceRow("经手人") = OO_00oOO.User.Name
                differenceRow("备注") = "开票" & OO_00oOO.Vars.Var("当前开票流水单号") & "的差额~~~开票金额小于汇款金额"
                differenceRow.Save()
            Else
                Exit Sub
            End If
        End If
        ' Only 编辑 mode writes the header here and sets it to 已审核. In 新增 mode this handler does not
        ' touch the header row.
        If OO_00oOO.Vars.Var("开票流水单据状态") = "编辑" Then
            Dim invoiceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").SQLFind("开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "", 0)
            invoiceRow("方向") = directionBox.Value
            invoiceRow("日期") = datePicker.Value
            invoiceRow("状态") = "已审核"
            invoiceRow("单位编号") = unitBox.Value
            invoiceRow("单位名称") = unitNameBox.Value
            invoiceRow("备注") = remarkBox.Value
            invoiceRow.Save()
        End If
        ' Selected flows of this invoice become 已出票. Unselected ones lose their status first and
        ' their link second. The order matters because the status update finds rows by 开票流水单号;
        ' clearing the link first would leave their status unchanged.
        OO_00oOO.DataTables("dbo_钱款流水").SQLReplaceFor("状态", "已出票", "选中 = '选中' and 开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
        OO_00oOO.DataTables("dbo_钱款流水").SQLReplaceFor("状态", "", "选中 ='' and 开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
        OO_00oOO.DataTables("dbo_钱款流水").SQLReplaceFor("开票流水单号", "", "选中 ='' and 开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
        ' Every detail line of the invoice is marked 已出票. The reloads that follow refresh the
        ' lists, and the detail window's tables are reloaded only while that window is open.
        OO_00oOO.DataTables("dbo_开票流水明细表").SQLReplaceFor("状态", "已出票", "开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
        OO_00oOO.DataTables("dbo_开票流水").Load(True)
        OO_00oOO.DataTables("dbo_开票流水明细表").Load(True)
        OO_00oOO.DataTables("开票流水").Load(True)
        OO_00oOO.DataTables("dbo_钱款流水").Load(True)
        If OO_00oOO.Forms("开票流水明细窗口").Opened Then
            OO_00oOO.Tables("开票流水明细窗口_Table1").DataTable.Load(True)
            OO_00oOO.Tables("开票流水明细窗口_Table2").DataTable.Load(True)
        End If
        e.Form.Close()
    End Sub
#End Region

#Region "钱款流水 责任链模式 选择单位后确定下拉view按输入过滤条件"
    ''' <summary>
    ''' While the unit dropdown is open, filters its list by the typed text across 单位名称 and 联系人 in
    ''' the same way as the in-table picker. Empty text shows all units.
    ''' </summary>
    Public Sub AT0tHkAPpn2mdO8fK(ByVal e As Foxtable.ControlEventArgs) ' 单位编号 输入时过滤下拉单位
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
            If box.Text = "" Then
                t.Filter = ""
            Else
                Dim s As String = "'%" & SqlEscape(box.Text) & "%'"
                t.Filter = "单位名称 Like " & s & " Or 联系人 Like " & s
            End If
        End If

    End Sub
    ''' <summary>
    ''' Closes an open dropdown when the box loses focus.
    ''' </summary>
    Public Sub A8okVzajxTOOURV6E(ByVal e As Foxtable.ControlEventArgs) ' 单位编号 失去焦点代码()
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            box.CloseDropdown(False)
        End If

    End Sub
    ''' <summary>
    ''' Any key press opens the dropdown, so typing goes straight into filtering.
    ''' </summary>
    Public Sub A1HQVTuZpWfZMPl8K(ByVal e As Foxtable.ControlKeyPressEventArgs) ' 单位编号 按键时打开下拉
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If Not box.DroppedDown Then
            box.OpenDropDown()
        End If
    End Sub
    ''' <summary>
    ''' While open, Up and Down move through the list, and e.Cancel keeps the keys from acting on
    ''' the box itself.
    ''' </summary>
    Public Sub AbTuS7AiXEDSgzC9x(ByVal e As Foxtable.ControlKeyEventArgs) ' 单位编号 上下键移动下拉选择
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
            If e.KeyCode = Keys.Up Then
                t.Position = t.Position - 1
                e.Cancel = True
            ElseIf e.KeyCode = Keys.Down Then
                t.Position = t.Position + 1
                e.Cancel = True
            End If
        End If
    End Sub
#End Region

#Region "下拉单位选择"
    ''' <summary>
    ''' Applies the box's current text as the filter when the dropdown opens, so the list appears
    ''' already narrowed. It then puts focus back on the box so typing continues there.
    ''' </summary>
    Public Sub AVrzaTCVmXISjWodD(ByVal e As Foxtable.FormEventArgs) ' 下拉单位选择窗口加载 按输入过滤
        Dim txt As String = e.Form.DropDownBox.Text
        Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
        If txt = "" Then
            t.Filter = ""
        Else
            txt = "'%" & SqlEscape(txt) & "%'"
            t.Filter = "单位名称 Like " & txt & " Or 联系人 Like " & txt
        End If
        e.Form.DropDownBox.Select()
    End Sub
    ''' <summary>
    ''' Acts only when the close was a selection: the current unit's 单位编号 goes into the box, and the
    ''' value is committed to the table cell or the box as in A0Cp8UnE7K3fgvq57.
    ''' </summary>
    Public Sub AH1xteC0sTI8FDLFj(ByVal e As Foxtable.DropDownClosedEventArgs) ' 单位编号 关闭下拉视图代码
        If e.Selected Then

            Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
            If t.Current IsNot Nothing Then

                e.Form.DropDownBox.Text = t.Current("单位编号")
            End If

            If e.Form.DropTable IsNot Nothing Then
                e.Form.DropTable.FinishEditing()
            Else
                e.Form.DropDownBox.WriteValue()
            End If

        End If
    End Sub
#End Region

#Region "开票编辑 增加一行开票清单"
    ''' <summary>
    ''' Limits the 表格样式 table to the entries for the current table's name.
    ''' </summary>
    Public Sub A68khZfk6FQpXhJ2a(ByVal e As Foxtable.FormEventArgs) '开票编辑窗口 代码()
        OO_00oOO.Tables("表格样式").Filter = "表名='" & OO_00oOO.CurrentTable.Name & "'"
    End Sub
    ''' <summary>
    ''' Submits the invoice header and its payment links. In 新增 mode the fields go into the row held
    ''' in 开票流水主表新增行, when that row exists. In 编辑 mode the stored row is found by number and
    ''' updated.
    ''' </summary>
    Public Sub AIAJ0vobnFG17HNLs(ByVal e As Foxtable.ControlEventArgs) '提交开票信息或者修改开票信息 
        Dim datePicker As WinForm.DateTimePicker = e.Form.Controls("DateTimePicker1")
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim statusBox As WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim directionBox As WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim remarkBox As WinForm.TextBox = e.Form.Controls("TextBox4")

        Dim row As Row
        If OO_00oOO.Vars.Var("开票流水单据状态") = "新增" Then
            If OO_00oOO.Vars.Var("开票流水主表新增行") Is Nothing = False Then
                OO_00oOO.Vars.Var("开票流水主表新增行")("方向") = directionBox.Value
                OO_00oOO.Vars.Var("开票流水主表新增行")("日期") = datePicker.Value '日期
                OO_00oOO.Vars.Var("开票流水主表新增行")("状态") = statusBox.Value
                OO_00oOO.Vars.Var("开票流水主表新增行")("单位编号") = unitBox.Value
                OO_00oOO.Vars.Var("开票流水主表新增行")("单位名称") = unitNameBox.Value
                OO_00oOO.Vars.Var("开票流水主表新增行")("备注") = remarkBox.Value
                OO_00oOO.Vars.Var("开票流水主表新增行").save()
            End If
        ElseIf OO_00oOO.Vars.Var("开票流水单据状态") = "编辑" Then
            Dim invoiceRow As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").SQLFind("开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "", 0)
            invoiceRow("方向") = directionBox.Value
            invoiceRow("日期") = datePicker.Value '日期
            invoiceRow("状态") = statusBox.Value
            invoiceRow("单位编号") = unitBox.Value
            invoiceRow("单位名称") = unitNameBox.Value
            invoiceRow("备注") = remarkBox.Value
            invoiceRow.Save()
        End If
        ' Each ticked flow is linked to this invoice and marked 选中, and each unticked one is
        ' unlinked and unmarked. Every row is saved. These 选中 markers are what ApLmioa2NKYglZai7
        ' later sums.
        For Each row In OO_00oOO.Tables("开票编辑_Table1").Rows
            If row.Checked Then

                row("开票流水单号") = OO_00oOO.Vars.Var("当前开票流水单号")
                row("选中") = "选中"

            Else
                row("开票流水单号") = ""
                row("选中") = ""
            End If
            row.Save()
        Next
        OO_00oOO.DataTables("dbo_开票流水").Load(True)
        OO_00oOO.DataTables("开票编辑_Table2").Load(True)
        OO_00oOO.DataTables("开票流水").Load(True)
        OO_00oOO.DataTables("dbo_钱款流水").Load(True)
        If OO_00oOO.Forms("开票流水明细窗口").Opened Then
            OO_00oOO.DataTables("开票流水明细窗口_Table1").Load(True)
            OO_00oOO.DataTables("开票流水明细窗口_Table2").Load(True)
        End If
        e.Form.Close()

    End Sub
#End Region

#Region "开票编辑"

    ''' <summary>
    ''' New detail lines are stamped with the current invoice number so that the save handlers'
    ''' number filters find them.
    ''' </summary>
    Public Sub AWYnX4biCFb00NYVJ(ByVal e As Foxtable.ControlEventArgs) '新增开票明细 增加一行
        Dim row As Row = OO_00oOO.Tables("开票编辑_Table2").AddNew()
        row("开票流水单号") = OO_00oOO.Vars.Var("当前开票流水单号")
    End Sub

    ''' <summary>
    ''' Deletes the current detail line, if any, and recomputes 开票总金额 from the lines that remain.
    ''' </summary>
    Public Sub ANfU4e6Qg4RvFNVoD(ByVal e As Foxtable.ControlEventArgs) '删除开票明细 删除一行
        If OO_00oOO.Tables("开票编辑_Table2").Current IsNot Nothing Then
            OO_00oOO.Tables("开票编辑_Table2").Current.Delete()
        End If

        OO_00oOO.Vars.Var("开票总金额") = OO_00oOO.Tables("开票编辑_Table2").Compute("sum(金额)")
    End Sub

#End Region


#Region "开票编辑删除开票流水"
    ''' <summary>
    ''' Acts only in 查看 mode. It sets the invoice back to 开票进行中, deletes the difference flows that
    ''' saving created, and clears the status of the linked flows and detail lines. The tables are
    ''' reloaded and the window closes in every mode.
    ''' </summary>
    Public Sub AJCS1DXMB4LdhtGlg(ByVal e As Foxtable.ControlEventArgs) '撤销出票 恢复开票进行中
        Dim statusBox As WinForm.TextBox = e.Form.Controls("TextBox2")
        If OO_00oOO.Vars.Var("开票流水单据状态") = "查看" Then

            Dim row As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").SQLFind("开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", "", 0)
            row("状态") = "开票进行中"
            row.Save()
            OO_00oOO.DataTables("dbo_钱款流水").SQLDeleteFor("备注 like '%" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "%' and 流水方式 like '%差额%'")
            OO_00oOO.DataTables("dbo_钱款流水").SQLReplaceFor("状态", "", "开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
            OO_00oOO.DataTables("dbo_开票流水明细表").SQLReplaceFor("状态", "", "开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "'", False)
            statusBox.ForeColor = Color.Blue
        End If
        OO_00oOO.DataTables("dbo_开票流水").Load(True)
        OO_00oOO.DataTables("dbo_开票流水明细表").Load(True)
        OO_00oOO.DataTables("开票流水").Load(True)
        OO_00oOO.DataTables("dbo_钱款流水").Load(True)
        If OO_00oOO.Forms("开票流水明细窗口").Opened Then
            OO_00oOO.Tables("开票流水明细窗口_Table1").DataTable.Load(True)
            OO_00oOO.Tables("开票流水明细窗口_Table2").DataTable.Load(True)
        End If
        e.Form.Close()

    End Sub

#End Region

#Region "选择开入方 判断是现金还是转账"
    ''' <summary>
    ''' Reacts to a unit change except in 查看 mode. For a known unit it shows the unit name and lists
    ''' that unit's unsettled flows, both those that are unlinked and those already linked to this
    ''' invoice.
    ''' </summary>
    Public Sub Ao5xBy5IimS7L5ynC(ByVal e As Foxtable.ControlEventArgs) ' "选择开入方 判断是现金还是转账"
        Dim unitBox As WinForm.DropDownBox = e.Form.Controls("DropBox1")
        Dim unitRow As Foxtable.DataRow
        Dim unitNameBox As WinForm.TextBox = e.Form.Controls("TextBox1")
        If OO_00oOO.Vars.Var("开票流水单据状态") <> "查看" Then
            unitRow = OO_00oOO.DataTables("dbo_单位信息").Find("单位编号='" & SqlEscape(unitBox.Value) & "'", "", 0)
            If unitRow Is Nothing = False Then

                unitNameBox.Value = unitRow("单位名称")
                OO_00oOO.Tables("开票编辑_Table1").Fill("select * from dbo_钱款流水 where (状态 is null or 状态='') and (开票流水单号='" & SqlEscape(OO_00oOO.Vars.Var("当前开票流水单号")) & "' or 开票流水单号 is null or 开票流水单号='') and 单位编号='" & SqlEscape(unitBox.Value) & "'", "LiteInvoiceNew2024", False)

            Else
                unitNameBox.Value = ""


                OO_00oOO.Tables("开票编辑_Table1").Fill("select * from dbo_钱款流水 where (状态 is null or 状态='') and (开票流水单号 is null or 开票流水单号='')", "LiteInvoiceNew2024", False)
                OO_00oOO.Functions.Execute("设置表格样式", "开票编辑_Table1")

                OO_00oOO.DataTables("dbo_开票流水明细表").DeleteFor("开票流水单号='" & OO_00oOO.Vars.Var("当前开票流水单号") & "'")

                OO_00oOO.Vars.Var("开票总金额") = OO_00oOO.Tables("开票编辑_Table2").Compute("sum(金额)")
            End If
            ' Outside 新增 mode, ticks are restored from each flow's stored 选中 marker. In 新增 mode
            ' the ticks are left as the fill produced them.
            If OO_00oOO.Vars.Var("开票流水单据状态") <> "新增" Then
                Dim flowRow As Row
                For Each flowRow In OO_00oOO.Tables("开票编辑_Table1").Rows
                    If flowRow("选中") = "选中" Then
                        flowRow.Checked = True
                    Else
                        flowRow.Checked = False
                    End If
                Next
            End If
        End If
    End Sub
#End Region

#Region "开票编辑责任链 单位编号 提示确定下拉view按输入过滤条件"
    ''' <summary>
    ''' Same filtering as AT0tHkAPpn2mdO8fK, for the invoice window's unit box. It works on the same
    ''' 下拉单位选择_Table1 list.
    ''' </summary>
    Public Sub AKbYJDyOn9St1JBrr(ByVal e As Foxtable.ControlEventArgs) ' 单位编号 输入时过滤下拉单位
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
            If box.Text = "" Then
                t.Filter = ""
            Else
                Dim s As String = "'%" & SqlEscape(box.Text) & "%'"
                t.Filter = "单位名称 Like " & s & " Or 联系人 Like " & s
            End If
        End If

    End Sub
    ''' <summary>
    ''' Closes an open dropdown when the box loses focus.
    ''' </summary>
    Public Sub AQh7ozhk8zLqLLXt8(ByVal e As Foxtable.ControlEventArgs) ' 单位编号 失去焦点代码()
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            box.CloseDropdown(False)
        End If

    End Sub
    ''' <summary>
    ''' Any key press opens the dropdown.
    ''' </summary>
    Public Sub AAF0maldnIcX2ezto(ByVal e As Foxtable.ControlKeyPressEventArgs) ' 单位编号 按键时打开下拉
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If Not box.DroppedDown Then
            box.OpenDropDown()
        End If
    End Sub
    ''' <summary>
    ''' While open, Up and Down move through the list instead of acting on the box.
    ''' </summary>
    Public Sub AdXrYttArwMVHR4Xo(ByVal e As Foxtable.ControlKeyEventArgs) ' 单位编号 上下键移动下拉选择
        Dim box As Foxtable.WinForm.DropDownBox = e.Sender
        If box.DroppedDown Then
            Dim t As Table = OO_00oOO.Tables("下拉单位选择_Table1")
            If e.KeyCode = Keys.Up Then
                t.Position = t.Position - 1
                e.Cancel = True
            ElseIf e.KeyCode = Keys.Down Then
                t.Position = t.Position + 1
                e.Cancel = True
            End If
        End If
    End Sub



#End Region

#Region "单位信息编辑关闭窗口"
    ''' <summary>
    ''' Saves the current unit row and closes the editor.
    ''' </summary>
    Public Sub AAyPK2xQCnoqL0Ihu(ByVal e As Foxtable.ControlEventArgs) '关闭窗口
        OO_00oOO.Tables("dbo_单位信息").Current.Save()
        e.Form.Close()
    End Sub

#End Region


#Region "钱款流水单据选择窗口计算"
    ''' <summary>
    ''' Settles the selected receivables and payables against the amount entered for the current
    ''' flow. itemsTotal is compared with payment after rounding to two decimals, and each branch
    ''' marks the 选中 rows as 选中-已收. Each branch also appends a note naming the current 流水单号.
    ''' </summary>
    Public Sub AVS0wBnQ4blDbkG5x(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = OO_00oOO.Tables("钱款流水_Table1")
        Dim amountBox As WinForm.NumericComboBox = e.Form.Controls("NumericComboBox1")

        Dim payment As Double = amountBox.Value

        ' itemsTotal sums only rows whose 应收款状态 is exactly 选中. Rows already marked 选中-已收 are
        ' not counted again.
        Dim itemsTotal As Double = t.Compute("sum(流水金额)", "应收款状态='选中'")
        ' Rounding absorbs float noise: items of 500.00 against a payment of 500.004 give
        ' Math.Round(-0.004, 2) = 0, which is treated as an exact match.
        If Math.Round(itemsTotal - payment, 2) = 0 Then
            Dim row As Foxtable.Row
            For Each row In t.Rows
                If row("应收款状态") = "选中" Then
                    ' This note is what the 查看 fill in AQU6yoftJsrCpoLsu searches for with 备注 like
                    ' the 流水单号.
                    row("备注") = row("备注") & "--单号" & OO_00oOO.Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                    row("应收款状态") = "选中-已收"
                    row.Save()
                End If
            Next

            OO_00oOO.Vars.Var("钱款流水当前行")("状态") = "已出票"


        ElseIf itemsTotal - payment > 0 And itemsTotal > 0 Then
            Dim answer As DialogResult = MessageBox.Show("汇款金额小于应收应付金额，是否继续？", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = DialogResult.Yes Then

                Dim row As Foxtable.Row
                For Each row In t.Rows
                    If row("应收款状态") = "选中" Then
                        row("备注") = row("备注") & "--单号" & OO_00oOO.Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        row("应收款状态") = "选中-已收"
                        row("状态") = "已出票"
                        row.Save()
                    End If
                Next

                OO_00oOO.Vars.Var("钱款流水当前行")("状态") = "已出票"
                '钱款流水增加一行，结余/不足部分记录为钱款流水
                Dim differenceRow As Row = OO_00oOO.Tables("dbo_钱款流水").AddNew
                differenceRow("日期") = DateTime.Today
                differenceRow("流水单号") = "HK" & Format(DateTime.Now, "yyyyMMddHHmmss")
                differenceRow("单位编号") = OO_00oOO.Vars.Var("钱款流水当前行")("单位编号")
                differenceRow("单位名称") = OO_00oOO.Vars.Var("钱款流水当前行")("单位名称")
                ' 汇出 maps to 应付 and 汇入 to 应收, and 公账 maps to 差额 and 现金 to 差额现金. Any other value
                ' leaves that field unset.
                If OO_00oOO.Vars.Var("钱款流水当前行")("流水方向") = "汇出" Then
                    differenceRow("流水方向") = "应付"
                ElseIf OO_00oOO.Vars.Var("钱款流水当前行")("流水方向") = "汇入" Then
                    differenceRow("流水方向") = "应收"
                End If
                differenceRow("流水金额") = itemsTotal - payment
                If OO_00oOO.Vars.Var("钱款流水当前行")("流水方式") = "公账" Then
                    differenceRow("流水方式") = "差额"
                ElseIf OO_00oOO.Vars.Var("钱款流水当前行")("流水方式") = "现金" Then
                    differenceRow("流水方式") = "差额现金"
                End If
                differenceRow("经手人") = OO_00oOO.User.Name
                differenceRow("备注") = OO_00oOO.Vars.Var("钱款流水当前行")("流水单号") & "的应收/应付金额"
                differenceRow("状态") = "已出票"

                differenceRow.Save()
            Else
                Exit Sub
            End If
        ElseIf itemsTotal - payment < 0 And itemsTotal > 0 Then
            Dim answer As DialogResult = MessageBox.Show("汇款金额大于应收应付金额，是否继续？", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer = DialogResult.Yes Then

                Dim row As Foxtable.Row
                For Each row In t.Rows
                    If row("应收款状态") = "选中" Then
                        row("备注") = row("备注") & "--单号" & OO_00oOO.Vars.Var("钱款流水当前行")("流水单号") & " 回款了"
                        row("应收款状态") = "选中-已收"
                        row.Save()
                    End If
                Next

                OO_00oOO.Vars.Var("钱款流水当前行")("状态") = "已出票"
                '钱款流水增加一行，结余/不足部分记录为钱款流水
                Dim differenceRow As Row = OO_00oOO.Tables("dbo_钱款流水").AddNew
                differenceRow("日期") = DateTime.Today
                differenceRow("流水单号") = "HK" & Format(DateTime.Now, "yyyyMMddHHmmss")
                differenceRow("单位编号") = OO_00oOO.Vars.Var("钱款流水当前行")("单位编号")
                differenceRow("单位名称") = OO_00oOO.Vars.Var("钱款流水当前行")("单位名称")

                differenceRow("流水方向") = OO_00oOO.Vars.Var("钱款流水当前行")("流水方向")

                differenceRow("流水金额") = payment - itemsTotal
                differenceRow("流水方式") = "差额"
                differenceRow("经手人") = OO_00oOO.User.Name
                differenceRow("备注") = OO_00oOO.Vars.Var("钱款流水当前行")("流水单号") & "的多余金额"
                differenceRow("应收款状态") = "选中"
                differenceRow.Save()
            Else
                Exit Sub
            End If

        End If
        ' This is reached whenever neither prompt was declined, including when itemsTotal is zero
        ' or negative and no branch ran. The current row is then saved unchanged apart from any
        ' earlier edits.
        OO_00oOO.Vars.Var("钱款流水当前行").Save()
        e.Form.Close()
        OO_00oOO.DataTables("dbo_钱款流水").Load(True)

    End Sub
#End Region

#Region "设置钱款流水单据表格样式 代码"
    ''' <summary>
    ''' Reruns the styling function for the table named in the current 表格样式 row, then closes the
    ''' window.
    ''' </summary>
    Public Sub AjXAKL8ugPtyfHzY6(ByVal e As Foxtable.ControlEventArgs) ' 刷新 代码()
        OO_00oOO.Functions.Execute("设置表格样式", OO_00oOO.Tables("表格样式").Current("表名"))
        e.Form.Close()
    End Sub
#End Region

#Region "钱款流水（副）_Table1 表格样式"
    ''' <summary>
    ''' Sets the row height of the 钱款流水（副）_Table1 table when its form loads.
    ''' </summary>
    Public Sub AUcAQeFvJH7OsKRkw(ByVal e As Foxtable.FormEventArgs) '表格样式
        OO_00oOO.Tables("钱款流水（副）_Table1").DefaultRowHeight = 30
    End Sub

#End Region

End Module
