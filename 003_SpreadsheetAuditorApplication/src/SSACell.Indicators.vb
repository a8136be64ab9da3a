Partial Public Class SSACell

    ''' <summary>
    ''' Corner marks for what the cell holds: red top left for an error, blue bottom left for a
    ''' constant, green top right for a reference to another sheet and purple bottom right for a
    ''' reference to another file.
    ''' </summary>
    Private Sub DrawAlternateCellIndicator(ByVal R As Rectangle, ByVal G As Graphics)
        Dim S As Integer = Math.Max(3, Math.Min(R.Height, R.Width) \ 4)
        If hasError Then DrawCorner(G, Brushes.Red, R.Left, R.Top, S, S)
        If hasConstant Then DrawCorner(G, Brushes.RoyalBlue, R.Left, R.Bottom, S, -S)
        If hasExternalSheetReference Then DrawCorner(G, Brushes.ForestGreen, R.Right, R.Top, -S, S)
        If hasExternalFileReference Then DrawCorner(G, Brushes.Purple, R.Right, R.Bottom, -S, -S)
    End Sub

    Private Shared Sub DrawCorner(ByVal G As Graphics, ByVal B As Brush, ByVal X As Integer, ByVal Y As Integer, ByVal DX As Integer, ByVal DY As Integer)
        G.FillPolygon(B, {New Point(X, Y), New Point(X + DX, Y), New Point(X, Y + DY)})
    End Sub

    ''' <summary>
    ''' Edge bars for a comparison's result: orange left for a changed formula, gold bottom for a
    ''' changed constant, green top for an inserted cell and dark red right for a deleted one.
    ''' </summary>
    Private Sub DrawChangeIndicators(ByVal R As Rectangle, ByVal G As Graphics)
        Dim T As Integer = Math.Max(2, R.Height \ 8)
        If FormulaChanged Then G.FillRectangle(Brushes.OrangeRed, R.Left, R.Top, T, R.Height)
        If ConstantChanged Then G.FillRectangle(Brushes.Gold, R.Left, R.Bottom - T, R.Width, T)
        If wasInserted Then G.FillRectangle(Brushes.LimeGreen, R.Left, R.Top, R.Width, T)
        If wasDeleted Then G.FillRectangle(Brushes.DarkRed, R.Right - T, R.Top, T, R.Height)
    End Sub

End Class
