' Code behind a deduction-batch form. On open, Table1 is filled with incoming invoice lines and
' Table2 with the rows of one batch. Buttons then copy ticked invoices into the batch, delete a
' batch row, add a blank row, or save. Saving stamps the matching invoice detail lines with the
' batch number and reloads the data. The mode and batch number are shared through Vars, so 新增抵扣 or
' 编辑抵扣 must set them before the form opens. Option Compare Text makes string comparisons such as
' the mode checks and the invoice match below case-insensitive.
Option Compare Text
Imports System.Net.Sockets
Imports Foxtable
Imports Foxtable.Extend
Imports Foxtable.Data
Imports Foxtable.OO_00oOO
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Math
Imports System.Data.SqlClient

Public Module UserCode

    Sub AAVyC3zcO4BG5Rso1(e As Foxtable.FormEventArgs)

        ' A new batch gets a number made of "dk" plus the current time down to the second. Its
        ' Table1 offers only incoming ('开入') lines whose status is still empty. Its Table2 query
        ' is expected to return no rows yet.
        If Vars("当前抵扣流水状态") = "新增" Then
            Vars("当前抵扣流水单号") = "dk" & Format(Date.Now, "yyyyMMddHHmmss")
            Tables("抵扣流水_Table1").Fill("select 日期,单位编号,单位名称,dbo_开票流水.状态,方向,发票号码,品名,单价,数量,金额,抵扣状态 from dbo_开票流水 left join dbo_开票流水明细表 on dbo_开票流水.开票流水单号=dbo_开票流水明细表.开票流水单号 where (抵扣状态 is null or 抵扣状态 ='') and  方向='开入'", "LiteInvoiceNew2024", True)
            Tables("抵扣流水_Table2").Fill("select * from 抵扣流水 where 抵扣流水单号='" & QuoteText(Vars("当前抵扣流水单号")) & "'", "LiteInvoiceNew2024", False)
        ElseIf Vars("当前抵扣流水状态") = "编辑" Then
            Tables("抵扣流水_Table2").Fill("select * from 抵扣流水 where 抵扣流水单号='" & QuoteText(Vars("当前抵扣流水单号")) & "'", "LiteInvoiceNew2024", False)
            ' Saving stamps lines with the batch number followed by "已抵扣", so the LIKE filter
            ' finds this batch's lines. Each one is pre-ticked so the tick state matches the saved
            ' batch.
            Tables("抵扣流水_Table1").Fill("select 日期,单位编号,单位名称,dbo_开票流水.状态,方向,发票号码,品名,单价,数量,金额,抵扣状态 from dbo_开票流水 left join dbo_开票流水明细表 on dbo_开票流水.开票流水单号=dbo_开票流水明细表.开票流水单号 where 抵扣状态 like '%" & QuoteText(Vars("当前抵扣流水单号")) & "%'", "LiteInvoiceNew2024", True)
            For Each r As Foxtable.Row In Tables("抵扣流水_Table1").Rows
                r.Checked = True
            Next
        End If

        ' Lets 单位编号 be picked from a form, which is mainly useful for rows added blank by the
        ' add-row button.
        Tables("抵扣流水_Table2").Cols("单位编号").DropForm = "表内下拉单位选择"
        Functions.Execute("设置表格样式", "抵扣流水_Table1")
        Functions.Execute("设置表格样式", "抵扣流水_Table2")
        Tables("抵扣流水_Table1").DefaultRowHeight = 30
        Tables("抵扣流水_Table2").DefaultRowHeight = 30
    End Sub

    Sub AARAlFeintq6ZDe7j(e As Foxtable.FormEventArgs)
        ' Rejecting discards every unsaved edit in both tables, and the reload then refreshes 抵扣流水
        ' from the store.
        For Each r As Foxtable.Row In Tables("抵扣流水_Table2")
            r.Reject()
        Next
        For Each r As Foxtable.Row In Tables("抵扣流水_Table1")
            r.Reject()
        Next
        DataTables("抵扣流水").Load(True)
    End Sub

    Sub AgK6AXxj7MQmo9CbZ(e As Foxtable.ControlEventArgs)

        Dim copied As Integer = 0
        Dim existing As Integer = Tables("抵扣流水_Table2").Rows.Count
        For Each r As Foxtable.Row In Tables("抵扣流水_Table1").Rows
            If r.Checked Then
                ' Only rows that were in Table2 before this pass count, so every ticked line of one
                ' invoice is copied. On the first duplicate invoice the loop stops, but rows
                ' already added stay in Table2.
                Dim found As Integer = Tables("抵扣流水_Table2").FindRow("发票号码='" & QuoteText(r("发票号码")) & "'")
                If found >= 0 AndAlso found < existing Then
                    MessageBox.Show("这张发票已经勾选抵扣")
                    Return
                End If
                copied = copied + 1
                Dim copy As Foxtable.Row = Tables("抵扣流水_Table2").AddNew()
                copy("抵扣流水单号") = Vars("当前抵扣流水单号")
                copy("抵扣日期") = Date.Today
                copy("单位编号") = r("单位编号")
                copy("单位名称") = r("单位名称")
                copy("发票号码") = r("发票号码")
                copy("发票日期") = r("日期")
                copy("品名") = r("品名")
                copy("单价") = r("单价")
                copy("数量") = r("数量")
                copy("金额") = r("金额")
            End If
        Next
        ' copied counts only rows actually added to Table2, so zero means nothing was ticked.
        If copied < 1 Then
            MessageBox.Show("请先勾选没抵扣的发票")
        End If
    End Sub

    Sub A9AkANf3ptCZWvhN4(e As Foxtable.ControlEventArgs)

        If Not Tables("抵扣流水_Table2").Current Is Nothing Then
            Dim invoiceNumber As String = Tables("抵扣流水_Table2").Current("发票号码")
            ' Deleting a row then unticks and blanks the status of each Table1 line with the same
            ' invoice number. At save, the empty status lets that invoice be released from the
            ' batch.
            Tables("抵扣流水_Table2").Current.Delete()

            For Each r2 As Foxtable.Row In Tables("抵扣流水_Table1").Rows
                If r2("发票号码") = invoiceNumber Then
                    r2.Checked = False
                    r2("抵扣状态") = ""
                End If
            Next
        End If


    End Sub

    Sub AHFrB957OLIvldnd4(e As Foxtable.ControlEventArgs)

        For Each r As Foxtable.Row In Tables("抵扣流水_Table1").Rows
            If r.Checked Then
                ' Status is keyed by invoice number, so every detail line with that number gets
                ' it. An unchecked line clears it, which releases the invoice from this batch,
                ' unless a ticked line of the same invoice (抵扣状态 mirrors the tick) keeps it.
                DataTables("dbo_开票流水明细表").SQLReplaceFor("抵扣状态", Vars("当前抵扣流水单号") & "已抵扣", "发票号码='" & QuoteText(r("发票号码")) & "'", False)
            ElseIf Tables("抵扣流水_Table1").FindRow("发票号码='" & QuoteText(r("发票号码")) & "' and 抵扣状态 <> ''") < 0 Then
                DataTables("dbo_开票流水明细表").SQLReplaceFor("抵扣状态", "", "发票号码='" & QuoteText(r("发票号码")) & "'", False)
            End If
        Next
        ' Detail statuses are written to the database first, then the batch rows are saved, then
        ' both invoice tables are reloaded so they show the new status.
        Tables("抵扣流水_Table2").Save()
        DataTables("开票流水").Load(True)
        DataTables("dbo_开票流水明细表").Load(True)
        e.Form.Close()
    End Sub

    Sub AACXttiDN5f9R5khS(e As Foxtable.ControlEventArgs)

        ' The blank row carries only the batch number and today's date, and the rest is entered by
        ' hand.
        Dim r As Foxtable.Row = Tables("抵扣流水_Table2").AddNew()
        r("抵扣流水单号") = Vars("当前抵扣流水单号")
        r("抵扣日期") = Date.Today
    End Sub

    Private Function QuoteText(v As Object) As String
        ' Doubling single quotes lets a value sit inside a SQL string literal, so O'Neil becomes
        ' O''Neil. A null value becomes an empty string.
        Return Convert.ToString(v).Replace("'", "''")
    End Function

    Sub 新增抵扣()
        Vars("当前抵扣流水状态") = "新增"
        Forms("抵扣流水").Open()
    End Sub

    Sub 编辑抵扣()
        Vars("当前抵扣流水状态") = "编辑"
        ' Edit mode reuses the batch number of the row currently selected in 抵扣流水, so a row must
        ' be selected.
        Vars("当前抵扣流水单号") = Tables("抵扣流水").Current("抵扣流水单号")
        Forms("抵扣流水").Open()
    End Sub
End Module
