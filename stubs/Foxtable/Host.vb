' Stand-in for the database host platform that the thirteen parts are written for: its global
' module OO_00oOO and the host's own part. It opens the project defined in Project/, connects the
' data sources (SQLite stands in for the SQL Server source LiteInvoiceNew2024; the Jet source lt is
' kept and never opened), binds the events to the parts' handlers (UserCode.<handler> of each part's
' assembly) and takes the user's gestures typed at a console, one a line. It draws no windows.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable

    Public Class NamedCollection(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly Items As New Dictionary(Of String, T)

        Default Public ReadOnly Property Item(name As String) As T
            Get
                If Not Items.ContainsKey(name) Then Throw New ArgumentException("找不到 " & name)
                Return Items(name)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.Values.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class VarCollection
        Friend ReadOnly Items As New Dictionary(Of String, Object)

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                Items.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                Items(name) = value
            End Set
        End Property

        Public Property Var(name As String) As Object
            Get
                Return Me(name)
            End Get
            Set(value As Object)
                Me(name) = value
            End Set
        End Property
    End Class

    Public Class FunctionCollection
        Public Function Execute(name As String, ParamArray args As Object()) As Object
            Return Host.Invoke(Host.Functions(name), New Object() {args})
        End Function
    End Class

    Public Class UserInfo
        Public ReadOnly Property Name As String = Environment.UserName
    End Class

    Public Module OO_00oOO
        Public ReadOnly Property Tables As New NamedCollection(Of Table)
        Public ReadOnly Property DataTables As New NamedCollection(Of DataTable)
        Public ReadOnly Property Forms As New NamedCollection(Of Form)
        Public ReadOnly Property Vars As New VarCollection
        Public ReadOnly Property Functions As New FunctionCollection
        Public ReadOnly Property User As New UserInfo
        Public Property ApplicationTitle As String
        Public Property CurrentTable As Table
        Private _mainTable As Table

        Public Property MainTable As Table
            Get
                Return _mainTable
            End Get
            Set(value As Table)
                _mainTable = value
                CurrentTable = value
                Host.Raise("Project.MainTableChanged", Nothing)
            End Set
        End Property
    End Module

    Partial Public NotInheritable Class Host
        Friend Shared ReadOnly Bindings As New Dictionary(Of String, MethodInfo)
        Friend Shared ReadOnly Functions As New Dictionary(Of String, MethodInfo)
        Friend Shared ReadOnly Menus As New Dictionary(Of String, MethodInfo)
        Friend Shared ReadOnly Sources As New Dictionary(Of String, String())
        Private Shared ReadOnly Connections As New Dictionary(Of String, SqliteConnection)
        Private Shared ProjectPath As String
        Friend Shared Opening As Boolean
        Private Shared Input As TextReader
        Private Shared Output As TextWriter

        ''' <summary>Opens the project in the folder, then takes the gestures from input until it ends.</summary>
        Public Shared Sub Run(folder As String, input As TextReader, output As TextWriter, echo As Boolean)
            Host.Input = input : Host.Output = output
            Open(folder)
            ' Here a 100 ms timer finds the open modal form and answers it with the next input
            ' line, where the real platform waits for the user to click. So in the input, a
            ' gesture that shows a box must be followed by its answer (Yes, No or OK).
            Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
            AddHandler timer.Tick, AddressOf AnswerMessageBox
            timer.Start()
            Try
                Do
                    Dim line As String = input.ReadLine()
                    If line Is Nothing Then Exit Do
                    If line.Trim() = "" OrElse line.StartsWith("#") Then Continue Do
                    If echo Then output.WriteLine("> " & line)
                    Try
                        Gesture(line.Trim())
                    Catch ex As RefusedException
                        output.WriteLine("refused: " & ex.Message)
                    Catch ex As Exception
                        output.WriteLine("error: " & ex.GetType().Name & ": " & ex.Message)
                    End Try
                Loop
            Finally
                timer.Dispose()
                For Each c As SqliteConnection In Connections.Values
                    c.Dispose()
                Next
                Connections.Clear()
            End Try
        End Sub

        Private Shared Sub Open(folder As String)
            ProjectPath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each d As IDictionary In New IDictionary() {Bindings, Functions, Menus, Sources, Tables.Items, DataTables.Items, Forms.Items, Vars.Items}
                d.Clear()
            Next
            CurrentTable = Nothing
            Opening = True
            Dim mainName As String = Nothing, tableLines As New List(Of String()), locked As New List(Of String)
            For Each raw As String In File.ReadAllLines(ProjectPath & "project.txt")
                Dim w As String() = raw.Trim().Split(New Char() {" "c}, 5, StringSplitOptions.RemoveEmptyEntries)
                If w.Length = 0 OrElse w(0).StartsWith("#") Then Continue For
                Dim rest As Func(Of Integer, String) = Function(i) String.Join(" ", raw.Trim().Split(New Char() {" "c}, i + 1, StringSplitOptions.RemoveEmptyEntries).Skip(i))
                Select Case w(0)
                    Case "source" : Sources(w(1)) = {w(2), rest(3).Replace("{ProjectPath}", ProjectPath)}
                    Case "table" : tableLines.Add({w(1), w(2), rest(3)})
                    Case "locked" : locked.Add(w(1))
                    Case "main" : mainName = w(1)
                    Case "window"
                        Dim f As New Form(w(1))
                        For Each spec As String In rest(2).Split(" "c)
                            Dim p As String() = spec.Split(":"c)
                            f.Specs.Add({p(0), p(1), If(p.Length > 2, p(2), Nothing), Nothing, Nothing})
                        Next
                        Forms.Items(f.Name) = f
                    Case "bind"
                        Dim s As String() = Forms(w(1)).Specs.Find(Function(x) x(0) = w(2))
                        s(3) = w(3) : s(4) = w(4)
                    Case "fill" : Forms(w(1)).Fills(w(2)) = {w(3), rest(4)}
                    Case "on" : Bindings(w(1)) = Handler(w(2), w(3))
                    Case "function" : Functions(w(1)) = Handler(w(2), w(3))
                    Case "menu" : Menus(w(1)) = Handler(w(2), w(3))
                End Select
            Next
            For Each s As KeyValuePair(Of String, String()) In Sources.ToList()
                Dim e As New BeforeConnectOuterDataSourceEventArgs(s.Key, ProjectPath, s.Value(1))
                Raise("Project.BeforeConnectOuterDataSource", e)
                Sources(s.Key) = {s.Value(0), e.ConnectionString}
            Next
            For Each t As String() In tableLines
                Dim table As New Table(t(0), Nothing) With {.AllowEdit = Not locked.Contains(t(0))}
                Tables.Items(t(0)) = table
                DataTables.Items(t(0)) = table.DataTable
                table.Fill(t(2), t(1))
            Next
            Raise("Project.AfterOpenProject", Nothing)
            MainTable = Tables(mainName)
            Opening = False
            For Each t As Table In Tables
                t.Settle()
            Next
        End Sub

        Private Shared Function Handler(part As String, name As String) As MethodInfo
            Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, part & ".dll")
            Dim m As MethodInfo = Assembly.LoadFrom(file).GetType("UserCode", True).GetMethod(name)
            If m Is Nothing Then Throw New MissingMethodException(part, name)
            Return m
        End Function

        ''' <summary>Calls the handler bound to the event, if any.</summary>
        Friend Shared Sub Raise(key As String, e As Object)
            Dim m As MethodInfo = Nothing
            If Bindings.TryGetValue(key, m) Then Invoke(m, e)
        End Sub

        Friend Shared Function Invoke(m As MethodInfo, ParamArray args As Object()) As Object
            Try
                Return m.Invoke(Nothing, If(m.GetParameters().Length = 0, New Object() {}, args))
            Catch ex As TargetInvocationException
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

        ''' <summary>A command on the data source; each @name in the text takes the next value.</summary>
        Friend Shared Function Command(source As String, sql As String, ParamArray values As Object()) As SqliteCommand
            If Not Connections.ContainsKey(source) Then
                ' Only sources declared sqlite are opened here. Querying any other source, such as
                ' the Jet source, throws NotSupportedException, where the real platform would
                ' connect to it.
                If Sources(source)(0) <> "sqlite" Then Throw New NotSupportedException("数据源 " & source & " 在此无法打开")
                Dim c As New SqliteConnection(Sources(source)(1))
                c.Open()
                Connections(source) = c
                Using init As New SqliteCommand("select count(*) from sqlite_master", c)
                    If CLng(init.ExecuteScalar()) = 0 Then
                        init.CommandText = File.ReadAllText(ProjectPath & "schema.sql")
                        init.ExecuteNonQuery()
                    End If
                End Using
            End If
            Dim cmd As New SqliteCommand(sql, Connections(source))
            Dim names As List(Of String) = Regex.Matches(sql, "@\w+").Cast(Of Match).Select(Function(x) x.Value).Distinct().ToList()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue(names(i), values(i))
            Next
            Return cmd
        End Function

        Friend Shared Function Query(source As String, sql As String, ParamArray values As Object()) As System.Data.DataTable
            Dim t As New System.Data.DataTable()
            Using a As New SqliteDataAdapter(Command(source, sql, values))
                a.Fill(t)
            End Using
            Return t
        End Function

        Friend Class RefusedException
            Inherits Exception
            Friend Sub New(why As String)
                MyBase.New(why)
            End Sub
        End Class

        ''' <summary>Prints an open message box and answers it with the next input line (Yes, No or OK).</summary>
        Private Shared Sub AnswerMessageBox(sender As Object, e As EventArgs)
            Dim box As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
            If box Is Nothing Then Return
            Output.WriteLine("message: " & MessageText(box))
            Dim answer As String = If(Input.ReadLine(), "").Trim()
            Output.WriteLine("> " & answer)
            Dim result As DialogResult
            box.DialogResult = If([Enum].TryParse(answer, True, result), result, DialogResult.OK)
        End Sub

        Private Shared Function MessageText(box As System.Windows.Forms.Form) As String
            Dim f As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Return If(f Is Nothing, box.Text, Convert.ToString(f.GetValue(box)))
        End Function
    End Class
End Namespace

Module Program
    Sub Main(args As String())
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Foxtable.Host.Run(args(0), Console.In, Console.Out, Console.IsInputRedirected)
    End Sub
End Module
