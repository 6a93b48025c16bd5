Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens a copy of Project/ on a fresh database through the host's own start, types the
''' gestures (a message box takes the next line as its answer) and returns what the console printed.</summary>
Public Module Session
    Public Const Units As String = "insert into dbo_单位信息 (单位编号, 单位名称, 联系人) values ('U001','华联纺织','张三'),('U002','东方布业','李四'),('U003','O''Neil 贸易','王五');"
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
