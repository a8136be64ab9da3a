Imports ObmeTec
Imports Xunit

Public Class GridTests
    Private Function MakeGrid() As GBGrid2
        ' At 300 by 200 pixels only a few of the 50 rows and 20 columns fit, which leaves room to
        ' scroll, page and zoom; row 0 and column 0 are the header cells.
        Dim G As New GBGrid2 With {.Width = 300, .Height = 200}
        G.Rows = 50
        G.Columns = 20
        G.HeaderRows = 1
        G.HeaderColumns = 1
        For R As Integer = 0 To 49
            For C As Integer = 0 To 19
                ' Each cell holds its own "row,column" text, so a hit test shows which cell it
                ' found.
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
            ' A handled key returns True; after Down the point (150,30), which held row 1, holds
            ' row 2, so the view moved one row. An unhandled key such as A returns False.
            Assert.True(G.HandleKeyDown(Keys.Down, False, False, False))
            Assert.Equal("2,1", G.GetCellAt(New Point(150, 30)).CellValue)
            Assert.False(G.HandleKeyDown(Keys.A, False, False, False))
        End Using
    End Sub

    <Fact>
    Public Sub OutlinesARangeOnItsCells()
        Dim G As GBGrid2 = MakeGrid()
        G.TitleText = "Sheet"
        Using Host As New Bitmap(300, 200), HG As Graphics = Graphics.FromImage(Host)
            Dim BM As Bitmap = G.toBitMap(HG)
            ' toRectangle(2,1,3,1) spans rows 2 to 3 of column 1 and starts where cell (2,1) is
            ' drawn.
            Dim Where As Rectangle = G.toRectangle(2, 1, 3, 1)
            Assert.Equal(G.GetRectangleForCell(2, 1, True).Location, Where.Location)
            Using BG As Graphics = Graphics.FromImage(BM)
                G.DrawRectangle_Range(2, 1, 3, 1, Pens.Red, BG)
            End Using
            ' The red outline covers both the top left corner and the Right, Bottom corner of the
            ' rectangle.
            Assert.Equal(Color.Red.ToArgb, BM.GetPixel(Where.Left, Where.Top).ToArgb)
            Assert.Equal(Color.Red.ToArgb, BM.GetPixel(Where.Right, Where.Bottom).ToArgb)
            ' The click row and column come back from the same place.
            Assert.Same(G.Cell(2, 1), G.GetCellAt(New Point(Where.Left + 5, Where.Top + 5)))
            ' Above the cells, in the title, nothing is hit.
            Assert.Null(G.GetCellAt(New Point(Where.Left + 5, 2)))
        End Using
    End Sub

    <Fact>
    Public Sub PagesAndZoomsByKey()
        Dim G As GBGrid2 = MakeGrid()
        Dim Top As Integer = G.GetRectangleForCell(1, 1, True).Top
        ' Keys.Next is Page Down.
        G.HandleKeyDown(Keys.Next, False, False, False)
        ' A page down moves row 1 above the visible rows.
        Assert.True(G.GetRectangleForCell(1, 1, True).Top < 0)
        Assert.False(G.isVisibleCell(1, 1))
        ' Ctrl+End moves to the last cell, so (49,19) becomes visible; Ctrl+Home brings (1,1) back
        ' to its first place.
        G.HandleKeyDown(Keys.End, True, False, False)
        Assert.True(G.isVisibleCell(49, 19))
        G.HandleKeyDown(Keys.Home, True, False, False)
        Assert.Equal(Top, G.GetRectangleForCell(1, 1, True).Top)
        ' Ctrl+Up zooms in one step, and a 100 pixel column becomes 105 wide.
        G.HandleKeyDown(Keys.Up, True, False, False)
        Assert.Equal(105, G.GetRectangleForCell(1, 1, True).Width)
        ' Zoomed in, the last page still ends with the whole last column inside the grid.
        G.Width = 950
        ' At zoom 2, columns are twice as wide, which checks that the last page is worked out from
        ' zoomed widths.
        G.Zoom = 2
        G.HandleKeyDown(Keys.End, True, False, False)
        Assert.True(G.GetRectangleForCell(49, 19, True).Right <= G.Width)
    End Sub

    <Fact>
    Public Sub CellDrawsInItsStyleAtAnyWidth()
        ' Zoom 1 draws the cell at its own 100 by 20 size.
        Dim C As New SimpleCell With {.CellValue = "WWWW", .Width = 100, .Height = 20, .Zoom = 1}
        C.Style.ForeColor = Brushes.Red
        C.Style.FontSize = 14
        Using Host As New Bitmap(10, 10), HG As Graphics = Graphics.FromImage(Host), BM As Bitmap = C.toBitMap(HG)
            Dim Red As Boolean = False
            For X As Integer = 0 To BM.Width - 1
                For Y As Integer = 0 To BM.Height - 1
                    ' Any pixel in the style's exact red counts, so the check passes wherever the
                    ' font puts the text.
                    If BM.GetPixel(X, Y).ToArgb = Color.Red.ToArgb Then Red = True
                Next
            Next
            Assert.True(Red)
            ' A collapsed column still gives a one pixel wide cell.
            C.Width = 0
            ' Width 0 still draws a bitmap, one pixel wide.
            Assert.Equal(1, C.toBitMap(HG).Width)
        End Using
    End Sub
End Class
