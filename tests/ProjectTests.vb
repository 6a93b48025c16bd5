Imports Xunit

Public Class ProjectTests
    <Fact>
    Public Sub OpeningConnectsTheDataSources()
        Dim output As String = Run("", "show sources")
        Assert.Matches("lt \(jet\): Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/.*/invoicing-\w+/lt.mdb;Persist Security Info=False", output)
        Assert.Contains("LiteInvoiceNew2024 (sqlite)", output)
    End Sub
End Class
