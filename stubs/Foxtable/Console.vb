' The stand-in host's console: the user's gestures, one a line, and what show prints of the tables,
' windows, variables and data sources.
Imports System.Globalization

Namespace Foxtable

    Partial Public NotInheritable Class Host

        Private Shared Sub Gesture(line As String)
            Dim w As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim arg As Func(Of Integer, String) = Function(i) If(w.Length > i, String.Join(" ", w.Skip(i)), Nothing)
            Select Case w(0)
                Case "open" : Forms(w(1)).Open()
                Case "close" : Forms(w(1)).Close()
                Case "main" : MainTable = Tables(w(1))
                Case "menu" : Invoke(Menus(arg(1)))
                Case "show" : Show(arg(1))
                Case "select", "dblclick", "check", "delete", "edit", "add", "save"
                    TableGesture(w(0), Tables(w(1)), w.Skip(2).ToArray())
                Case "set", "type", "key", "leave", "click"
                    Dim f As Form = Forms(w(1))
                    If Not f.Opened Then Throw New RefusedException("窗口 " & f.Name & " 未打开")
                    ControlGesture(w(0), f.Controls(w(2)), arg(3))
                Case Else
                    Throw New RefusedException("未知操作 " & w(0))
            End Select
        End Sub

        Private Shared Sub TableGesture(verb As String, t As Table, a As String())
            CurrentTable = t
            Dim row As Row = Nothing
            If a.Length > 0 Then
                t.Position = Integer.Parse(a(0))
                row = t.Rows(Integer.Parse(a(0)))
            End If
            Dim grid As WinForm.Control = t.Form?.ControlList.Find(Function(c) t.Name = t.Form.Name & "_" & c.Name)
            If verb <> "select" AndAlso verb <> "dblclick" AndAlso grid IsNot Nothing AndAlso Not grid.Enabled Then Throw New RefusedException(t.Name & " 已禁用")
            Select Case verb
                Case "dblclick" : Raise(t.Name & ".DoubleClick", New CellClickEventArgs(t, row))
                Case "check"
                    Dim e As New RowColEventArgs(t, row)
                    Raise(t.Name & ".BeforeCheckRow", e)
                    If e.Cancel Then Throw New RefusedException("BeforeCheckRow 取消了勾选")
                    row.Checked = Not row.Checked
                    Raise(t.Name & ".AfterCheckRow", New RowColEventArgs(t, row))
                Case "delete"
                    If Not t.AllowEdit Then Throw New RefusedException(t.Name & " 不允许编辑")
                    If Not t.DataTable.DeleteRow(row.DataRow) Then Throw New RefusedException("BeforeDeleteDataRow 取消了删除")
                Case "add"
                    If Not t.AllowEdit Then Throw New RefusedException(t.Name & " 不允许编辑")
                    t.AddNew()
                Case "save" : t.Save()
                Case "edit"
                    If Not t.AllowEdit Then Throw New RefusedException(t.Name & " 不允许编辑")
                    Dim e As New RowColEventArgs(t, row)
                    Raise(t.Name & ".PrepareEdit", e)
                    If e.Cancel Then Throw New RefusedException("PrepareEdit 取消了编辑")
                    If a.Length > 2 Then
                        row(a(1)) = String.Join(" ", a.Skip(2))
                    ElseIf t.ColSettings.ContainsKey(a(1)) AndAlso t.ColSettings(a(1)).DropForm IsNot Nothing Then
                        Dim editor As New WinForm.DropDownBox() With {.Name = a(1), .Form = t.Form, .DropForm = t.ColSettings(a(1)).DropForm}
                        editor.Value = row(a(1))
                        t.Editing = Tuple.Create(row, a(1), editor)
                        editor.Drop(t)
                    End If
            End Select
        End Sub

        Private Shared Sub ControlGesture(verb As String, c As WinForm.Control, value As String)
            Dim key As String = c.Form.Name & "." & c.Name & "."
            If verb <> "leave" AndAlso Not c.Enabled Then Throw New RefusedException(c.Name & " 已禁用")
            Select Case verb
                Case "set"
                    If TypeOf c Is WinForm.NumericComboBox Then
                        c.Value = Double.Parse(value, CultureInfo.InvariantCulture)
                    ElseIf TypeOf c Is WinForm.DateTimePicker Then
                        c.Value = Date.Parse(value, CultureInfo.InvariantCulture)
                    Else
                        c.Value = value
                    End If
                Case "type"
                    For Each ch As Char In value
                        Raise(key & "KeyPress", New ControlKeyPressEventArgs(c))
                        c.Text &= ch
                        Raise(key & "TextChanged", New ControlEventArgs(c))
                    Next
                Case "key"
                    Dim e As New ControlKeyEventArgs(c, CType([Enum].Parse(GetType(Keys), value, True), Keys))
                    Raise(key & "KeyDown", e)
                    Dim box As WinForm.DropDownBox = TryCast(c, WinForm.DropDownBox)
                    If Not e.Cancel AndAlso e.KeyCode = Keys.Enter AndAlso box IsNot Nothing Then box.CloseDropdown(True)
                Case "leave" : Raise(key & "Leave", New ControlEventArgs(c))
                Case "click" : Raise(key & "Click", New ControlEventArgs(c))
            End Select
        End Sub

        Private Shared Sub Show(what As String)
            Select Case what
                Case "tables"
                    Output.WriteLine("title: " & ApplicationTitle)
                    For Each t As Table In Tables
                        Output.WriteLine(t.Name & If(t Is MainTable, " (main)", "") & If(t.Visible, "", " (hidden)"))
                    Next
                Case "vars"
                    For Each v As KeyValuePair(Of String, Object) In Vars.Items
                        Output.WriteLine(v.Key & " = " & If(TypeOf v.Value Is Row, "Row of " & CType(v.Value, Row).DataRow.Owner.Name, If(TypeOf v.Value Is DataRow, "DataRow of " & CType(v.Value, DataRow).Owner.Name, Text(v.Value))))
                    Next
                Case "sources"
                    For Each s As KeyValuePair(Of String, String()) In Sources
                        Output.WriteLine(s.Key & " (" & s.Value(0) & "): " & s.Value(1))
                    Next
                Case Else
                    If Tables.Items.ContainsKey(what) Then ShowTable(Tables(what))
                    If Not Forms.Items.ContainsKey(what) Then Return
                    Dim f As Form = Forms(what)
                    Output.WriteLine("== window " & f.Name & If(f.Opened, "", " (closed)"))
                    If Not f.Opened Then Return
                    For Each c As WinForm.Control In f.ControlList
                        If TypeOf c Is WinForm.Table Then
                            ShowTable(f.Grid(c))
                            Continue For
                        End If
                        Dim box As WinForm.DropDownBox = TryCast(c, WinForm.DropDownBox)
                        Output.WriteLine(c.Name & " = " & Text(c.Value) & If(box IsNot Nothing AndAlso box.Text <> Text(c.Value), " (typed " & box.Text & ")", "") &
                            If(c.Enabled, "", " (disabled)") & If(box IsNot Nothing AndAlso box.DroppedDown, " (dropped down)", "") &
                            If(c.ForeColor = Color.Black, "", " (" & c.ForeColor.Name & ")"))
                    Next
            End Select
        End Sub

        Private Shared Sub ShowTable(t As Table)
            Dim rows As List(Of Row) = t.Rows
            Dim cols As New List(Of String)
            If t.ColWidths IsNot Nothing Then
                For i As Integer = 0 To t.ColWidths.Length - 2 Step 2
                    cols.Add(t.ColWidths(i))
                Next
            Else
                cols.AddRange(t.DataTable.Data.Columns.Cast(Of System.Data.DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) n <> DataTable.Key))
            End If
            Output.WriteLine("== " & t.Name & ": " & rows.Count & " rows, current " & t.Position & ", row height " & t.DefaultRowHeight &
                If(t.Filter = "", "", ", filter " & t.Filter) & If(t.AllowEdit, "", ", not editable") & If(t.Visible, "", ", hidden"))
            Output.WriteLine("     " & String.Join(" | ", cols.Select(Function(c) If(t.ColWidths Is Nothing, c, c & "(" & t.ColWidths(Array.IndexOf(t.ColWidths, c) + 1) & ")"))))
            Dim position As Integer = t.Position
            For Each row As Row In rows
                Output.WriteLine(If(rows.IndexOf(row) = position, ">", " ") & rows.IndexOf(row) & If(row.Checked, " [x] ", " [ ] ") & String.Join(" | ", cols.Select(Function(c) Text(row(c)))))
            Next
            If Not t.Subtotaled Then Return
            For Each g As SubtotalGroup In t.SubtotalGroups
                If Not t.DataTable.Data.Columns.Contains(g.GroupOn) OrElse Not t.DataTable.Data.Columns.Contains(g.TotalOn) Then Continue For
                Dim sums = rows.GroupBy(Function(r) Text(r(g.GroupOn))).Select(Function(x) x.Key & " = " & Text(x.Sum(Function(r) CDbl(r(g.TotalOn)))))
                Output.WriteLine("subtotal " & g.GroupOn & " (" & g.TotalOn & "): " & String.Join("; ", sums) & "; total = " & Text(rows.Sum(Function(r) CDbl(r(g.TotalOn)))))
            Next
        End Sub

        Private Shared Function Text(v As Object) As String
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return Convert.ToString(v)
        End Function
    End Class
End Namespace
