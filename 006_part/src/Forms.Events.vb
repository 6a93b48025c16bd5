' Handles grid events and one command for invoice-flow records, keeping all editing behind the
' 开票编辑 form. A row double-click and 新增开票 both set the shared Vars for state and current number
' before opening that form, and edits are cancelled while it is closed. Moving the current row of
' 开票流水 reloads and subtotals two detail grids in 开票流水明细窗口, or opens that window if it is closed.
' Option Compare Text makes the string checks here case-insensitive.
Option Compare Text
Imports Foxtable

Public Module UserCode


    ''' <summary>
    ''' 编辑前
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' Any cell edit is refused while the edit form is closed, so grid data changes only
        ' through that form.
        If OO_00oOO.Forms("开票编辑").Opened = False Then
            e.Cancel = True
            Return
        End If

    End Sub

    ''' <summary>
    ''' 行数据切换后
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        If e.Table.Name = "开票流水" Then
            If OO_00oOO.Forms("开票流水明细窗口").Opened = True Then
                If e.Table.Current IsNot Nothing Then
                    ' Concatenating with an empty string turns a null number into an empty string,
                    ' and doubling single quotes keeps the value inside the SQL literal.
                    Dim 单号 As String = ("" & e.Table.Current("开票流水单号")).Replace("'", "''")
                    OO_00oOO.Tables("开票流水明细窗口_Table1").Fill("select * from dbo_开票流水明细表 where 开票流水单号='" & 单号 & "'", "LiteInvoiceNew2024")

                    OO_00oOO.Tables("开票流水明细窗口_Table2").Fill("select * from dbo_钱款流水 where 开票流水单号='" & 单号 & "'", "LiteInvoiceNew2024")

                    Dim RptTotal As New SubtotalGroup  '汇总分组数据实例
                    RptTotal.GroupOn = "品名"   '指定分组列
                    RptTotal.TotalOn = "金额"  '设定汇总列
                    With OO_00oOO.Tables("开票流水明细窗口_Table1")
                        ' Clearing first means each row change leaves exactly one subtotal group
                        ' on the grid.
                        .SubtotalGroups.Clear()
                        .SubtotalGroups.Add(RptTotal)   '设定分组汇总 
                        .Subtotal(False)
                    End With


                    Dim RptTotal2 As New SubtotalGroup  '汇总分组数据实例
                    RptTotal2.GroupOn = "开票流水单号"   '指定分组列
                    RptTotal2.TotalOn = "流水金额"  '设定汇总列
                    With OO_00oOO.Tables("开票流水明细窗口_Table2")
                        .SubtotalGroups.Clear()
                        .SubtotalGroups.Add(RptTotal2)   '设定分组汇总 
                        .Subtotal(False)
                    End With

                    OO_00oOO.Functions.Execute("设置表格样式", "开票流水明细窗口_Table1")
                    OO_00oOO.Functions.Execute("设置表格样式", "开票流水明细窗口_Table2")


                End If
            Else
                '加载窗口
                OO_00oOO.Forms("开票流水明细窗口").Open()
            End If

        End If

    End Sub

    ''' <summary>
    ''' 双击单元格后
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub DoubleClick(ByVal e As Foxtable.CellClickEventArgs)
        '开票编辑
        If e.Row.Item("状态") <> "已审核" Then
            ' Any state other than 已审核, including an empty one, opens the form as 编辑, and approved
            ' rows open as 查看.
            OO_00oOO.Vars("开票流水单据状态") = "编辑"
        Else
            OO_00oOO.Vars("开票流水单据状态") = "查看"
        End If
        OO_00oOO.Vars("当前开票流水单号") = e.Row.Item("开票流水单号")

        OO_00oOO.Forms("开票编辑").Open()

    End Sub

    ''' <summary>
    ''' 新增开票
    ''' </summary>
    Public Sub 新增开票()
        Dim r As Foxtable.DataRow = OO_00oOO.DataTables("dbo_开票流水").AddNew()
        ' The format gives 14 digits, so numbers look like KP followed by the year down to the
        ' second.
        r("开票流水单号") = "KP" & Format(Date.Now, "yyyyMMddHHmmss")
        OO_00oOO.Vars("开票流水主表新增行") = r
        OO_00oOO.Vars("当前开票流水单号") = r("开票流水单号")
        OO_00oOO.Vars("开票流水单据状态") = "新增"
        OO_00oOO.Forms("开票编辑").Open()
    End Sub

End Module
