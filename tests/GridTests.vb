Imports ObmeTec
Imports Xunit

Public Class GridTests
    Private Function MakeGrid() As GBGrid2
        Dim G As New GBGrid2 With {.Width = 300, .Height = 200}
        G.Rows = 50
        G.Columns = 20
        G.HeaderRows = 1
        G.HeaderColumns = 1
        For R As Integer = 0 To 49
            For C As Integer = 0 To 19
                G.Cell(R, C) = New SimpleCell With {.Row = R, .Column = C, .CellValue = R & "," & C}
            Next
        Next
        Return G
    End Function

    <Fact>
    Public Sub RendersHitTestsSelectsAndScrolls()
        Dim G As GBGrid2 = MakeGrid()
        Using Host As New Bitmap(300, 200), HG As Graphics = Graphics.FromImage(Host)
            Dim BM As Bitmap = G.toBitMap(HG)
            Assert.Equal(300, BM.Width)
            ' The header corner is at 0,0; the first scrolled cell (1,1) at 100,20.
            Assert.Equal(New Rectangle(100, 20, 100, 20), G.GetRectangleForCell(1, 1, True))
            Assert.Equal("1,1", G.GetCellAt(New Point(150, 30)).CellValue)
            G.SelectCell(1, 1, True, HG)
            Assert.True(G.Cell(1, 1).isSelected)
            Assert.Same(G.Cell(1, 1), G.SelectedCell)
            Assert.True(G.HandleKeyDown(Keys.Down, False, False, False))
            Assert.Equal("2,1", G.GetCellAt(New Point(150, 30)).CellValue)
            Assert.False(G.HandleKeyDown(Keys.A, False, False, False))
        End Using
    End Sub
End Class
