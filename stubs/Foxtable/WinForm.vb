' Stand-in for the host platform's windows and their controls. It draws nothing: a window is its
' controls' values (the console's show prints them); a bound control reads and writes its column of
' the current row of its table.
Namespace Foxtable

    Public Class Form
        Friend ReadOnly Property Name As String
        Public ReadOnly Property Opened As Boolean
        Public Property DropDownBox As WinForm.DropDownBox
        Public Property DropTable As Table
        ''' <summary>Each control as the project defines it: name, type, drop window, bound table, bound column.</summary>
        Friend ReadOnly Specs As New List(Of String())
        ''' <summary>What a Table control holds when the window opens: source and select.</summary>
        Friend ReadOnly Fills As New Dictionary(Of String, String())
        Friend ReadOnly ControlList As New List(Of WinForm.Control)

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Controls(name As String) As WinForm.Control
            Get
                Dim c As WinForm.Control = ControlList.Find(Function(x) x.Name = name)
                If c Is Nothing Then Throw New ArgumentException("窗口 " & Me.Name & " 没有控件 " & name)
                Return c
            End Get
        End Property

        Public Sub Open()
            If Opened Then Return
            ControlList.Clear()
            For Each s As String() In Specs
                Dim c As WinForm.Control = WinForm.Control.Create(s(1))
                c.Name = s(0) : c.Form = Me : c.DropForm = s(2) : c.BindTable = s(3) : c.BindField = s(4)
                ControlList.Add(c)
                If TypeOf c Is WinForm.Table Then
                    Dim t As New Table(Name & "_" & c.Name, Me)
                    OO_00oOO.Tables.Items(t.Name) = t
                    OO_00oOO.DataTables.Items(t.Name) = t.DataTable
                    If Fills.ContainsKey(c.Name) Then t.Fill(Fills(c.Name)(1), Fills(c.Name)(0), True)
                End If
            Next
            _Opened = True
            Host.Raise(Name & ".AfterLoad", New FormEventArgs(Me))
        End Sub

        ''' <summary>
        ''' The coordinates are ignored here and the window opens as with Open(), where the real
        ''' platform places the window at that point.
        ''' </summary>
        Public Sub Open(x As Integer, y As Integer)
            Open()
        End Sub

        Public Sub Close()
            If Not Opened Then Return
            Host.Raise(Name & ".AfterClose", New FormEventArgs(Me))
            _Opened = False
            If DropDownBox IsNot Nothing Then DropDownBox.DroppedDown = False
            For Each c As WinForm.Control In ControlList.Where(Function(x) TypeOf x Is WinForm.Table)
                OO_00oOO.Tables.Items.Remove(Name & "_" & c.Name)
                OO_00oOO.DataTables.Items.Remove(Name & "_" & c.Name)
            Next
        End Sub

        Friend Function Grid(c As WinForm.Control) As Table
            Return OO_00oOO.Tables(Name & "_" & c.Name)
        End Function
    End Class
End Namespace

Namespace Foxtable.WinForm

    Public Class Control
        Friend Property Name As String
        Friend Form As Form
        Friend DropForm, BindTable, BindField As String
        Public Property Enabled As Boolean = True
        Public Property ForeColor As Color = Color.Black
        Private Stored As Object

        Friend Shared Function Create(type As String) As Control
            Select Case type
                Case "TextBox" : Return New TextBox()
                Case "ComboBox" : Return New ComboBox()
                Case "DateTimePicker" : Return New DateTimePicker()
                Case "NumericComboBox" : Return New NumericComboBox()
                Case "DropDownBox" : Return New DropDownBox()
                Case "Table" : Return New Table()
                Case "Button" : Return New Button()
            End Select
            Throw New ArgumentException("未知控件类型 " & type)
        End Function

        ''' <summary>ValueChanged is raised when the value changes; e.Cancel puts the old one back.</summary>
        Public Property Value As Object
            Get
                If BindTable Is Nothing Then Return Stored
                Dim r As Row = OO_00oOO.Tables(BindTable).Current
                Return If(r Is Nothing, Nothing, r(BindField))
            End Get
            Set(v As Object)
                Dim old As Object = Value
                Store(v)
                If Equals(old, Value) Then Return
                Dim e As New ControlEventArgs(Me)
                Host.Raise(Form.Name & "." & Name & ".ValueChanged", e)
                If e.Cancel Then Store(old)
            End Set
        End Property

        Protected Overridable Sub Store(v As Object)
            If BindTable Is Nothing Then
                Stored = v
            ElseIf OO_00oOO.Tables(BindTable).Current IsNot Nothing Then
                OO_00oOO.Tables(BindTable).Current(BindField) = v
            End If
        End Sub

        Public Overridable Property Text As String
            Get
                Return Convert.ToString(Value)
            End Get
            Set(v As String)
                Value = v
            End Set
        End Property

        ''' <summary>Commits what is typed as the value.</summary>
        Public Sub WriteValue()
            Value = Text
        End Sub

        ''' <summary>Gives the control the focus; nothing to do where nothing is drawn.</summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class TextBox
        Inherits Control
    End Class

    Public Class ComboBox
        Inherits Control
    End Class

    Public Class DateTimePicker
        Inherits Control
    End Class

    Public Class NumericComboBox
        Inherits Control
    End Class

    Public Class Button
        Inherits Control
    End Class

    Public Class Table
        Inherits Control
    End Class

    ''' <summary>Text is what is typed, Value what is committed; its DropForm window is its list.</summary>
    Public Class DropDownBox
        Inherits Control
        Private Typed As String
        Public Property DroppedDown As Boolean

        Public Overrides Property Text As String
            Get
                Return If(Typed, MyBase.Text)
            End Get
            Set(v As String)
                Typed = v
            End Set
        End Property

        Protected Overrides Sub Store(v As Object)
            Typed = Nothing
            MyBase.Store(v)
        End Sub

        Public Sub OpenDropDown()
            Drop(Nothing)
        End Sub

        Friend Sub Drop(table As Foxtable.Table)
            Dim f As Form = OO_00oOO.Forms(DropForm)
            f.DropDownBox = Me
            f.DropTable = table
            DroppedDown = True
            f.Open()
        End Sub

        Public Sub CloseDropdown(Optional selected As Boolean = True)
            If Not DroppedDown Then Return
            Dim f As Form = OO_00oOO.Forms(DropForm)
            DroppedDown = False
            Host.Raise(f.Name & ".DropDownClosed", New DropDownClosedEventArgs(f, selected))
            f.Close()
        End Sub
    End Class
End Namespace
