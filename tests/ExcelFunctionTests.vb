Imports ClosedXML.Excel
Imports GalteNor.RulesBase
Imports GalteNor.RulesBase.Caching
Imports Xunit

Public Class ExcelFunctionTests
    <Fact>
    Public Sub RefreshFillsTheRuleWithTheRangeOfAWorkbook()
        Dim Book As String = IO.Path.Combine(IO.Path.GetTempPath, "SSAExcelFunction.xlsx")
        Using WB As New XLWorkbook
            Dim WS As IXLWorksheet = WB.AddWorksheet("Prices")
            WS.Cell("B2").Value = 1.5
            WS.Cell("B3").Value = 2.5
            WS.Cell("B4").FormulaA1 = "B2+B3"
            WB.SaveAs(Book)
        End Using
        Dim Cache As New RuleCacheManager
        Dim R As New Rule(New TestTranslator) With {.PlainText = "p = 1"}
        Dim Query As New Expression("excel", Book, "Prices", "B2:B4")
        Assert.Null(Cache.Query(Query, R))
        Cache.Refresh(Nothing, False)
        Assert.Empty(Cache.FlaggedQueries)
        Assert.Equal(New ParameterArray From {1.5, 2.5, 4.0}, Cache.Query(Query, R))
    End Sub
End Class
