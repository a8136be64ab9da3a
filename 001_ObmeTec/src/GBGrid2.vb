' Keeps a table of iCell objects with per-row heights and per-column widths, a frozen block of
' header rows and columns, a title cell and a scroll position (top row and top column), and paints
' it to a bitmap or onto a Graphics surface. Setting Rows and Columns allocates the cell and size
' arrays; cells are then assigned through Cell, which links each one back to this grid. Page,
' Home, End and arrow keys, ScrollTo and ScrollBy move the top row and column, and ValidateMove
' keeps them between the header block and the last position that still fills the view. toBitMap
' stacks the title, the header corner, the two header bands and the scrolled body, and the line
' and rectangle helpers place their shapes in that same layout by summing sizes from the top row
' and column.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class GBGrid2

    ''' <summary>
    ''' Indexed (row, column) from zero; every setting of Rows or Columns that leaves both positive
    ''' reallocates it empty.
    ''' </summary>
    Private lclCells(,) As iCell
    Private lclRowHeights() As Integer
    Private lclColumnWidths() As Integer
    Private lclRows As Integer = 0
    Private lclColumns As Integer = 0
    Private lclHeaderRows As Integer = 0
    Private lclHeaderColumns As Integer = 0
    ''' <summary>
    ''' First scrolled row and column, shown right after the header block; the header setters and
    ''' ValidateMove keep them at or past the header counts.
    ''' </summary>
    Private lclTopRow As Integer = 0
    Private lclTopColumn As Integer = 0
    Private lclTitleCell As New SimpleCell
    ''' <summary>
    ''' Multiplies column widths in CalculateWidth, MouseColumn and LastScrollCol; HorizPageSize
    ''' sums unscaled widths.
    ''' </summary>
    Private lclZoom As Single = 1
    ''' <summary>
    ''' Position and size on the target surface; toBitMap renders a bitmap of exactly Width by
    ''' Height.
    ''' </summary>
    Private lclLeft As Integer = 0
    Private lclTop As Integer = 0
    Private lclWidth As Integer = 500
    Private lclHeight As Integer = 500
    Private lclColumnheaderStyle As iStyle = New SimpleStyle
    Private lclRowHeaderStyle As iStyle = New SimpleStyle
    Private lclCellStyle As iStyle = New SimpleStyle
    Private lclBackColor As System.Drawing.Color = Color.White
    Private lclGridBorderColor As System.Drawing.Color = Color.Black
    Private lclGridBorderWidth As Integer = 0
    Private lclScrollSheet As Boolean = True 'Signals ScrollSheet Mode instead of FixedColumns and Rows mode

    ''' <summary>
    ''' -1 means no cursor or selection; SelectedCell and ClearSelection act only when both indices
    ''' are 0 or more.
    ''' </summary>
    Private lclCursorRow As Integer = -1
    Private lclCursorCol As Integer = -1
    Private lclSelectedRow As Integer = -1
    Private lclSelectedCol As Integer = -1


    Property TitleText As String
        Get
            Return lclTitleCell.CellValue
        End Get
        Set(value As String)
            lclTitleCell.CellValue = value
        End Set
    End Property

    Property Rows As Integer
        Get
            Return lclRows
        End Get
        Set(ByVal R As Integer)
            ' Nothing is allocated until both Rows and Columns are positive, so on a new grid the
            ' first of the two set allocates nothing; any later change discards every cell and
            ' resets sizes.
            lclRows = R
            'Resize Row and Column arrays
            InitializeCellArrays(lclRows, lclColumns, lclHeaderRows, lclHeaderColumns)
        End Set
    End Property

    Property Columns() As Integer
        Get
            Return lclColumns
        End Get
        Set(ByVal value As Integer)
            lclColumns = value

            InitializeCellArrays(lclRows, lclColumns, lclHeaderRows, lclHeaderColumns)
        End Set
    End Property


    Property HeaderRows() As Integer
        Get
            Return lclHeaderRows
        End Get
        Set(ByVal value As Integer)
            lclHeaderRows = value
            ' A top row inside the header band moves to the first row below it, e.g. HeaderRows 2
            ' with top row 0 gives top row 2; a larger top row is left as is.
            If lclTopRow <= lclHeaderRows - 1 Then lclTopRow = lclHeaderRows
        End Set
    End Property

    Property HeaderColumns() As Integer
        Get
            Return lclHeaderColumns
        End Get
        Set(ByVal value As Integer)
            lclHeaderColumns = value
            If lclTopColumn <= lclHeaderColumns - 1 Then lclTopColumn = lclHeaderColumns
        End Set
    End Property


    ''' <summary>
    ''' Out of range, or before allocation, the getter returns Nothing, i.e. 0, so width and height
    ''' sums count such entries as zero. The setter does no check, so _Row must be in 0..Rows-1
    ''' after allocation.
    ''' </summary>
    Default Property RowHeight(ByVal _Row As Integer) As Integer
        Get
            If Not lclRowHeights Is Nothing Then
                If _Row >= 0 And lclRowHeights.Count > _Row Then
                    Return lclRowHeights(_Row)
                End If
            End If
            Return Nothing
        End Get

        Set(ByVal value As Integer)
            lclRowHeights(_Row) = value
        End Set

    End Property

    ''' <summary>
    ''' Same rules as RowHeight: 0 when out of range, no bounds check on set.
    ''' </summary>
    Property ColumnWidth(ByVal _Column As Integer) As Integer
        Get
            If Not lclColumnWidths Is Nothing Then
                If _Column >= 0 And lclColumnWidths.Count > _Column Then
                    Return lclColumnWidths(_Column)
                End If
            End If
            Return Nothing
        End Get
        Set(value As Integer)
            lclColumnWidths(_Column) = value
        End Set
    End Property

    Property Cell(ByVal _Row As Integer, ByVal _Column As Integer) As iCell
        Get
            ' Only the upper bounds are tested, so negative indices must not be passed.
            If _Row <= Rows - 1 AndAlso _Column <= Columns - 1 Then
                Return lclCells(_Row, _Column)
            Else
                Return Nothing
            End If
        End Get
        Set(value As iCell)
            ' Out-of-range assignments are ignored; value must not be Nothing, as its Parent is
            ' set to this grid.
            If _Row <= Rows - 1 AndAlso _Column <= Columns - 1 Then
                lclCells(_Row, _Column) = value
                lclCells(_Row, _Column).Parent = Me
            End If
        End Set
    End Property


    Property Zoom() As Single
        Get
            Return lclZoom
        End Get
        Set(ByVal value As Single)
            ' Setting the zoom does not rerun ValidateMove; the scroll limit from LastScrollCol is
            ' applied at the next move.
            lclZoom = value
        End Set
    End Property

    Private Sub InitializeCellArrays(ByVal R As Integer, ByVal C As Integer, ByVal HR As Integer, ByVal HC As Integer)
        ' ReDim without Preserve drops existing cells; widths restart at 100 and heights at 20.
        ' With either count at zero or less the old arrays stay.
        If R > 0 And C > 0 Then
            ReDim lclCells(R - 1, C - 1)
            ReDim lclColumnWidths(C - 1)
            ReDim lclRowHeights(R - 1)
            For c01 As Integer = 0 To lclColumnWidths.Length - 1
                lclColumnWidths(c01) = 100
            Next
            For r01 As Integer = 0 To lclRowHeights.Length - 1
                lclRowHeights(r01) = 20
            Next
        End If

    End Sub

    Property Left() As Integer
        Get
            Return lclLeft
        End Get
        Set(ByVal value As Integer)
            lclLeft = value
        End Set
    End Property

    Property Top() As Integer
        Get
            Return lclTop
        End Get
        Set(ByVal value As Integer)
            lclTop = value
        End Set
    End Property

    Property Width() As Integer
        Get
            Return lclWidth

        End Get
        Set(ByVal value As Integer)
            lclWidth = value
        End Set
    End Property


    Property Height() As Integer
        Get
            Return lclHeight
        End Get
        Set(ByVal value As Integer)
            lclHeight = value
        End Set
    End Property


    ''' <summary>
    ''' Derived from Top and Height; setting it moves the grid and keeps its size, e.g. Height 500
    ''' and Bottom set to 600 gives Top 100.
    ''' </summary>
    Property Bottom() As Integer
        Get
            Return lclTop + Height
        End Get
        Set(value As Integer)
            lclTop = value - lclHeight
        End Set
    End Property

    Property Right() As Integer
        Get
            Return lclLeft + lclWidth
        End Get
        Set(value As Integer)
            lclLeft = value - lclWidth
        End Set
    End Property


    ''' <summary>
    ''' Outer bounds in the same coordinates as Left and Top; ClearGrid fills this area.
    ''' </summary>
    ReadOnly Property toRectangle
        Get
            Return New Rectangle(Left, Top, Width, Height)
        End Get
    End Property

    Property TitleStyle() As iStyle
        Get
            Return lclTitleCell.Style
        End Get
        Set(ByVal value As iStyle)
            lclTitleCell.Style = value
        End Set
    End Property

    Property DfltCellStyle() As iStyle
        Get
            Return lclCellStyle
        End Get
        Set(ByVal value As iStyle)
            lclCellStyle = value
        End Set
    End Property

    Property BorderColor() As Color
        Get
            Return lclGridBorderColor
        End Get
        Set(ByVal value As Color)
            lclGridBorderColor = value
        End Set
    End Property

    Property BorderWidth() As Integer
        Get
            Return lclGridBorderWidth
        End Get
        Set(ByVal value As Integer)
            lclGridBorderWidth = value
        End Set
    End Property

    Property BackColor() As Color
        Get
            Return lclBackColor
        End Get
        Set(ByVal value As Color)
            lclBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the image in bands: title, header corner, left header columns, top header rows, then
    ''' the scrolled body, with LeftC and TopR tracking where the body starts.
    ''' </summary>
    Overridable ReadOnly Property toBitMap(ByVal SrcG As Graphics) As Bitmap
        Get

            ' Grids 10 pixels or smaller in either direction get a blank 10 by 10 bitmap instead.
            If Width > 10 And Height > 10 Then
                Dim TmpBitMap As New Bitmap(Width, Height, SrcG)
                Dim TmpG As Graphics = Graphics.FromImage(TmpBitMap)
                Dim LeftC As Integer = 0
                Dim TopR As Integer = 0
                Dim SubWidth As Integer = Width
                Dim SubHeight As Integer = Height

                'Title Cell
                If lclTitleCell.CellValue <> "" Then

                    With lclTitleCell
                        .Left = 0
                        .Top = 0
                        ' The title spans the full width, is as tall as its measured text plus 5
                        ' pixels and is drawn at zoom 1, so it does not scale with the grid.
                        .Height = CInt(TmpG.MeasureString(lclTitleCell.CellValue, lclTitleCell.Style.Font).Height + 5)
                        .Width = Width
                        .Zoom = 1
                        TmpG.DrawImage(.toBitMap(SrcG), 0, 0)
                    End With
                    TopR = TopR + lclTitleCell.Height
                End If

                'Corner of Header Rows and Header Columns
                If lclHeaderColumns > 0 And lclHeaderRows > 0 Then
                    ' Corner size is the whole header block, capped at 100000 by CalculateWidth;
                    ' LeftC and TopR then advance past it so later bands start after it.
                    Dim TmpRectangle1 As New Rectangle(0, lclTitleCell.Height, CalculateWidth(0, lclHeaderColumns - 1, 100000), CalculateHeight(0, lclHeaderRows - 1, 100000))
                    If TmpRectangle1.Width > 0 And TmpRectangle1.Height > 0 Then
                        Dim TmpBit As Bitmap = GetRegionBitmap(0, 0, lclHeaderRows - 1, lclHeaderColumns - 1, TmpRectangle1, lclZoom, SrcG)
                        TmpG.DrawImage(TmpBit, 0, TopR)
                        LeftC = LeftC + TmpBit.Width
                        TopR = TopR + TmpBit.Height
                    End If
                End If

                ' Left HeaderColumns
                If lclHeaderColumns > 0 Then
                    Dim TmpRectangle1 As New Rectangle(0, TopR, CalculateWidth(0, lclHeaderColumns - 1, 100000), SubHeight)
                    If TmpRectangle1.Width > 0 Then
                        ' Left band shows header columns for rows from the top row to the last, so
                        ' it scrolls vertically with the body.
                        Dim TmpBit As Bitmap = GetRegionBitmap(lclTopRow, 0, Rows - 1, lclHeaderColumns - 1, TmpRectangle1, lclZoom, SrcG)
                        TmpG.DrawImage(TmpBit, 0, TopR)
                    End If
                End If


                'Top HeaderRows
                If lclHeaderRows > 0 Then
                    Dim TmpRectangle1 As New Rectangle(LeftC, TopR, SubWidth, CalculateHeight(0, lclHeaderRows - 1, 100000))
                    If TmpRectangle1.Height > 0 Then
                        ' Top band shows header rows for columns from the top column on; it is
                        ' placed at the title's bottom, not at TopR, which by now includes the
                        ' corner height.
                        Dim TmpBit As Bitmap = GetRegionBitmap(0, lclTopColumn, lclHeaderRows - 1, Columns - 1, TmpRectangle1, lclZoom, SrcG)
                        TmpG.DrawImage(TmpBit, LeftC, lclTitleCell.Height)
                    End If
                End If

                'Now Main Area
                Dim TmpRectangle As New Rectangle(LeftC, TopR, SubWidth, SubHeight)
                ' Body runs from the top row and column to the last row and column, clipped by the
                ' rectangle's size.
                Dim TmpBit1 As Bitmap = GetRegionBitmap(lclTopRow, lclTopColumn, Rows - 1, Columns - 1, TmpRectangle, lclZoom, SrcG)
                TmpG.DrawImage(TmpBit1, LeftC, TopR)

                If lclGridBorderWidth > 0 Then
                    Dim TmpPen As New Pen(lclGridBorderColor, lclGridBorderWidth)
                    ' The border is inset by one pixel so its right and bottom edges stay inside
                    ' the bitmap.
                    TmpG.DrawRectangle(TmpPen, New Rectangle(0, 0, TmpBitMap.Width - 1, TmpBitMap.Height - 1))
                    TmpPen.Dispose()
                End If
                ' Only the drawing surface is disposed; the caller owns the returned bitmap.
                TmpG.Dispose()
                Return TmpBitMap

            Else
                Return New Bitmap(10, 10, SrcG)
            End If


        End Get
    End Property

    ''' <summary>
    ''' Stops adding once the total passes F and then caps it: widths 100, zoom 1, F 250 over
    ''' columns 0..4 gives 100, 200, 300, then exits and returns 250. An empty range such as 0 to -1
    ''' returns 0.
    ''' </summary>
    Private Function CalculateWidth(ByVal S As Integer, ByVal E As Integer, ByVal F As Integer) As Integer
        'Returns Total Width of Columns S going to E without exceeding F
        Dim TotWidth As Integer = 0
        For C01 As Integer = S To E
            If TotWidth > F Then Exit For
            TotWidth = CInt(TotWidth + (ColumnWidth(C01) * lclZoom))
        Next
        If TotWidth > F Then Return F
        Return TotWidth
    End Function


    ''' <summary>
    ''' Uncapped sum; each step is rounded by CInt, and columns outside the array add 0 through
    ''' ColumnWidth.
    ''' </summary>
    Private Function CalculateWidth(ByVal S As Integer, ByVal E As Integer) As Integer
        'Returns Total Width of Columns S going to E
        Dim TotWidth As Integer = 0
        For C01 As Integer = S To E
            TotWidth = CInt(TotWidth + (ColumnWidth(C01) * lclZoom))
        Next
        Return TotWidth
    End Function

    Function isVisibleCell(ByVal _Row As Integer, ByVal _Col As Integer) As Boolean
        Dim TmpRec As Rectangle = GetRectangleForCell(_Row, _Col, False)
        ' Only the cell's top-left corner is tested against the grid's Left..Right and
        ' Top..Bottom, inclusive.
        If TmpRec.Left >= Left And TmpRec.Left <= Right And TmpRec.Top >= Top And TmpRec.Top <= Bottom Then
            Return True
        Else
            Return False
        End If
    End Function

    Property CursorRow() As Integer
        Get
            Return lclCursorRow
        End Get
        Set(ByVal value As Integer)
            lclCursorRow = value
        End Set
    End Property

    Property CursorColumn() As Integer
        Get
            Return lclCursorCol
        End Get
        Set(ByVal value As Integer)
            lclCursorCol = value
        End Set
    End Property

    Property SelectedRow() As Integer
        Get
            Return lclSelectedRow
        End Get
        Set(ByVal value As Integer)
            lclSelectedRow = value
        End Set
    End Property

    Property SelectedColumn() As Integer
        Get
            Return lclSelectedCol
        End Get
        Set(ByVal value As Integer)
            lclSelectedCol = value
        End Set
    End Property

    ReadOnly Property SelectedCell() As iCell
        Get
            ' Reads through Cell, so a selection past the current bounds yields Nothing.
            If lclSelectedCol >= 0 And lclSelectedRow >= 0 Then Return Cell(lclSelectedRow, lclSelectedCol)
            Return Nothing
        End Get
    End Property

    Sub ClearSelection(ByVal G As Graphics)
        ' SelectCell with False also resets both selection indices to -1.
        If lclSelectedCol >= 0 And lclSelectedRow >= 0 Then SelectCell(lclSelectedRow, lclSelectedCol, False, G)
    End Sub

    Sub SelectCell(ByVal Row As Integer, ByVal Col As Integer, ByVal SelectFlag As Boolean, ByVal G As Graphics)
        ' Negative indices do nothing; the cell at Row, Col must exist.
        If Row >= 0 And Col >= 0 Then
            Dim TmpRec As Rectangle = New Rectangle(Cell(Row, Col).Left, Cell(Row, Col).Top, Cell(Row, Col).Width, Cell(Row, Col).Height)
            ' Painting the cell's bounds in white erases the old outline before the cell is
            ' redrawn.
            G.DrawRectangle(Pens.White, TmpRec)
            ' Only this cell's flag changes; a previously selected cell keeps isSelected until
            ' ClearSelection runs, so call it before selecting another.
            Cell(Row, Col).isSelected = SelectFlag
            If isVisibleCell(Row, Col) Then DrawCell(Row, Col, G)
            If SelectFlag Then
                lclSelectedRow = Row
                lclSelectedCol = Col
            Else
                lclSelectedRow = -1
                lclSelectedCol = -1
            End If
        End If
    End Sub

    Sub SelectCell(ByVal SCell As iCell, ByVal SelectFlag As Boolean, ByVal G As Graphics)
        SelectCell(SCell.Row, SCell.Column, SelectFlag, G)
    End Sub

    Sub ScrollTo(ByVal Row As Integer, ByVal Col As Integer)
        MoveTopAbsolute(Row, Col)
    End Sub

    Sub ScrollBy(ByVal Rows As Integer, ByVal Columns As Integer)
        MoveTopRelative(Rows, Columns)
    End Sub

    ''' <summary>
    ''' Returns True for a handled key and False otherwise, so the caller knows whether to repaint.
    ''' </summary>
    Function HandleKeyDown(ByVal K As System.Windows.Forms.Keys, ByVal Ctrl As Boolean, ByVal Alt As Boolean, ByVal Shift As Boolean)
        Select Case K
            Case Keys.Next ' Pg Down
                MoveTopRelative(VerticalPageSize(lclTopRow, 1), 0)
            Case Keys.Prior 
                MoveTopRelative(VerticalPageSize(lclTopRow, -1), 0)
            Case Keys.Home
                If Ctrl Then
                    MoveTopAbsolute(0, 0)
                Else
                    ' Home keeps the row and asks for column 0, which ValidateMove raises to the
                    ' first non-header column.
                    MoveTopAbsolute(lclTopRow, 0)
                End If
            Case Keys.End
                If Ctrl Then
                    ' With Direction -1 the page sizes are negative, so the requested position
                    ' lies past the end and ValidateMove clamps it to the last scroll row and
                    ' column.
                    MoveTopAbsolute(Rows - VerticalPageSize(Rows - 1, -1), Columns - HorizPageSize(Columns - 1, -1))
                Else
                    MoveTopAbsolute(lclTopRow, Columns - HorizPageSize(Columns - 1, -1))
                End If
            Case Keys.Up ' Up Arrow
                If Ctrl Then 'Do Zoom
                    ' Zoom changes by 5 percent per press; the steps are not inverse, as 1.05
                    ' times 0.95 is 0.9975.
                    Zoom *= 1.05
                Else
                    MoveTopRelative(-1, 0)
                End If
            Case Keys.Down 
                If Ctrl Then 'Do Zoom
                    Zoom *= 0.95
                Else
                    MoveTopRelative(1, 0)
                End If
            Case Keys.Left 
                If Ctrl Then
                    MoveTopRelative(0, -10)
                Else
                    MoveTopRelative(0, -1)
                End If

            Case Keys.Right
                If Ctrl Then
                    MoveTopRelative(0, 10)
                Else
                    MoveTopRelative(0, 1)
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Both move routines change the top row and column first and then clamp them, so out-of-range
    ''' requests are allowed.
    ''' </summary>
    Private Sub MoveTopAbsolute(ByVal Row As Integer, ByVal Column As Integer)
        lclTopColumn = Column
        lclTopRow = Row
        ValidateMove()
    End Sub

    Private Sub MoveTopRelative(ByVal Rows As Integer, ByVal Columns As Integer)
        lclTopColumn += Columns
        lclTopRow += Rows
        ValidateMove()
    End Sub

    Private Sub ValidateMove()
        ' Lower bounds are applied before upper ones, so when the last scroll position is below
        ' the header count the upper limit wins.
        If lclTopColumn < lclHeaderColumns Then lclTopColumn = lclHeaderColumns
        If lclTopColumn > LastScrollCol() Then lclTopColumn = LastScrollCol()
        If lclTopRow < lclHeaderRows Then lclTopRow = lclHeaderRows
        If lclTopRow > LastScrollRow() Then lclTopRow = LastScrollRow()
    End Sub

    'Take STartCol and Add Columns until it equals the page width
    Private Function HorizPageSize(ByVal StartCol As Integer, ByVal Direction As Integer) As Integer
        'Move COunters + or - Counts, and width of Columns
        Dim Counter As Integer = StartCol
        Dim CurWidth As Integer = 0
        ' Counts columns, including the one that crosses the width, until the unscaled total
        ' passes Width: widths 100, Width 500, from column 0 forward reaches 600 and returns 6;
        ' backward runs return a negative count.
        While Counter >= 0 And Counter <= Columns - 1 And CurWidth <= lclWidth
            CurWidth += ColumnWidth(Counter)
            Counter += Direction
        End While
        Return Counter - StartCol
    End Function

    Function GetCellAt(ByVal Pos As Point) As iCell
        ' The point is made relative to the grid; either helper returning -1 gives Nothing.
        Dim TmpRow As Integer = MouseRow(Pos.Y - Top)
        Dim TmpCol As Integer = MouseColumn(Pos.X - Left)
        If TmpRow >= 0 And TmpCol >= 0 Then
            Return Cell(TmpRow, TmpCol)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' X is relative to the grid's left edge. It starts after the header width at the top column
    ''' and walks right until X falls in a column, e.g. header 100, top column 3, widths 100, X 250
    ''' returns 4. Points over the header columns or past the last column give -1; a boundary pixel
    ''' matches the left column.
    ''' </summary>
    Private Function MouseColumn(ByVal X As Integer) As Integer
        'Detects Column in Current Mouse position; 
        Dim TmpCol As Integer = lclTopColumn
        Dim TmpL As Integer = CalculateWidth(0, lclHeaderColumns - 1, 100000)
        While Not (TmpCol >= Columns - 1 Or (X >= TmpL And X <= TmpL + (ColumnWidth(TmpCol) * Zoom)))
            TmpL = CInt(TmpL + ColumnWidth(TmpCol) * Zoom)
            TmpCol += 1
        End While
        If X >= TmpL And X <= TmpL + (ColumnWidth(TmpCol) * Zoom) Then Return TmpCol
        Return -1
    End Function


    ''' <summary>
    ''' Walks left from the last column while it fits in the width left after the header columns and
    ''' a 45 pixel margin: Width 500, one header of 100, widths 100 leaves 355, fits columns 19, 18,
    ''' 17 and returns 17.
    ''' </summary>
    Private Function LastScrollCol() As Integer
        Dim TW As Integer = Width - CalculateWidth(0, lclHeaderColumns - 1, 100000) - 45
        Dim LastC As Integer = Columns - 1
        While Not (LastC <= lclHeaderColumns Or TW < ColumnWidth(LastC) * lclZoom)
            TW = CInt(TW - (ColumnWidth(LastC) * lclZoom))
            LastC -= 1
        End While
        Return LastC + 1
    End Function

    Sub ClearGrid(ByVal BackBrush As Brush, ByVal G As Graphics)
        ' Fills the outer bounds in Left/Top coordinates, not bitmap coordinates.
        G.FillRectangle(BackBrush, toRectangle)
    End Sub

    ''' <summary>
    ''' Spans two cells given in any order, picking corners so size is not negative, e.g. FromRow
    ''' after ToRow with FromCol before ToCol takes (T1.Left, T2.Top) to (T2.Right, T1.Bottom).
    ''' </summary>
    ReadOnly Property toRectangle(ByVal FromRow As Integer, ByVal FromCol As Integer, ByVal ToRow As Integer, ByVal ToCol As Integer, _
                  Optional ByVal AligntoBitMap As Boolean = True) As Rectangle
        Get
            Dim T1 As Rectangle = GetRectangleForCell(FromRow, FromCol, True)
            Dim T2 As Rectangle = GetRectangleForCell(ToRow, ToCol, True)
            Dim P1 As Point
            Dim P2 As Point
            If FromRow <= ToRow Then
                If FromCol <= ToCol Then
                    P1 = T1.Location
                    P2 = New Point(T2.Right, T2.Bottom)
                Else
                    P1 = New Point(T2.Left, T1.Top)
                    P2 = New Point(T1.Right, T2.Bottom)
                End If
            Else
                If FromCol <= ToCol Then
                    P1 = New Point(T1.Left, T2.Top)
                    P2 = New Point(T2.Right, T1.Bottom)
                Else
                    P1 = T2.Location
                    P2 = New Point(T1.Right, T1.Bottom)
                End If
            End If
            ' Only the far edges are clamped: to Width and Height when aligned to the bitmap, else
            ' to Right and Bottom.
            If AligntoBitMap = True Then
                If P1.X > Width Then P1.X = Width
                If P1.Y > Height Then P1.Y = Height
                If P2.X > Width Then P2.X = Width
                If P2.Y > Height Then P2.Y = Height
            Else
                If P1.X > Right Then P1.X = Right
                If P1.Y > Bottom Then P1.Y = Bottom
                If P2.X > Right Then P2.X = Right
                If P2.Y > Bottom Then P2.Y = Bottom
            End If
            Return New Rectangle(P1, New Size(P2.X - P1.X, P2.Y - P1.Y))
        End Get
    End Property

    ''' <summary>
    ''' Coordinates follow the toBitMap layout: scrolled rows from the top row, plus header rows and
    ''' title. Width covers the scrolled columns plus the headers, uncapped; nothing is drawn when
    ''' the start lies at or below Height.
    ''' </summary>
    Sub DrawRectangle_WholeRow(ByVal StartRow As Integer, ByVal EndRow As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer, H As Integer
        Dim R As Integer = CalculateHeight(lclTopRow, StartRow - 1) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        H = CalculateHeight(lclTopRow, EndRow) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        W = CalculateWidth(lclTopColumn, Columns - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        If R < Height Then
            Dim TmpR As New Rectangle(1, R, W, H - R)
            G.DrawRectangle(DPen, TmpR)
        End If
    End Sub

    ''' <summary>
    ''' Example: top column 3, one header of 100, widths 100, StartCol 5, EndCol 6 gives C 300 and W
    ''' 500, a box from x 300 and 200 wide. A StartCol at or left of the top column starts at the
    ''' header edge.
    ''' </summary>
    Sub DrawRectangle_WholeColumn(ByVal StartCol As Integer, ByVal EndCol As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer, H As Integer
        Dim C As Integer = CalculateWidth(lclTopColumn, StartCol - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        W = CalculateWidth(lclTopColumn, EndCol) + CalculateWidth(0, lclHeaderColumns - 1)
        H = CalculateHeight(lclTopRow, Rows - 1) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        If C < Width Then
            Dim TmpR As New Rectangle(C, 1, W - C, H)
            G.DrawRectangle(DPen, TmpR)
        End If
    End Sub

    ''' <summary>
    ''' Width and height cover the range itself, while its position is measured from the top row and
    ''' column.
    ''' </summary>
    Sub DrawRectangle_Range(ByVal StartRow As Integer, ByVal StartCol As Integer, ByVal EndRow As Integer, ByVal EndCol As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer, H As Integer
        Dim C As Integer = CalculateWidth(lclTopColumn, StartCol - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        W = CalculateWidth(StartCol, EndCol)
        Dim R As Integer = CalculateHeight(lclTopRow, StartRow - 1) + lclTitleCell.Height + CalculateHeight(0, lclHeaderRows - 1)
        H = CalculateHeight(StartRow, EndRow)
        ' With no header columns and StartCol at or left of the top column C is 0 and nothing is
        ' drawn; the same holds for R.
        If C > 0 And R > 0 Then
            Dim TmpR As New Rectangle(C, R, W, H)
            G.DrawRectangle(DPen, TmpR)
        End If
    End Sub

    ''' <summary>
    ''' Horizontal line at the top edge of _Row, from x 0 across the header and scrolled column
    ''' widths.
    ''' </summary>
    Sub DrawLine_WholeRow(ByVal _Row As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer
        Dim R As Integer = CalculateHeight(lclTopRow, _Row - 1) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        W = CalculateWidth(lclTopColumn, Columns - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        G.DrawLine(DPen, 0, R, W, R)
    End Sub

    ''' <summary>
    ''' Vertical line at the left edge of _Col, from the title's bottom to the bottom of the
    ''' scrolled rows.
    ''' </summary>
    Sub DrawLine_WholeColumn(ByVal _Col As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer
        Dim C As Integer = CalculateWidth(lclTopColumn, _Col - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        W = CalculateHeight(lclTopRow, Rows - 1) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        G.DrawLine(DPen, C, lclTitleCell.Height, C, W)
    End Sub

    ''' <summary>
    ''' Like DrawLine_WholeRow but spans the full grid Width.
    ''' </summary>
    Sub Alt_DrawLine_WholeRow(ByVal _Row As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim R As Integer = CalculateHeight(lclTopRow, _Row - 1) + CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        G.DrawLine(DPen, 0, R, Width, R)
    End Sub

    ''' <summary>
    ''' Vertical line only through the header rows band, from the title's bottom to the header rows'
    ''' bottom.
    ''' </summary>
    Sub Alt_DrawLine_WholeColumn(ByVal _Col As Integer, ByVal DPen As Pen, ByVal G As Graphics)
        Dim W As Integer
        Dim C As Integer = CalculateWidth(lclTopColumn, _Col - 1) + CalculateWidth(0, lclHeaderColumns - 1)
        W = CalculateHeight(0, lclHeaderRows - 1) + lclTitleCell.Height
        G.DrawLine(DPen, C, lclTitleCell.Height, C, W)
    End Sub


End Class
