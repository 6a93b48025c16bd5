' Stand-in for the host platform's data layer: DataTable, DataRow, Table and Row over System.Data,
' read from and saved to the project's SQLite data source (the stand-in for SQL Server).
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable

    Public Class DataCol
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class SubtotalGroup
        Public Property GroupOn As String
        Public Property TotalOn As String
    End Class

    ''' <summary>A table's column settings.</summary>
    Public Class Col
        Public Property DropForm As String
        Public Property ComboList As String
    End Class

    Public Class DataTable
        Friend Const Key As String = "ID"
        Friend ReadOnly Property Name As String
        Friend Data As New System.Data.DataTable
        Friend Source, SelectSql, BaseTable As String
        Friend IsQuery As Boolean
        Friend View As Table
        Private Shared ReadOnly Busy As New HashSet(Of Tuple(Of System.Data.DataRow, String))

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Friend Sub Fill(sql As String, source As String, isQuery As Boolean)
            SelectSql = sql : Me.Source = source : Me.IsQuery = isQuery
            BaseTable = Regex.Match(sql, "\bfrom\s+([^\s,;()]+)", RegexOptions.IgnoreCase).Groups(1).Value
            Reload()
        End Sub

        Friend Sub Reload()
            If SelectSql Is Nothing Then Return
            Data = Host.Query(Source, SelectSql)
            View.Reset()
        End Sub

        Public Sub Load(save As Boolean)
            If save Then Me.Save() Else Data.RejectChanges()
            Reload()
        End Sub

        Friend Sub Save()
            For Each r As System.Data.DataRow In Data.Rows.Cast(Of System.Data.DataRow).ToList()
                SaveRow(r)
            Next
        End Sub

        Friend Sub SaveRow(r As System.Data.DataRow)
            If IsQuery OrElse r.RowState = DataRowState.Unchanged OrElse r.RowState = DataRowState.Detached Then Return
            Dim cmd As SqliteCommand = Host.Command(Source, "")
            Dim cols = r.Table.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName <> Key).ToList()
            Select Case r.RowState
                Case DataRowState.Added
                    cols = cols.Where(Function(c) r(c) IsNot DBNull.Value).ToList()
                    cmd.CommandText = "insert into " & BaseTable & If(cols.Count = 0, " default values", " (" & String.Join(",", cols.Select(Function(c) """" & c.ColumnName & """")) &
                        ") values (" & String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")") & "; select last_insert_rowid()"
                Case DataRowState.Modified
                    cmd.CommandText = "update " & BaseTable & " set " & String.Join(",", cols.Select(Function(c, i) """" & c.ColumnName & """=@p" & i)) & " where " & Key & "=@id"
                Case DataRowState.Deleted
                    cols.Clear()
                    cmd.CommandText = "delete from " & BaseTable & " where " & Key & "=@id"
            End Select
            For i As Integer = 0 To cols.Count - 1
                cmd.Parameters.AddWithValue("@p" & i, r(cols(i)))
            Next
            If r.RowState <> DataRowState.Added Then cmd.Parameters.AddWithValue("@id", r(Key, DataRowVersion.Original))
            Dim id As Object = cmd.ExecuteScalar()
            If r.RowState = DataRowState.Added AndAlso r.Table.Columns.Contains(Key) Then r(Key) = id
            r.AcceptChanges()
        End Sub

        ''' <summary>Sets a column; DataColChanging and DataColChanged are raised when the value changes,
        ''' except for a column that is already inside its own events (so handlers that set each other's
        ''' columns come to an end).</summary>
        Friend Sub SetItem(r As System.Data.DataRow, name As String, value As Object)
            Dim col As DataColumn = r.Table.Columns(name)
            If col Is Nothing Then Throw New ArgumentException("列 " & name & " 不存在: " & Me.Name)
            Dim v As Object = ToColumn(value, col.DataType)
            If Equals(r(col), v) Then Return
            Dim id As Tuple(Of System.Data.DataRow, String) = Tuple.Create(r, name)
            If Not Busy.Add(id) Then r(col) = v : Return
            Try
                Dim e As New DataColEventArgs(New DataCol(name), New DataRow(Me, r))
                Host.Raise(Me.Name & ".DataColChanging", e)
                r(col) = v
                Host.Raise(Me.Name & ".DataColChanged", e)
            Finally
                Busy.Remove(id)
            End Try
        End Sub

        Friend Shared Function ToColumn(value As Object, type As Type) As Object
            If value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso value = "" AndAlso type IsNot GetType(String)) Then Return DBNull.Value
            Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        End Function

        Friend Function DeleteRow(r As DataRow) As Boolean
            Dim e As New DataRowEventArgs(r)
            Host.Raise(Name & ".BeforeDeleteDataRow", e)
            If Not e.Cancel Then r.Sys.Delete() : View.Settle()
            Return Not e.Cancel
        End Function

        Public Function Find(filter As String, sort As String, index As Integer) As DataRow
            Dim rows As System.Data.DataRow() = Data.Select(filter, sort)
            Return If(index < rows.Length, New DataRow(Me, rows(index)), Nothing)
        End Function

        Public Function SQLFind(filter As String, sort As String, index As Integer) As DataRow
            Dim t As System.Data.DataTable = Host.Query(Source, "select * from " & BaseTable & " where " & filter &
                If(sort = "", "", " order by " & sort) & " limit 1 offset @index", index)
            If t.Rows.Count = 0 Then Return Nothing
            For Each r As System.Data.DataRow In Data.Rows
                If r.RowState <> DataRowState.Deleted AndAlso Equals(r(Key), t.Rows(0)(Key)) Then Return New DataRow(Me, r)
            Next
            Return New DataRow(Me, t.Rows(0))
        End Function

        Public Sub SQLReplaceFor(column As String, value As Object, filter As String, unused As Boolean)
            Host.Command(Source, "update " & BaseTable & " set """ & column & """=@value where " & filter, value).ExecuteNonQuery()
        End Sub

        Public Sub SQLDeleteFor(filter As String)
            Host.Command(Source, "delete from " & BaseTable & " where " & filter).ExecuteNonQuery()
        End Sub

        Public Sub DeleteFor(filter As String)
            For Each r As System.Data.DataRow In Data.Select(filter)
                r.Delete()
            Next
            View.Settle()
        End Sub

        Public Function SQLGetComboListString(column As String, filter As String, sort As String) As String
            Dim t As System.Data.DataTable = Host.Query(Source, "select distinct """ & column & """ from " & BaseTable &
                If(filter = "", "", " where " & filter) & If(sort = "", "", " order by " & sort))
            Return String.Join("|", t.Rows.Cast(Of System.Data.DataRow).Select(Function(r) Convert.ToString(r(0))))
        End Function

        Public Function AddNew(Optional count As Integer = 1) As DataRow
            Dim r As System.Data.DataRow = Nothing
            For i As Integer = 1 To count
                r = Data.NewRow()
                Data.Rows.Add(r)
            Next
            View.Settle()
            Return New DataRow(Me, r)
        End Function
    End Class

    Public Class DataRow
        Friend ReadOnly Owner As DataTable
        Friend ReadOnly Sys As System.Data.DataRow

        Friend Sub New(owner As DataTable, sys As System.Data.DataRow)
            Me.Owner = owner : Me.Sys = sys
        End Sub

        ''' <summary>A database null reads as the column's empty value.</summary>
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Sys(name)
                If v IsNot DBNull.Value Then Return v
                Dim t As Type = Sys.Table.Columns(name).DataType
                If t Is GetType(String) Then Return ""
                Return If(t Is GetType(DateTime), Nothing, Activator.CreateInstance(t))
            End Get
            Set(value As Object)
                Owner.SetItem(Sys, name, value)
            End Set
        End Property

        Public Sub Save()
            Owner.SaveRow(Sys)
        End Sub

        Friend Sub Reject()
            If Sys.RowState <> DataRowState.Detached Then Sys.RejectChanges()
            Owner.View.Settle()
        End Sub

        Friend Sub Delete()
            Owner.DeleteRow(Me)
        End Sub
    End Class

    Public Class Row
        Friend ReadOnly DataRow As DataRow
        Public Property Checked As Boolean

        Friend Sub New(r As DataRow)
            DataRow = r
        End Sub

        Default Public Property Item(name As String) As Object
            Get
                Return DataRow(name)
            End Get
            Set(value As Object)
                DataRow(name) = value
            End Set
        End Property

        Public Sub Save()
            DataRow.Save()
        End Sub

        Public Sub Reject()
            DataRow.Reject()
        End Sub

        Public Sub Delete()
            DataRow.Delete()
        End Sub
    End Class

    ''' <summary>What a grid shows of a DataTable: the rows its Filter lets through, the current row,
    ''' the ticks, column settings and subtotals.</summary>
    Public Class Table
        Implements IEnumerable
        Public ReadOnly Property Name As String
        Public ReadOnly Property DataTable As DataTable
        Friend Form As Form
        Public Property Visible As Boolean = True
        Public Property AllowEdit As Boolean = True
        Public Property DefaultRowHeight As Integer = 20
        Public ReadOnly Property SubtotalGroups As New List(Of SubtotalGroup)
        Friend Subtotaled As Boolean
        Friend ColWidths As String()
        Friend ReadOnly ColSettings As New Dictionary(Of String, Col)
        Friend Editing As Tuple(Of Row, String, WinForm.DropDownBox)
        Private ReadOnly Cache As New Dictionary(Of System.Data.DataRow, Row)
        Private _filter As String = ""
        Private _current As System.Data.DataRow

        Friend Sub New(name As String, form As Form)
            Me.Name = name : Me.Form = form
            DataTable = New DataTable(name) With {.View = Me}
        End Sub

        Friend Sub Reset()
            Cache.Clear()
            _current = Nothing
            Settle()
        End Sub

        ''' <summary>As in a grid, a table that shows rows has a current row: when its own is no longer
        ''' shown, the first shown row becomes current (a move). Nothing moves while the project opens.</summary>
        Friend Sub Settle()
            If Not Host.Opening AndAlso Current Is Nothing Then Position = 0
        End Sub

        Public Sub Fill(sql As String, source As String, Optional isQuery As Boolean = False)
            DataTable.Fill(sql, source, isQuery)
        End Sub

        Public Property Filter As String
            Get
                Return _filter
            End Get
            Set(value As String)
                _filter = If(value, "")
                Settle()
            End Set
        End Property

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Dim view As New DataView(DataTable.Data, _filter, "", DataViewRowState.CurrentRows)
                Return view.Cast(Of DataRowView).Select(Function(v) RowOf(v.Row)).ToList()
            End Get
        End Property

        Friend Function RowOf(r As System.Data.DataRow) As Row
            If Not Cache.ContainsKey(r) Then Cache(r) = New Row(New DataRow(DataTable, r))
            Return Cache(r)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.GetEnumerator()
        End Function

        Public Property Position As Integer
            Get
                Return Rows.FindIndex(Function(r) r.DataRow.Sys Is _current)
            End Get
            Set(value As Integer)
                Dim rows As List(Of Row) = Me.Rows
                Dim was As Row = Current
                _current = If(rows.Count = 0, Nothing, rows(Math.Max(0, Math.Min(value, rows.Count - 1))).DataRow.Sys)
                If Current IsNot was Then Host.Raise(Name & ".CurrentChanged", New TableEventArgs(Me))
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                Return Rows.Find(Function(r) r.DataRow.Sys Is _current)
            End Get
        End Property

        Public Function AddNew() As Row
            Dim r As Row = RowOf(DataTable.AddNew().Sys)
            Position = Rows.IndexOf(r)
            Return r
        End Function

        Public Sub Save()
            DataTable.Save()
        End Sub

        Private Function Within(filter As String) As String
            If _filter = "" Then Return filter
            Return If(filter = "", _filter, "(" & _filter & ") and (" & filter & ")")
        End Function

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim v As Object = DataTable.Data.Compute(expression, Within(filter))
            Return If(v Is DBNull.Value, 0, v)
        End Function

        Public Function FindRow(filter As String) As Integer
            Dim found As System.Data.DataRow() = DataTable.Data.Select(Within(filter))
            Return If(found.Length = 0, -1, Rows.FindIndex(Function(r) r.DataRow.Sys Is found(0)))
        End Function

        Public ReadOnly Property Cols(name As String) As Col
            Get
                If Not ColSettings.ContainsKey(name) Then ColSettings(name) = New Col()
                Return ColSettings(name)
            End Get
        End Property

        ''' <summary>
        ''' The spec is only split and kept as alternating name and width entries, which Show uses
        ''' to pick and label columns, unlike Foxtable, where the call hides every column the spec
        ''' does not name and sets the widths of the named ones on the grid.
        ''' </summary>
        Public Sub SetColVisibleWidth(spec As String)
            ColWidths = spec.Split("|"c)
        End Sub

        ''' <summary>
        ''' The argument is ignored, and no subtotal rows are put into Rows. Only a flag is set,
        ''' which Show reads to print the sums per group, unlike Foxtable, where Subtotal adds
        ''' subtotal rows to the grid itself.
        ''' </summary>
        Public Sub Subtotal(unused As Boolean)
            Subtotaled = True
        End Sub

        ''' <summary>Writes the drop-down editor's value into the cell being edited.</summary>
        Public Sub FinishEditing()
            If Editing Is Nothing Then Return
            Dim cell = Editing
            Editing = Nothing
            cell.Item1(cell.Item2) = cell.Item3.Value
        End Sub
    End Class
End Namespace
