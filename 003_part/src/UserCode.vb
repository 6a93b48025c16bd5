Option Compare Text
Imports Foxtable
Imports Foxtable.Entity
Imports System
Imports System.Data.OleDb
Imports System.Windows.Forms
Public Module UserCode

    Public Sub DataColChanged(ByVal e As DataColEventArgs)

      If e.DataCol.Name = "单价"Or e.DataCol.Name = "数量" Then
         ' A positive amount stays fixed and the other field is derived, e.g. amount 100, price 4
         ' gives quantity 25. A zero price or quantity derives nothing.
         If e.DataRow("金额")>0 Then
            If e.DataCol.Name = "单价" AndAlso e.DataRow("单价")>0 Then
               e.DataRow("数量") = e.DataRow("金额")/e.DataRow("单价")
            ElseIf   e.DataCol.Name = "数量" AndAlso e.DataRow("数量")>0 Then 
               e.DataRow("单价") = e.DataRow("金额")/e.DataRow("数量")
            End IF
         Else
            e.DataRow("金额") = e.DataRow("单价") * e.DataRow("数量")
         End IF
      ElseIf e.DataCol.Name = "金额" Then
         ' Price takes precedence over quantity; each >0 check keeps the divisor nonzero.
         If e.DataRow("单价")>0 Then
            e.DataRow("数量") = e.DataRow("金额")/e.DataRow("单价")
         ElseIf e.DataRow("数量")>0 Then
            e.DataRow("单价") = e.DataRow("金额")/e.DataRow("数量")
         End IF
      End If
      ' Recomputed after a change to any column.
      Vars("开票总金额") = Tables("开票编辑_Table2").Compute("sum(金额)")
   End Sub

End Module
