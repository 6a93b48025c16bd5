' Applies the saved column layout to the table named in Args(0) when an enabled style row exists.
Option Compare Text

Imports Foxtable

Public Module UserCode
    Public Function Am4t3N2lLFJyc0o1K(ByVal Args As Object()) As Object
        Dim tableName As String = Args(0)

        ' Doubled single quotes keep an apostrophe in a table name from breaking the filter.
        Dim rowStyleSave As Foxtable.DataRow = DataTables("表格样式").Find("表名='" & Replace(tableName, "'", "''") & "' and 是否启用 = True", "", 0)
        If Not rowStyleSave Is Nothing Then
            Tables(tableName).SetColVisibleWidth(rowStyleSave("样式"))
        End If
    End Function

End Module
