Imports Xunit

Public Class ProjectTests
    <Fact>
    Public Sub OpeningConnectsTheDataSources()
        Dim output As String = Run("", "show sources")
        ' The jet source points at lt.mdb inside the temporary session folder that Run creates.
        Assert.Matches("lt \(jet\): Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/.*/invoicing-\w+/lt.mdb;Persist Security Info=False", output)
        Assert.Contains("LiteInvoiceNew2024 (sqlite): Data Source=", output)
    End Sub

    <Fact>
    Public Sub OpeningHidesTheBaseTablesAndSetsTheTitle()
        Dim output As String = Run("", "show tables")
        Assert.Contains("title: 纺织开票助手", output)
        ' Every base table is listed as hidden.
        For Each hidden As String In {"dbo_开票流水", "dbo_开票流水明细表", "表格样式"}
            Assert.Contains(vbLf & hidden & " (hidden)", output)
        Next
        ' The invoice main table is listed directly before its hidden base table.
        Assert.Contains(vbLf & "开票流水 (main)" & vbLf & "dbo_开票流水 (hidden)", output)
        Assert.Contains(vbLf & "dbo_钱款流水" & vbLf, output)
    End Sub

    <Fact>
    Public Sub TheInvoiceMainTableOpensTheDetailWindow()
        ' Choosing dbo_钱款流水 as the main table does not reopen the closed detail window; choosing
        ' 开票流水 again reopens it with the same empty tables.
        Dim r As String() = Replies(Run("", "show 开票流水明细窗口", "main dbo_钱款流水", "close 开票流水明细窗口", "show 开票流水明细窗口", "main 开票流水", "show 开票流水明细窗口"))
        Assert.Contains("== 开票流水明细窗口_Table1: 0 rows, current -1, row height 30", r(1))
        Assert.Contains("== 开票流水明细窗口_Table2: 0 rows, current -1, row height 30", r(1))
        Assert.StartsWith("== window 开票流水明细窗口 (closed)", r(4))
        Assert.Equal(r(1), r(6))
    End Sub

    <Fact>
    Public Sub EnabledTableStylesShowOnlyTheirColumns()
        ' The Table1 and 开票流水 styles are enabled, and Table2's is disabled; reply 4 follows the
        ' style window show, and 6 follows the 开票流水 show after Button1.
        Dim output As String = Run(Invoices & "insert into 表格样式 (表名, 样式, 是否启用) values ('开票流水明细窗口_Table1','品名|80|金额|60',1),('开票流水明细窗口_Table2','流水单号|80',0),('开票流水','开票流水单号|100|状态|40',1);",
            "show 开票流水明细窗口", "select 开票流水 1", "open 表格样式", "show 表格样式", "click 表格样式 Button1", "show 开票流水", "show 表格样式")
        Dim r As String() = Replies(output)
        ' Enabled styles show only their columns, with widths in parentheses, here on KP1's two
        ' lines.
        Assert.Contains("     品名(80) | 金额(60)" & vbLf & ">0 [ ] 棉布 | 500" & vbLf & " 1 [ ] 麻布 | 100", r(1))
        ' The disabled style leaves Table2 with its default columns.
        Assert.Contains("     流水单号 | 日期 | 流水方向", r(1))
        ' After a 开票流水 row is selected, the style window filters to that table's style.
        Assert.Contains("1 rows, current 0, row height 20, filter 表名='开票流水'", r(4))
        Assert.Contains("     开票流水单号(100) | 状态(40)" & vbLf, r(6))
        ' Button1 applies the styles and closes the style window.
        Assert.Contains("== window 表格样式 (closed)", r(7))
    End Sub
End Class
