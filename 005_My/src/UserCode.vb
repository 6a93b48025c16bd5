' Points the outer data source named lt, matched case-insensitively, at lt.mdb in the project
' folder through Jet OLE DB.
Option Compare Text
Imports Foxtable
Partial Public Module UserCode
    Public Sub AieGhNsjLOIn8syTi(ByVal e As BeforeConnectOuterDataSourceEventArgs)

        '将数据源联接到项目文件夹中的外部数据
        If e.Name = "lt" Then
            e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & e.ProjectPath & "lt.mdb;Persist Security Info=False"
        End If

    End Sub
End Module
