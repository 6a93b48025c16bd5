Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens a copy of Project/ on a fresh database through the host's own start, types the
''' gestures (a message box takes the next line as its answer) and returns what the console printed.</summary>
Public Module Session
    Public Const Units As String = "insert into dbo_单位信息 (单位编号, 单位名称, 联系人) values ('U001','华联纺织','张三'),('U002','东方布业','李四'),('U003','O''Neil 贸易','王五');"
    ''' <summary>KP1 an open 开入 invoice of U002 with two lines and the linked flow HK3; KP2 an issued 开出 invoice
    ''' of U001; HK1, HK2 (U001) and HK4 (U002) unlinked flows.</summary>
    Public Const Invoices As String = "insert into dbo_开票流水 (开票流水单号, 日期, 方向, 单位编号, 单位名称, 状态, 备注) values ('KP1','2026-12-05','开入','U002','东方布业','','进货'),('KP2','2026-12-06','开出','U001','华联纺织','已审核','');" &
        "insert into dbo_开票流水明细表 (开票流水单号, 发票号码, 品名, 单价, 数量, 金额) values ('KP1','F001','棉布',5,100,500),('KP1','F003','麻布',2,50,100),('KP2','F002','丝绸',10,30,300);" &
        "insert into dbo_钱款流水 (流水单号, 日期, 流水方向, 流水方式, 单位编号, 单位名称, 流水金额, 开票流水单号, 选中) values ('HK1','2026-12-01','汇入','公账','U001','华联纺织',300,null,null),('HK2','2026-12-02','汇入','公账','U001','华联纺织',200,null,null),('HK3','2026-12-03','汇出','公账','U002','东方布业',500,'KP1','选中'),('HK4','2026-12-04','汇出','现金','U002','东方布业',80,'',null);"
    Public ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")
    Private Folder As String

    Public Function Run(seed As String, ParamArray gestures As String()) As String
        Folder = Path.Combine(Path.GetTempPath(), "invoicing-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim project As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "Project")
        For Each name As String In {"project.txt", "schema.sql"}
            File.Copy(Path.Combine(project, name), Path.Combine(Folder, name))
        Next
        Execute(File.ReadAllText(Path.Combine(Folder, "schema.sql")) & Units & seed)
        Dim output As New StringWriter()
        Foxtable.Host.Run(Folder, New StringReader(String.Join(vbLf, gestures)), output, True)
        Return output.ToString()
    End Function

    ''' <summary>What the console printed after each gesture or answer: element k follows the k-th line typed.</summary>
    Public Function Replies(output As String) As String()
        Return Text.RegularExpressions.Regex.Split(output, "^> .*\n", Text.RegularExpressions.RegexOptions.Multiline)
    End Function

    ''' <summary>Runs SQL on the last session's database; a query's rows come back one a line, columns joined by |.</summary>
    Public Function Execute(sql As String) As String
        Using c As New SqliteConnection("Data Source=" & Path.Combine(Folder, "LiteInvoiceNew2024.db")), cmd As New SqliteCommand(sql, c)
            c.Open()
            Dim lines As New List(Of String)
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    lines.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
            Return String.Join(vbLf, lines)
        End Using
    End Function
End Module
