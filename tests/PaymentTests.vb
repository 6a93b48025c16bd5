Imports Xunit

''' <summary>
''' Each test seeds Flows through Run and reads Replies by index: element k is what followed the
''' k-th typed line, and a message box takes the next line as its answer.
''' </summary>
Public Class PaymentTests
    ''' <summary>Open items HK1 (应收, U001, 100) and HK2 (应付, U002, 50); HK3 a 差额现金 item; HK8 a payment without unit
    ''' that settled R1; HK9 a settled payment that settled R2; HK10 a flow linked to an invoice.</summary>
    Private Const Flows As String = "insert into dbo_钱款流水 (流水单号, 日期, 流水方向, 流水方式, 单位编号, 单位名称, 流水金额, 开票流水单号, 应收款状态, 状态, 备注) values " &
        "('HK1','2026-12-01','应收','差额','U001','华联纺织',100,null,'',null,null),('HK2','2026-12-02','应付','差额','U002','东方布业',50,null,null,null,null)," &
        "('HK3','2026-12-02','应收','差额现金','U002','东方布业',70,null,null,null,null),('HK8','2026-12-03','汇入','公账',null,null,150,null,null,null,null)," &
        "('R1','2026-12-01','应收','差额','U001','华联纺织',60,null,'选中',null,'HK8'),('HK9','2026-12-04','汇入','公账','U001','华联纺织',40,null,null,'已出票',null)," &
        "('R2','2026-12-01','应收','差额','U001','华联纺织',40,null,'选中-已收',null,'--单号HK9 回款了'),('HK10','2026-12-05','汇入','公账','U001','华联纺织',90,'KP1',null,null,null);"

    <Fact>
    Public Sub ThePaymentsTableFillsNamesAndKeepsInvoicedFlows()
        ' Rows follow insertion order, so index 0 is HK1, 2 is HK3, 3 is HK8, 5 is HK9 and 7 is
        ' HK10; the first edit comes before the double-click that opens row 0.
        Dim r As String() = Replies(Run(Flows, "edit dbo_钱款流水 0 单位编号 U002", "dblclick dbo_钱款流水 0", "show vars", "edit dbo_钱款流水 0 单位编号 U002", "edit dbo_钱款流水 0 单位编号 ZZZ",
            "show dbo_钱款流水", "close 钱款流水", "delete dbo_钱款流水 7", "OK", "delete dbo_钱款流水 2", "save dbo_钱款流水"))
        ' Editing a row before it is opened in the window is refused.
        Assert.StartsWith("refused: PrepareEdit", r(1))
        Assert.Contains("钱款流水当前行状态 = 查看", r(3))
        ' The U002 edit fills in that unit's name, while the unknown code ZZZ is kept and leaves
        ' the name as it was.
        Assert.Contains("0 [ ] HK1 | 2026-12-01 | 应收 | 差额 | ZZZ | 东方布业 |", r(6))
        ' Reply 8 follows deleting HK10, which carries invoice KP1; reply 9 follows the OK that
        ' dismisses the message.
        Assert.Equal("message: 不能删除有开票数据的流水单" & vbLf, r(8))
        Assert.StartsWith("refused: BeforeDeleteDataRow", r(9))
        ' After saving, HK3 is gone, HK10 is kept, and HK1 still holds U001 in the database.
        Assert.Equal("HK1|U001" & vbLf & "HK10|U001", Execute("select 流水单号, 单位编号 from dbo_钱款流水 where 流水单号 in ('HK1','HK3','HK10')"))
    End Sub

    <Fact>
    Public Sub NewPaymentListsTheOpenItems()
        Dim r As String() = Replies(Run(Flows, "menu 新增钱款流水", "show 钱款流水", "show vars"))
        ' The new flow number is HK followed by fourteen digits.
        Assert.Matches("tb2 = HK\d{14}", r(2))
        ' Only HK1 and HK2 are offered as open items; the 差额现金 item HK3, the ticked items R1 and
        ' R2, and the payments are left out.
        Assert.Matches("钱款流水_Table1: 2 rows[^=]*0 \[ \] HK1 [^=]*1 \[ \] HK2 ", r(2))
        Assert.Contains("钱款流水当前行状态 = 新增", r(3))
    End Sub

    <Fact>
    Public Sub TheWindowControlsWriteTheCurrentFlow()
        ' Reply 6 follows the first dropdown show, 9 the -5 amount, 11 the window show after OK,
        ' 13 the table show and 16 the second dropdown show.
        Dim r As String() = Replies(Run(Flows, "menu 新增钱款流水", "set 钱款流水 DateTimePicker1 2026-12-10", "set 钱款流水 ComboBox2 汇入", "set 钱款流水 ComboBox3 现金",
            "type 钱款流水 DropBox1 李四", "show 下拉单位选择", "key 钱款流水 DropBox1 Enter", "set 钱款流水 NumericComboBox1 80",
            "set 钱款流水 NumericComboBox1 -5", "OK", "show 钱款流水", "set 钱款流水 NumericComboBox1 0", "show dbo_钱款流水", "type 钱款流水 DropBox1 华", "leave 钱款流水 DropBox1", "show 下拉单位选择",
            "set 钱款流水 NumericComboBox1 123456.78", "click 钱款流水 Button1"))
        ' Typing into DropBox1 opens the unit dropdown, filtered down to a single unit.
        Assert.Contains("1 rows, current 0, row height 20, filter 单位名称 Like '%李四%'", r(6))
        Assert.Equal("message: 请输入正确金额" & vbLf, r(9))
        ' Enter picks that unit, so DropBox1 takes its code and TextBox1 its name; the refused -5
        ' leaves 80 in place.
        Assert.Contains("DateTimePicker1 = 2026-12-10" & vbLf & "ComboBox2 = 汇入" & vbLf & "ComboBox3 = 现金" & vbLf & "DropBox1 = U002" & vbLf & "TextBox1 = 东方布业" & vbLf & "NumericComboBox1 = 80", r(11))
        ' The new flow is row 8 and is the current row; a zero amount is written without a
        ' message, unlike -5.
        Assert.Matches(">8 \[ \] HK\d{14} \| 2026-12-10 \| 汇入 \| 现金 \| U002 \| 东方布业 \| 0 \|", r(13))
        ' Leaving DropBox1 closes the dropdown.
        Assert.Contains("== window 下拉单位选择 (closed)", r(16))
        ' With eight seeded rows the new flow gets ID 9, and Button1 stores its amount.
        Assert.Equal("123456.78", Execute("select 流水金额 from dbo_钱款流水 where ID = 9"))
    End Sub

    <Fact>
    Public Sub ASettledFlowShowsItsItemsTickedAndLocked()
        ' Row 5 is HK9, already 已出票; R2 is listed because its 备注 names HK9.
        Dim r As String() = Replies(Run(Flows, "dblclick dbo_钱款流水 5", "show 钱款流水"))
        Assert.Contains("DropBox1 = U001 (disabled)", r(2))
        Assert.Contains("NumericComboBox1 = 40 (disabled)", r(2))
        Assert.Contains("钱款流水_Table1: 1 rows", r(2))
        Assert.Contains("0 [x] R2 |", r(2))
    End Sub

    <Fact>
    Public Sub TickingItemsNeedsTheFlowsUnit()
        ' Row 3 is HK8, which has no unit, so ticking an item is refused until double-clicking
        ' item 0 copies that item's unit into the flow.
        Dim r As String() = Replies(Run(Flows, "dblclick dbo_钱款流水 3", "check 钱款流水_Table1 0", "OK", "dblclick 钱款流水_Table1 0", "show 钱款流水",
            "check 钱款流水_Table1 0", "show 钱款流水_Table1", "check 钱款流水_Table1 0", "show 钱款流水_Table1"))
        Assert.Equal("message: 当前单位不能为空" & vbLf, r(2))
        Assert.StartsWith("refused: BeforeCheckRow", r(3))
        Assert.Contains("DropBox1 = U001" & vbLf & "TextBox1 = 华联纺织", r(5))
        Assert.Contains("filter 单位编号='U001'", r(5))
        ' The first check leaves R1 unticked with an empty status, and the second writes 选中 back;
        ' the subtotal by status follows each change.
        Assert.Contains("0 [ ] R1 | 2026-12-01 | 应收 | 差额 | U001 | 华联纺织 | 60 |  |  |  |  |  | HK8" & vbLf & "subtotal 应收款状态 (流水金额):  = 60; total = 60", r(7))
        Assert.Contains("0 [x] R1 | 2026-12-01 | 应收 | 差额 | U001 | 华联纺织 | 60 |  |  |  | 选中 |  | HK8" & vbLf & "subtotal 应收款状态 (流水金额): 选中 = 60; total = 60", r(9))
    End Sub

    ''' <summary>
    ''' Opens a new flow, double-clicks and ticks open item 0 (HK1, 100 for U001), pays amount by
    ''' way, then feeds answers and ends with a show, so reply 7 follows Button1.
    ''' </summary>
    Private Shared Function Settle(amount As String, way As String, ParamArray answers As String()) As String()
        Dim gestures As New List(Of String) From {"menu 新增钱款流水", "set 钱款流水 ComboBox2 汇入", "set 钱款流水 ComboBox3 " & way, "set 钱款流水 NumericComboBox1 " & amount,
            "dblclick 钱款流水_Table1 0", "check 钱款流水_Table1 0", "click 钱款流水 Button1"}
        gestures.AddRange(answers)
        gestures.Add("show 钱款流水")
        Return Replies(Run(Flows, gestures.ToArray()))
    End Function

    <Fact>
    Public Sub SettlingTheExactAmountClosesTheItems()
        Dim r As String() = Settle("100", "公账")
        ' With no answers, reply 8 is the closing show: an exact amount needs no confirmation and
        ' closes the window.
        Assert.StartsWith("== window 钱款流水 (closed)", r(8))
        Dim number As String = Execute("select 流水单号 from dbo_钱款流水 where ID = 9")
        ' The settled item records the new flow's number in its 备注.
        Assert.Equal("选中-已收|--单号" & number & " 回款了", Execute("select 应收款状态, 备注 from dbo_钱款流水 where 流水单号 = 'HK1'"))
        Assert.Equal("汇入|公账|U001|100|已出票", Execute("select 流水方向, 流水方式, 单位编号, 流水金额, 状态 from dbo_钱款流水 where ID = 9"))
    End Sub

    <Fact>
    Public Sub SettlingLessBooksTheShortfall()
        ' The first answer, No, keeps the window open; the second Button1 is answered Yes, and
        ' then a fresh new-flow window is listed.
        Dim r As String() = Settle("80", "现金", "No", "show 钱款流水", "click 钱款流水 Button1", "Yes", "menu 新增钱款流水", "show 钱款流水_Table1")
        Assert.Equal("message: 汇款金额小于应收应付金额，是否继续？" & vbLf, r(7))
        Assert.StartsWith("== window 钱款流水" & vbLf, r(9))
        ' Paying 80 against 100 books a 20 差额现金 item beside the 80 payment, both 已出票.
        Assert.Equal("应收|差额现金|20|已出票" & vbLf & "汇入|现金|80|已出票", Execute("select 流水方向, 流水方式, 流水金额, 状态 from dbo_钱款流水 where ID > 8 order by 流水金额"))
        Assert.Equal("选中-已收|已出票", Execute("select 应收款状态, 状态 from dbo_钱款流水 where 流水单号 = 'HK1'"))
        ' The last show lists only HK2, since HK1 is closed and 差额现金 items are not offered.
        Assert.Contains("钱款流水_Table1: 1 rows", r(14))
    End Sub

    <Fact>
    Public Sub SettlingMoreBooksTheSurplus()
        Dim r As String() = Settle("130", "公账", "Yes")
        Assert.Equal("message: 汇款金额大于应收应付金额，是否继续？" & vbLf, r(7))
        ' Paying 130 against 100 books the 30 surplus as a ticked 差额 flow, while the payment
        ' itself keeps an empty status.
        Assert.Equal("汇入|差额|30|选中" & vbLf & "汇入|公账|130|", Execute("select 流水方向, 流水方式, 流水金额, 应收款状态 from dbo_钱款流水 where ID > 8 order by 流水金额"))
    End Sub

    <Fact>
    Public Sub ClosingTheWindowDropsAnUnsettledFlow()
        ' The flow is never submitted with Button1, so closing leaves eight rows both in the table
        ' and on disk.
        Dim r As String() = Replies(Run(Flows, "menu 新增钱款流水", "set 钱款流水 NumericComboBox1 80", "close 钱款流水", "show dbo_钱款流水"))
        Assert.Contains("dbo_钱款流水: 8 rows", r(4))
        Assert.Equal("8", Execute("select count(*) from dbo_钱款流水"))
    End Sub

    <Fact>
    Public Sub TheWindowOpensAndClosesWithNoFlows()
        ' An empty seed leaves dbo_钱款流水 empty; opening and closing the window print nothing.
        Dim r As String() = Replies(Run("", "open 钱款流水", "close 钱款流水", "show 钱款流水"))
        Assert.Equal("", r(1) & r(2))
        Assert.StartsWith("== window 钱款流水 (closed)", r(3))
    End Sub
End Class
