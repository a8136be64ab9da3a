Imports System.Drawing

Partial Public Class GBGrid2

    ''' <summary>
    ''' The row-wise twin of CalculateWidth: total zoomed height of rows S to E without exceeding F.
    ''' </summary>
    Private Function CalculateHeight(ByVal S As Integer, ByVal E As Integer, ByVal F As Integer) As Integer
        Dim TotHeight As Integer = 0
        For R01 As Integer = S To E
            If TotHeight > F Then Exit For
            TotHeight = CInt(TotHeight + (RowHeight(R01) * lclZoom))
        Next
        If TotHeight > F Then Return F
        Return TotHeight
    End Function

    Private Function CalculateHeight(ByVal S As Integer, ByVal E As Integer) As Integer
        Dim TotHeight As Integer = 0
        For R01 As Integer = S To E
            TotHeight = CInt(TotHeight + (RowHeight(R01) * lclZoom))
        Next
        Return TotHeight
    End Function

    ''' <summary>
    ''' Height of the title as toBitMap draws it: nothing while the title is empty.
    ''' </summary>
    Private Function TitleHeight() As Integer
        If lclTitleCell.CellValue <> "" Then Return lclTitleCell.Height
        Return 0
    End Function

    ''' <summary>
    ''' Draws the cells FromRow to ToRow and FromCol to ToCol from the top left corner of a bitmap
    ''' of Rect's size, each at its column width and row height scaled by Zoom. Cells that would
    ''' start past the bitmap's edges are left out.
    ''' </summary>
    Private Function GetRegionBitmap(ByVal FromRow As Integer, ByVal FromCol As Integer, ByVal ToRow As Integer, ByVal ToCol As Integer, _
                                     ByVal Rect As Rectangle, ByVal Zoom As Single, ByVal G As Graphics) As Bitmap
        Dim BM As New Bitmap(Math.Max(Rect.Width, 1), Math.Max(Rect.Height, 1), G)
        Dim G1 As Graphics = Graphics.FromImage(BM)
        G1.Clear(lclBackColor)
        Dim Y As Integer = 0
        For R01 As Integer = FromRow To ToRow
            If Y >= BM.Height Then Exit For
            Dim X As Integer = 0
            For C01 As Integer = FromCol To ToCol
                If X >= BM.Width Then Exit For
                Dim TmpCell As iCell = Cell(R01, C01)
                If TmpCell IsNot Nothing Then
                    TmpCell.Zoom = Zoom
                    TmpCell.Width = ColumnWidth(C01)
                    TmpCell.Height = RowHeight(R01)
                    TmpCell.Left = X
                    TmpCell.Top = Y
                    TmpCell.Draw(G1)
                End If
                X = CInt(X + ColumnWidth(C01) * Zoom)
            Next
            Y = CInt(Y + RowHeight(R01) * Zoom)
        Next
        G1.Dispose()
        Return BM
    End Function

    ''' <summary>
    ''' Where a cell lies as toBitMap draws it: in bitmap coordinates when AligntoBitMap is True,
    ''' otherwise offset by Left and Top. Scrolled cells left of or above the top column and row get
    ''' offsets before the header edge.
    ''' </summary>
    Function GetRectangleForCell(ByVal _Row As Integer, ByVal _Col As Integer, ByVal AligntoBitMap As Boolean) As Rectangle
        Dim X As Integer = CalculateWidth(0, Math.Min(_Col, lclHeaderColumns) - 1)
        If _Col >= lclHeaderColumns Then
            If _Col >= lclTopColumn Then
                X += CalculateWidth(lclTopColumn, _Col - 1)
            Else
                X -= CalculateWidth(_Col, lclTopColumn - 1)
            End If
        End If
        Dim Y As Integer = TitleHeight() + CalculateHeight(0, Math.Min(_Row, lclHeaderRows) - 1)
        If _Row >= lclHeaderRows Then
            If _Row >= lclTopRow Then
                Y += CalculateHeight(lclTopRow, _Row - 1)
            Else
                Y -= CalculateHeight(_Row, lclTopRow - 1)
            End If
        End If
        Dim TmpR As New Rectangle(X, Y, CInt(ColumnWidth(_Col) * lclZoom), CInt(RowHeight(_Row) * lclZoom))
        If Not AligntoBitMap Then TmpR.Offset(Left, Top)
        Return TmpR
    End Function

    ''' <summary>
    ''' Redraws one cell where it lies on the host's graphics, at the grid's zoom.
    ''' </summary>
    Sub DrawCell(ByVal _Row As Integer, ByVal _Col As Integer, ByVal G As Graphics)
        Dim TmpCell As iCell = Cell(_Row, _Col)
        If TmpCell Is Nothing Then Return
        Dim TmpR As Rectangle = GetRectangleForCell(_Row, _Col, False)
        TmpCell.Zoom = lclZoom
        TmpCell.Width = ColumnWidth(_Col)
        TmpCell.Height = RowHeight(_Row)
        TmpCell.Left = TmpR.Left
        TmpCell.Top = TmpR.Top
        TmpCell.Draw(G)
    End Sub

    'The row-wise twin of HorizPageSize
    Private Function VerticalPageSize(ByVal StartRow As Integer, ByVal Direction As Integer) As Integer
        Dim Counter As Integer = StartRow
        Dim CurHeight As Integer = 0
        While Counter >= 0 And Counter <= Rows - 1 And CurHeight <= lclHeight
            CurHeight += RowHeight(Counter)
            Counter += Direction
        End While
        Return Counter - StartRow
    End Function

    Private Function LastScrollRow() As Integer
        ' The row-wise twin of LastScrollCol: the first row of the final page.
        Dim TH As Integer = Height - CalculateHeight(0, lclHeaderRows - 1, 100000) - 45
        Dim LastR As Integer = Rows - 1
        While Not (LastR <= lclHeaderRows Or TH < RowHeight(LastR) * lclZoom)
            TH = CInt(TH - (RowHeight(LastR) * lclZoom))
            LastR -= 1
        End While
        Return LastR + 1
    End Function

    Private Function MouseRow(ByVal Y As Integer) As Integer
        'Detects Row in Current Mouse position, below the title and the header rows
        Dim TmpRow As Integer = lclTopRow
        Dim TmpT As Integer = TitleHeight() + CalculateHeight(0, lclHeaderRows - 1, 100000)
        While Not (TmpRow >= Rows - 1 Or (Y >= TmpT And Y <= TmpT + (RowHeight(TmpRow) * Zoom)))
            TmpT = CInt(TmpT + RowHeight(TmpRow) * Zoom)
            TmpRow += 1
        End While
        If Y >= TmpT And Y <= TmpT + (RowHeight(TmpRow) * Zoom) Then Return TmpRow
        Return -1
    End Function

End Class
