Imports Xunit

Public Class InvoiceTests
    <Fact>
    Public Sub TheInvoiceListFillsTheDetailWindowAndOpensTheEditor()
        ' With KP1 current, the detail window subtotals its lines (棉布 500 + 麻布 100 = 600) and its
        ' flow HK3 (500). Selecting row 1 switches the window to KP2's single 丝绸 line of 300.
        Dim r As String() = Replies(Run(Invoices, "show 开票流水", "show 开票流水明细窗口", "edit 开票流水 0 备注 x", "select 开票流水 1", "show 开票流水明细窗口",
            "close 开票流水明细窗口", "select 开票流水 0", "show 开票流水明细窗口", "dblclick 开票流水 0", "show vars", "close 开票编辑", "dblclick 开票流水 1", "show vars"))
        Assert.Contains("开票流水: 2 rows, current 0,", r(1))
        Assert.Contains("subtotal 品名 (金额): 棉布 = 500; 麻布 = 100; total = 600", r(2))
        Assert.Contains(">0 [ ] HK3 | 2026-12-03 | 汇出 | 公账 | U002 | 东方布业 | 500 | KP1", r(2))
        Assert.Contains("subtotal 开票流水单号 (流水金额): KP1 = 500; total = 500", r(2))
        ' The list refuses edits through PrepareEdit, and selecting a row after the detail window
        ' was closed opens it again, as r(8) shows with no closed mark.
        Assert.StartsWith("refused: PrepareEdit", r(3))
        Assert.Contains("subtotal 品名 (金额): 丝绸 = 300; total = 300", r(5))
        Assert.StartsWith("== window 开票流水明细窗口" & vbLf, r(8))
        ' KP1, still 开票进行中, opens the editor in 编辑 mode, while KP2, already 已审核, opens it in 查看.
        Assert.Contains("开票流水单据状态 = 编辑" & vbLf & "当前开票流水单号 = KP1", r(10))
        Assert.Contains("开票流水单据状态 = 查看" & vbLf & "当前开票流水单号 = KP2", r(13))
    End Sub

    <Fact>
    Public Sub NewInvoiceOpensTheEditorInAddMode()
        ' A new invoice gets today's date, KP followed by 14 digits, and status 预开 in blue, with
        ' Button4 and Button5 disabled.
        Dim r As String() = Replies(Run("", "menu 新增开票", "show 开票编辑", "show vars"))
        Assert.Contains("DateTimePicker1 = " & Today, r(2))
        Assert.Contains("TextBox2 = 预开 (Blue)", r(2))
        Assert.Contains("Button4 =  (disabled)" & vbLf & "Button5 =  (disabled)", r(2))
        Assert.Matches("开票流水单据状态 = 新增", r(3))
        Assert.Matches("当前开票流水单号 = KP\d{14}", r(3))
    End Sub

    <Fact>
    Public Sub TheEditorShowsTheSavedInvoice()
        ' KP1 shows U002, HK3 ticked, HK4 unticked and a total of 600. KP2 is audited, so its unit
        ' box, Button3, Button4 and its red status are locked, and only Button5 stays enabled.
        Dim r As String() = Replies(Run(Invoices, "dblclick 开票流水 0", "show 开票编辑", "show vars", "close 开票编辑", "dblclick 开票流水 1", "show 开票编辑"))
        Assert.Contains("ComboBox1 = 开入" & vbLf & "DateTimePicker1 = 2026-12-05" & vbLf & "DropBox1 = U002" & vbLf & "TextBox1 = 东方布业" & vbLf & "TextBox2 = 开票进行中", r(2))
        Assert.Contains("TextBox4 = 进货", r(2))
        Assert.Contains("0 [x] HK3 |", r(2))
        Assert.Contains(" 1 [ ] HK4 |", r(2))
        Assert.Contains("开票总金额 = 600", r(3))
        Assert.Contains("DropBox1 = U001 (disabled)", r(6))
        Assert.Contains("Button3 =  (disabled)" & vbLf & "Button4 =  (disabled)" & vbLf & "Button5 = " & vbLf, r(6))
        Assert.Contains("TextBox2 = 已审核 (disabled) (Red)", r(6))
    End Sub

    <Fact>
    Public Sub ChoosingTheUnitListsItsOpenFlows()
        Dim seed As String = Invoices & "insert into dbo_单位信息 (单位编号, 单位名称, 联系人) values ('U004','华美布行','赵六'); insert into dbo_钱款流水 (流水单号, 单位编号) values ('HK5','U004');"
        ' Typing 华 leaves 2 units, and Down then Enter commits U004 and lists its flow HK5. Typing
        ' 华 again appends to U004; leaving closes the list without committing, so U004 stays and
        ' U004华 shows as typed. Typing Z and pressing Enter with no match commits U004华Z, clears
        ' the name and lists every flow but HK3.
        Dim r As String() = Replies(Run(seed, "menu 新增开票", "type 开票编辑 DropBox1 华", "show 下拉单位选择", "key 开票编辑 DropBox1 Down", "key 开票编辑 DropBox1 Enter", "show 开票编辑",
            "type 开票编辑 DropBox1 华", "leave 开票编辑 DropBox1", "show 下拉单位选择", "show 开票编辑", "type 开票编辑 DropBox1 Z", "key 开票编辑 DropBox1 Enter", "show 开票编辑"))
        Assert.Contains("2 rows, current 0, row height 20, filter 单位名称 Like '%华%' Or 联系人 Like '%华%'", r(3))
        Assert.Contains("DropBox1 = U004" & vbLf & "TextBox1 = 华美布行", r(6))
        Assert.Contains("开票编辑_Table1: 1 rows", r(6))
        Assert.Contains("0 [ ] HK5 |", r(6))
        Assert.Contains("== window 下拉单位选择 (closed)", r(9))
        Assert.Contains("DropBox1 = U004 (typed U004华)" & vbLf & "TextBox1 = 华美布行", r(10))
        Assert.Contains("DropBox1 = U004华Z" & vbLf & "TextBox1 = " & vbLf, r(13))
        Assert.Matches("开票编辑_Table1: 4 rows[^=]*HK1[^=]*HK2[^=]*HK4[^=]*HK5", r(13))
    End Sub

    <Fact>
    Public Sub TickingFlowsNeedsAUnitAndLinksThem()
        Dim seed As String = Invoices & "insert into dbo_开票流水 (开票流水单号, 方向) values ('KP3','开出');"
        ' KP3 has no unit, so the first check shows 请先选择单位, and once the box is answered the tick
        ' is refused. Double-clicking HK1 takes U001; the three checks then leave only HK2 ticked
        ' and linked to KP3, so TextBox5 is 200.
        Dim r As String() = Replies(Run(seed, "dblclick 开票流水 2", "check 开票编辑_Table1 0", "OK", "dblclick 开票编辑_Table1 0",
            "check 开票编辑_Table1 0", "check 开票编辑_Table1 1", "check 开票编辑_Table1 0", "show 开票编辑"))
        Assert.Equal("message: 请先选择单位" & vbLf, r(2))
        Assert.StartsWith("refused: BeforeCheckRow", r(3))
        Assert.Contains("DropBox1 = U001" & vbLf & "TextBox1 = 华联纺织", r(8))
        Assert.Contains("TextBox5 = 200", r(8))
        Assert.Contains("0 [ ] HK1 | 2026-12-01 | 汇入 | 公账 | U001 | 华联纺织 | 300 |  |  |", r(8))
        Assert.Contains("1 [x] HK2 | 2026-12-02 | 汇入 | 公账 | U001 | 华联纺织 | 200 | KP3 | 选中 |", r(8))
    End Sub

    <Fact>
    Public Sub LinesDeriveAmountsAndTotalThisInvoice()
        ' 单价 4 and 数量 25 give 金额 100, and 金额 then stays fixed. 单价 5 gives 数量 100 / 5 = 20, 数量 10
        ' gives 单价 10, and 单价 3 gives 数量 33.33. A second line of 50 makes the total 150, Button2
        ' brings it back to 100, and 单价 0 leaves 33.33.
        Dim r As String() = Replies(Run(Invoices, "menu 新增开票", "click 开票编辑 Button1", "edit 开票编辑_Table2 0 单价 4", "edit 开票编辑_Table2 0 数量 25", "show 开票编辑_Table2", "show vars",
            "edit 开票编辑_Table2 0 单价 5", "show 开票编辑_Table2", "edit 开票编辑_Table2 0 数量 10", "show 开票编辑_Table2", "edit 开票编辑_Table2 0 单价 3", "show 开票编辑_Table2",
            "click 开票编辑 Button1", "edit 开票编辑_Table2 1 金额 50", "show vars", "click 开票编辑 Button2", "show vars", "edit 开票编辑_Table2 0 单价 0", "show 开票编辑_Table2"))
        Assert.Contains("|  |  | 4 | 25 | 100 |", r(5))
        Assert.Contains("开票总金额 = 100", r(6))
        Assert.Contains("|  |  | 5 | 20 | 100 |", r(8))
        Assert.Contains("|  |  | 10 | 10 | 100 |", r(10))
        Assert.Contains("|  |  | 3 | 33.33", r(12))
        Assert.Contains("| 100 |", r(12))
        Assert.Contains("开票总金额 = 150", r(15))
        Assert.Contains("开票总金额 = 100", r(17))
        Assert.Contains("|  |  | 0 | 33.33", r(19))
    End Sub

    <Fact>
    Public Sub SubmitSavesTheInvoiceItsFlowsAndLines()
        ' The line's 4 × 75 gives 金额 300. Submitting closes the editor and lists the invoice
        ' third, as 预开. HK1 is stored 选中 under the new number, while HK2 stays unticked.
        Dim r As String() = Replies(Run(Invoices, "menu 新增开票", "set 开票编辑 ComboBox1 开出", "type 开票编辑 DropBox1 华联", "key 开票编辑 DropBox1 Enter",
            "check 开票编辑_Table1 0", "click 开票编辑 Button1", "edit 开票编辑_Table2 0 单价 4", "edit 开票编辑_Table2 0 数量 75", "click 开票编辑 Button3", "show 开票流水", "show 开票编辑"))
        Assert.Contains("2 [ ] KP", r(10))
        Assert.Contains(" | " & Today & " | 开出 | U001 | 华联纺织 | 预开 |", r(10))
        Assert.StartsWith("== window 开票编辑 (closed)", r(11))
        Dim number As String = Execute("select 开票流水单号 from dbo_开票流水 where ID = 3")
        Assert.Equal("HK1|选中" & vbLf & "HK2|", Execute("select 流水单号, 选中 from dbo_钱款流水 where 开票流水单号 = '" & number & "' or 流水单号 = 'HK2'"))
        Assert.Equal("4|75|300", Execute("select 单价, 数量, 金额 from dbo_开票流水明细表 where 开票流水单号 = '" & number & "'"))
    End Sub

    <Fact>
    Public Sub IssuingWithEqualAmountsAuditsTheInvoice()
        Dim seed As String = Invoices & "insert into dbo_钱款流水 (流水单号, 流水方向, 单位编号, 流水金额, 开票流水单号, 选中) values ('HK5','汇出','U002',100,'KP1','选中'),('HK6','汇出','U002',70,'KP1','');"
        ' The ticked flows, HK3 500 + HK5 100 = 600, equal KP1's lines, so Button4 audits with no
        ' question. The invoice becomes 已审核 and the flows and lines 已出票, while the unticked HK6 is
        ' unlinked.
        Run(seed, "dblclick 开票流水 0", "click 开票编辑 Button4")
        Assert.Equal("已审核", Execute("select 状态 from dbo_开票流水 where 开票流水单号 = 'KP1'"))
        Assert.Equal("HK3|KP1|已出票" & vbLf & "HK5|KP1|已出票" & vbLf & "HK6||", Execute("select 流水单号, 开票流水单号, 状态 from dbo_钱款流水 where 流水单号 in ('HK3','HK5','HK6')"))
        Assert.Equal("已出票" & vbLf & "已出票", Execute("select 状态 from dbo_开票流水明细表 where 开票流水单号 = 'KP1'"))
    End Sub

    <Fact>
    Public Sub IssuingLinesAboveFlowsBooksTheDifference()
        ' Lines of 600 exceed flow HK3's 500. No keeps the editor open; Yes twice books the 100
        ' difference as a linked, ticked 应付 cash flow and audits KP1. The four seeded flows make
        ' the new row ID > 4.
        Dim r As String() = Replies(Run(Invoices, "dblclick 开票流水 0", "click 开票编辑 Button4", "No", "show 开票编辑", "click 开票编辑 Button4", "Yes", "Yes", "show 开票编辑"))
        Assert.Equal("message: 当前开票金额大于汇款金额，是否继续" & vbLf, r(2))
        Assert.StartsWith("== window 开票编辑" & vbLf, r(4))
        Assert.Equal("message: 是否把差额记录为现金" & vbLf, r(6))
        Assert.StartsWith("== window 开票编辑 (closed)", r(8))
        Assert.Equal("应付|差额现金|100|KP1|选中|已出票", Execute("select 流水方向, 流水方式, 流水金额, 开票流水单号, 选中, 状态 from dbo_钱款流水 where ID > 4"))
        Assert.Equal("已审核", Execute("select 状态 from dbo_开票流水 where 开票流水单号 = 'KP1'"))
    End Sub

    <Fact>
    Public Sub IssuingLinesBelowFlowsBooksTheSurplus()
        Dim seed As String = Invoices & "insert into dbo_钱款流水 (流水单号, 流水方向, 单位编号, 流水金额, 开票流水单号, 选中) values ('HK5','汇出','U002',200,'KP1','选中');"
        ' HK5 brings the ticked flows to 700 against lines of 600, so after Yes the 100 surplus is
        ' booked as a 汇出 差额 flow for U002.
        Dim r As String() = Replies(Run(seed, "dblclick 开票流水 0", "click 开票编辑 Button4", "Yes"))
        Assert.Equal("message: 当前开票金额小于汇款金额，是否继续" & vbLf, r(2))
        Assert.Equal("汇出|差额|100|U002", Execute("select 流水方向, 流水方式, 流水金额, 单位编号 from dbo_钱款流水 where ID > 5"))
    End Sub

    <Fact>
    Public Sub RevokingReopensTheInvoice()
        Dim seed As String = Invoices & "update dbo_开票流水明细表 set 状态 = '已出票' where 开票流水单号 = 'KP2';" &
            "insert into dbo_钱款流水 (流水单号, 流水方向, 流水方式, 单位编号, 流水金额, 开票流水单号, 选中, 状态, 备注) values ('HK7','汇入','公账','U001',200,'KP2','选中','已出票',''),('HK8','应收','差额现金','U001',100,'KP2','选中','已出票','开票KP2的应收款');"
        ' Revoking KP2 removes the cash difference HK8, clears the statuses of HK7 and the line,
        ' and sets KP2 back to 开票进行中.
        Run(seed, "dblclick 开票流水 1", "click 开票编辑 Button5")
        Assert.Equal("开票进行中", Execute("select 状态 from dbo_开票流水 where 开票流水单号 = 'KP2'"))
        Assert.Equal("HK7|", Execute("select 流水单号, 状态 from dbo_钱款流水 where 开票流水单号 = 'KP2'"))
        Assert.Equal("", Execute("select 状态 from dbo_开票流水明细表 where 开票流水单号 = 'KP2'"))
    End Sub

    <Fact>
    Public Sub ClosingTheEditorDropsAnUnsubmittedInvoice()
        ' Closing the editor without submitting drops the new invoice and its Button1 line, so 2
        ' invoices and the 3 seeded lines remain.
        Dim r As String() = Replies(Run(Invoices, "menu 新增开票", "click 开票编辑 Button1", "close 开票编辑", "show dbo_开票流水"))
        Assert.Contains("dbo_开票流水: 2 rows", r(4))
        Assert.Equal("2|3", Execute("select count(*), (select count(*) from dbo_开票流水明细表) from dbo_开票流水"))
    End Sub
End Class
