Imports Xunit

Public Class DeductionTests
    <Fact>
    Public Sub NewBatchListsTheUnclaimedIncomingLines()
        ' The seed adds line F009, already claimed by dk0, so the new batch lists only KP1's two
        ' unclaimed incoming lines, F001 and F003, and Table2 stays empty. Reply indices count
        ' input lines from 1, so r(2) answers show vars and r(3) answers show 抵扣流水.
        Dim r As String() = Replies(Run(Invoices & "insert into dbo_开票流水明细表 (开票流水单号, 发票号码, 抵扣状态) values ('KP1','F009','dk0已抵扣');", "menu 新增抵扣", "show vars", "show 抵扣流水"))
        Assert.Contains("当前抵扣流水状态 = 新增", r(2))
        Assert.Matches("当前抵扣流水单号 = dk\d{14}", r(2))
        Assert.Matches("抵扣流水_Table1: 2 rows[^=]*0 \[ \] 2026-12-05 \| U002 \| 东方布业 \|  \| 开入 \| F001 [^=]*1 \[ \] [^=]* F003 ", r(3))
        Assert.Contains("抵扣流水_Table2: 0 rows", r(3))
    End Sub

    <Fact>
    Public Sub TickingALineMarksIt()
        ' Checking row 0 twice toggles it: the first check sets [x] and 已勾选, and the second clears
        ' both, leaving the last column empty.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "check 抵扣流水_Table1 0", "show 抵扣流水_Table1", "check 抵扣流水_Table1 0", "show 抵扣流水_Table1"))
        Assert.Contains("0 [x] 2026-12-05 | U002 | 东方布业 |  | 开入 | F001 | 棉布 | 5 | 100 | 500 | 已勾选", r(3))
        Assert.Contains("0 [ ] 2026-12-05 | U002 | 东方布业 |  | 开入 | F001 | 棉布 | 5 | 100 | 500 | " & vbLf, r(5))
    End Sub

    <Fact>
    Public Sub CopyingTickedLinesOncePerInvoice()
        ' The OK lines answer message boxes and take reply indices of their own. With nothing
        ' ticked, Button1 shows a box. Once F001 is ticked, the first click copies it and the
        ' second shows 这张发票已经勾选抵扣, so Table2 keeps 1 row with the batch number and today's date.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "click 抵扣流水 Button1", "OK", "check 抵扣流水_Table1 0", "click 抵扣流水 Button1", "click 抵扣流水 Button1", "OK", "show 抵扣流水_Table2"))
        Assert.Equal("message: 请先勾选没抵扣的发票" & vbLf, r(2))
        Assert.Equal("message: 这张发票已经勾选抵扣" & vbLf, r(6))
        Assert.Contains("抵扣流水_Table2: 1 rows", r(8))
        Assert.Matches("0 \[ \] dk\d{14} \| " & Today & " \| U002 \| 东方布业 \| F001 \| 2026-12-05 \| 棉布 \| 5 \| 100 \| 500" & vbLf, r(8))
    End Sub

    <Fact>
    Public Sub TheInTableDropDownWritesTheChosenUnit()
        ' Editing 单位编号 in the row added by Button4 opens the unit drop window with all 3 units.
        ' Typing O'N filters 单位名称 or 联系人 with the quote doubled, leaving only U003, and Enter
        ' writes U003 into the row and closes the window.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "click 抵扣流水 Button4", "edit 抵扣流水_Table2 0 单位编号", "show 表内下拉单位选择", "type 表内下拉单位选择 TextBox1 O'N",
            "show 表内下拉单位选择_Table1", "key 表内下拉单位选择 TextBox1 Enter", "show 抵扣流水_Table2", "show 表内下拉单位选择"))
        Assert.Contains("表内下拉单位选择_Table1: 3 rows", r(4))
        Assert.Contains("1 rows, current 0, row height 20, filter 单位名称 Like '%O''N%' Or 联系人 Like '%O''N%'", r(6))
        Assert.Matches("0 \[ \] dk\d{14} \| " & Today & " \| U003 \|", r(8))
        Assert.StartsWith("== window 表内下拉单位选择 (closed)", r(9))
    End Sub

    <Fact>
    Public Sub RemovingARowUnticksItsInvoice()
        ' Both lines are ticked and copied, then the F001 row is removed with Button2. F001 loses
        ' its tick and 已勾选, while F003 keeps both and stays the only Table2 row.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "check 抵扣流水_Table1 0", "check 抵扣流水_Table1 1", "click 抵扣流水 Button1", "select 抵扣流水_Table2 0", "click 抵扣流水 Button2", "show 抵扣流水"))
        Assert.Contains("0 [ ] 2026-12-05 | U002 | 东方布业 |  | 开入 | F001 | 棉布 | 5 | 100 | 500 | " & vbLf, r(7))
        Assert.Contains("1 [x] 2026-12-05 | U002 | 东方布业 |  | 开入 | F003 | 麻布 | 2 | 50 | 100 | 已勾选", r(7))
        Assert.Matches("抵扣流水_Table2: 1 rows[^=]*F003", r(7))
    End Sub

    <Fact>
    Public Sub AnInvoiceWithTwoLinesIsCopiedWholeAndStaysClaimedWhileOneLineIsTicked()
        Dim seed As String = Invoices & "insert into dbo_开票流水 (开票流水单号, 日期, 方向, 单位编号) values ('KP3','2026-12-07','开入','U002');" &
            "insert into dbo_开票流水明细表 (开票流水单号, 发票号码, 品名, 金额) values ('KP3','F005','棉布',50),('KP3','F005','麻布',20);"
        ' KP3 adds invoice F005 as two lines at Table1 rows 2 and 3. The checks and the copy put
        ' both F005 lines in Table2. After one more check on row 3, saving still marks both lines
        ' claimed with the batch number.
        Dim r As String() = Replies(Run(seed, "menu 新增抵扣", "check 抵扣流水_Table1 2", "check 抵扣流水_Table1 3", "click 抵扣流水 Button1", "show 抵扣流水_Table2", "check 抵扣流水_Table1 3", "click 抵扣流水 Button3"))
        Assert.Matches("抵扣流水_Table2: 2 rows[^=]* F005 [^=]* 棉布 [^=]* F005 [^=]* 麻布 ", r(5))
        Assert.Matches("^dk\d{14}已抵扣\ndk\d{14}已抵扣$", Execute("select 抵扣状态 from dbo_开票流水明细表 where 发票号码 = 'F005'"))
    End Sub

    <Fact>
    Public Sub ClosingTheUnitWindowWithNoUnitLocksItAgain()
        ' With no units, opening and closing the unit window prints nothing, and the table is
        ' locked again afterwards, so the add is refused.
        Dim r As String() = Replies(Run("delete from dbo_单位信息;", "open 单位信息", "close 单位信息", "add dbo_单位信息"))
        Assert.Equal("", r(2))
        Assert.StartsWith("refused: dbo_单位信息 不允许编辑", r(3))
    End Sub

    <Fact>
    Public Sub SavingClaimsTheTickedInvoices()
        ' Only F001 is ticked and copied. Saving with Button3 claims F001 and leaves F003 blank,
        ' stores one 抵扣流水 row (U002, F001, 500), and closes the window.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "check 抵扣流水_Table1 0", "click 抵扣流水 Button1", "click 抵扣流水 Button3", "show 抵扣流水"))
        Assert.Matches("^F001\|dk\d{14}已抵扣\nF003\|$", Execute("select 发票号码, 抵扣状态 from dbo_开票流水明细表 where 开票流水单号 = 'KP1'"))
        Assert.Matches("^dk\d{14}\|U002\|F001\|500$", Execute("select 抵扣流水单号, 单位编号, 发票号码, 金额 from 抵扣流水"))
        Assert.Contains("== 抵扣流水: 1 rows", r(5))
        Assert.Contains("== window 抵扣流水 (closed)", r(5))
    End Sub

    <Fact>
    Public Sub EditingABatchAndRemovingALineFreesItsInvoice()
        Dim seed As String = Invoices & "update dbo_开票流水明细表 set 抵扣状态 = 'dk1已抵扣' where 发票号码 = 'F001';" &
            "insert into 抵扣流水 (抵扣流水单号, 单位编号, 发票号码, 金额) values ('dk1','U002','F001',500);"
        ' The seed is a saved batch dk1 claiming F001, so 编辑抵扣 shows F001 ticked and the dk1 line
        ' in Table2. Removing that line and saving empties 抵扣流水, and a new batch lists F001 again
        ' beside F003.
        Dim r As String() = Replies(Run(seed, "menu 编辑抵扣", "show 抵扣流水", "click 抵扣流水 Button2", "click 抵扣流水 Button3", "menu 新增抵扣", "show 抵扣流水_Table1"))
        Assert.Matches("抵扣流水_Table1: 1 rows[^=]*0 \[x\] [^=]* F001 [^=]*dk1已抵扣", r(2))
        Assert.Matches("抵扣流水_Table2: 1 rows[^=]*0 \[ \] dk1 ", r(2))
        Assert.Equal("0", Execute("select count(*) from 抵扣流水"))
        Assert.Contains("抵扣流水_Table1: 2 rows", r(6))
    End Sub

    <Fact>
    Public Sub ClosingWithoutSavingDropsTheBatch()
        ' Closing without saving drops the copied line and the Button4 row. 0|0 means no batch row
        ' is stored and no line has a non-empty 抵扣状态.
        Dim r As String() = Replies(Run(Invoices, "menu 新增抵扣", "check 抵扣流水_Table1 0", "click 抵扣流水 Button1", "click 抵扣流水 Button4", "close 抵扣流水", "show 抵扣流水"))
        Assert.Contains("== 抵扣流水: 0 rows", r(6))
        Assert.Equal("0|0", Execute("select count(*), (select count(*) from dbo_开票流水明细表 where 抵扣状态 <> '') from 抵扣流水"))
    End Sub

    <Fact>
    Public Sub UnitsAreEditableOnlyWhileTheirWindowIsOpen()
        ' Edits are refused while the window is closed and after Button1. The row 2 edit, made in
        ' a window closed without Button1, never reaches the database, which still reads 王五, while
        ' 钱七 is stored.
        Dim r As String() = Replies(Run("", "open 单位信息", "close 单位信息", "edit dbo_单位信息 0 联系人 x", "open 单位信息", "edit dbo_单位信息 0 联系人 赵六", "edit dbo_单位信息 1 联系人 钱七",
            "click 单位信息 Button1", "edit dbo_单位信息 0 联系人 y", "open 单位信息", "edit dbo_单位信息 2 联系人 孙八", "close 单位信息", "show dbo_单位信息"))
        Assert.Equal("", r(2))
        Assert.StartsWith("refused: dbo_单位信息 不允许编辑", r(3))
        Assert.StartsWith("refused: dbo_单位信息 不允许编辑", r(8))
        Assert.Contains("2 [ ] U003 | O'Neil 贸易 | 王五", r(12))
        Assert.Equal("张三" & vbLf & "钱七" & vbLf & "王五", Execute("select 联系人 from dbo_单位信息"))
    End Sub

    <Fact>
    Public Sub TheFlowCopyWindowShowsAllFlowsAtRowHeight30()
        Dim r As String() = Replies(Run(Invoices, "open 钱款流水（副）", "show 钱款流水（副）"))
        ' The flow copy window lists all four seeded flows at row height 30, where the drop
        ' windows use 20.
        Assert.Contains("== 钱款流水（副）_Table1: 4 rows, current 0, row height 30", r(2))
    End Sub
End Class
