Imports ClosedXML.Excel
Imports GalteNor.RulesBase
Imports GalteNor.RulesBase.Caching
Imports Xunit

Public Class ExcelFunctionTests
    Private Function MakeBook() As String
        ' The workbook is rebuilt at one fixed temp path on each call, so every test reads the
        ' same cells: B2 1.5, B3 2.5, B4 the formula B2+B3, B5 left blank and B6 the text abc+d.
        Dim Book As String = IO.Path.Combine(IO.Path.GetTempPath, "SSAExcelFunction.xlsx")
        Using WB As New XLWorkbook
            Dim WS As IXLWorksheet = WB.AddWorksheet("Prices")
            WS.Cell("B2").Value = 1.5
            WS.Cell("B3").Value = 2.5
            WS.Cell("B4").FormulaA1 = "B2+B3"
            WS.Cell("B6").Value = "abc+d"
            WB.SaveAs(Book)
        End Using
        Return Book
    End Function

    <Fact>
    Public Sub RefreshFillsTheRuleWithTheRangeOfAWorkbook()
        Dim Cache As New RuleCacheManager
        Dim R As New Rule(New TestTranslator) With {.PlainText = "p = 1"}
        Dim Query As New Expression("excel", MakeBook, "Prices", "B2:B4")
        ' Before a refresh the query gives Nothing; after Refresh the same query gives B2:B4 as
        ' 1.5, 2.5 and 4, the formula cell read as its computed value.
        Assert.Null(Cache.Query(Query, R))
        Cache.Refresh(Nothing, False)
        Assert.Empty(Cache.FlaggedQueries)
        Assert.Equal(New ParameterArray From {1.5, 2.5, 4.0}, Cache.Query(Query, R))
    End Sub

    <Fact>
    Public Sub TheQuerysImportOptionsAreUsed()
        Dim Cache As New RuleCacheManager
        Dim R As New Rule(New TestTranslator) With {.PlainText = "p = 1"}
        Dim Book As String = MakeBook()
        Dim Plain As New Expression("excel", Book, "Prices", "B2:B6")
        ' The three values after the range are this query's import options; Plain names the same
        ' book, sheet and range with none of them.
        Dim Query As New Expression("excel") With {.Parameters = New ParameterArray From {Book, "Prices", "B2:B6", True, True, "Skip"}}
        ' The same range read with the default options first is cached apart.
        Cache.Query(Plain, R)
        Cache.Query(Query, R)
        Cache.Refresh(Nothing, False)
        ' With these options, four values come back for the five cells of B2:B6, and B6's text
        ' arrives as a Variable.
        Assert.Equal(New ParameterArray From {1.5, 2.5, 4.0, New Variable("abc+d")}, Cache.Query(Query, R))
        ' The default read of B2:B6 keeps all five places, the blank B5 included.
        Assert.Equal(5, Cache.Query(Plain, R).Count)
    End Sub
End Class
