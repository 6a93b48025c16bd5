Imports Foxtable

Partial Public Module UserCode


    ''' <summary>
    ''' 窗体关闭
    ''' </summary>
    ''' <param name="e">可用于取消打开窗体等操作</param>
    Public Sub AZJgrWOvbiWzUTg37(ByVal e As FormEventArgs)
        ' Drops unsaved edits to the current entry, if there is one, when this form closes.
        If Tables("dbo_钱款流水").Current IsNot Nothing Then Tables("dbo_钱款流水").Current.Reject()
    End Sub


End Module
