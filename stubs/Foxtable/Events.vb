' Stand-in for the host platform's event arguments, as the parts' handlers read them.
Namespace Foxtable

    Public Class BeforeConnectOuterDataSourceEventArgs
        Public ReadOnly Property Name As String
        Public ReadOnly Property ProjectPath As String
        Public Property ConnectionString As String
        Friend Sub New(name As String, projectPath As String, connectionString As String)
            Me.Name = name : Me.ProjectPath = projectPath : Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class FormEventArgs
        Public ReadOnly Property Form As Form
        Friend Sub New(form As Form)
            Me.Form = form
        End Sub
    End Class

    Public Class DropDownClosedEventArgs
        Inherits FormEventArgs
        Public ReadOnly Property Selected As Boolean
        Friend Sub New(form As Form, selected As Boolean)
            MyBase.New(form)
            Me.Selected = selected
        End Sub
    End Class

    Public Class ControlEventArgs
        Inherits FormEventArgs
        Public ReadOnly Property Sender As Object
        Public Property Cancel As Boolean
        Friend Sub New(sender As WinForm.Control)
            MyBase.New(sender.Form)
            Me.Sender = sender
        End Sub
    End Class

    Public Class ControlKeyEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property KeyCode As Keys
        Public ReadOnly Property KeyValue As Integer
        Friend Sub New(sender As WinForm.Control, key As Keys)
            MyBase.New(sender)
            KeyCode = key : KeyValue = key
        End Sub
    End Class

    Public Class ControlKeyPressEventArgs
        Inherits ControlEventArgs
        Friend Sub New(sender As WinForm.Control)
            MyBase.New(sender)
        End Sub
    End Class

    Public Class TableEventArgs
        Public ReadOnly Property Table As Table
        Friend Sub New(table As Table)
            Me.Table = table
        End Sub
    End Class

    Public Class RowColEventArgs
        Inherits TableEventArgs
        Public ReadOnly Property Row As Row
        Public ReadOnly Property Form As Form
        Public Property Cancel As Boolean
        Friend Sub New(table As Table, row As Row)
            MyBase.New(table)
            Me.Row = row : Form = table.Form
        End Sub
    End Class

    Public Class CellClickEventArgs
        Inherits RowColEventArgs
        Friend Sub New(table As Table, row As Row)
            MyBase.New(table, row)
        End Sub
    End Class

    Public Class DataColEventArgs
        Public ReadOnly Property DataCol As DataCol
        Public ReadOnly Property DataRow As DataRow
        Friend Sub New(col As DataCol, row As DataRow)
            DataCol = col : DataRow = row
        End Sub
    End Class

    Public Class DataRowEventArgs
        Public ReadOnly Property DataRow As DataRow
        Public Property Cancel As Boolean
        Public Property [Continue] As Boolean
        Friend Sub New(row As DataRow)
            DataRow = row
        End Sub
    End Class
End Namespace
