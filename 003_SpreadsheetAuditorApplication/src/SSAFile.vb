Imports ObmeTec
Imports XLImport

''' <summary>
''' The grid control of the main form. It shows one sheet of File at a time in a GBGrid2 of
''' SSACells under column letters and row numbers, with a picker for the sheets and a status line
''' for the selected cell. A click audits a cell: cells with the same formula are highlighted and
''' its precedents and dependents are outlined for as many levels as the level properties say. In
''' a comparison the sheets and cells carry the result of File.Compareto(CompareFile).
''' </summary>
Public Class SSAFile
    Inherits UserControl

    Private lclFile As XLFile = Nothing
    Private lclCompareFile As XLFile = Nothing
    Private lclFileName As String = ""
    Private lclErrorFile As String = ""
    Private lclPrecedentsLevels As Integer = 3
    Private lclDependentsLevels As Integer = 3
    Private lclGroupPrecedents As Boolean = True
    Private lclGroupDependents As Boolean = False

    Friend lclGrid As GBGrid2 = Nothing
    Private lclSheet As XLSheet = Nothing
    Private lclSheets As New ArrayList
    Friend lclBitmap As Bitmap = Nothing
    Private lclSelected As SSACell = Nothing
    Private lclPrecedents As New ArrayList
    Private lclDependents As New ArrayList
    Private lclHeaderStyle As New SimpleStyle
    Private lclBodyStyle As New SimpleStyle
    Private lclPrecedentPen As New Pen(Color.Blue, 2)
    Private lclDependentPen As New Pen(Color.Red, 2)

    Friend WithEvents SheetPicker As New ComboBox
    Friend StatusLine As New Label
    Private lclBottomPanel As New Panel

    Public Sub New()
        DoubleBuffered = True
        lclHeaderStyle.BackColor = Brushes.Gainsboro
        lclHeaderStyle.NumberFormat = "0"
        lclHeaderStyle.StringFormat.Alignment = StringAlignment.Center
        lclBodyStyle.NumberFormat = "General Number"

        SheetPicker.DropDownStyle = ComboBoxStyle.DropDownList
        SheetPicker.Dock = DockStyle.Left
        SheetPicker.Width = 220
        SheetPicker.TabStop = False
        StatusLine.Dock = DockStyle.Fill
        StatusLine.TextAlign = ContentAlignment.MiddleLeft
        StatusLine.AutoEllipsis = True
        lclBottomPanel.Dock = DockStyle.Bottom
        lclBottomPanel.Height = 24
        lclBottomPanel.Controls.Add(StatusLine)
        lclBottomPanel.Controls.Add(SheetPicker)
        Controls.Add(lclBottomPanel)
    End Sub

#Region "Properties"
    Public Property File As XLFile
        Get
            Return lclFile
        End Get
        Set(value As XLFile)
            lclFile = value
        End Set
    End Property

    Public Property CompareFile As XLFile
        Get
            Return lclCompareFile
        End Get
        Set(value As XLFile)
            lclCompareFile = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return lclFileName
        End Get
        Set(value As String)
            lclFileName = value
        End Set
    End Property

    Public Property ErrorFile As String
        Get
            Return lclErrorFile
        End Get
        Set(value As String)
            lclErrorFile = value
        End Set
    End Property

    ''' <summary>
    ''' Setting any of the four audit settings audits the selected cell again.
    ''' </summary>
    Public Property PrecedentsLevels As Integer
        Get
            Return lclPrecedentsLevels
        End Get
        Set(value As Integer)
            lclPrecedentsLevels = value
            AuditCell(lclSelected)
        End Set
    End Property

    Public Property DependentsLevels As Integer
        Get
            Return lclDependentsLevels
        End Get
        Set(value As Integer)
            lclDependentsLevels = value
            AuditCell(lclSelected)
        End Set
    End Property

    Public Property GroupPrecedents As Boolean
        Get
            Return lclGroupPrecedents
        End Get
        Set(value As Boolean)
            lclGroupPrecedents = value
            AuditCell(lclSelected)
        End Set
    End Property

    Public Property GroupDependents As Boolean
        Get
            Return lclGroupDependents
        End Get
        Set(value As Boolean)
            lclGroupDependents = value
            AuditCell(lclSelected)
        End Set
    End Property
#End Region

#Region "Files and sheets"
    Public Sub SetFileObjects(ByVal Main As XLFile)
        lclFile = Main
        lclCompareFile = Nothing
        lclFileName = Main.FileName
        FillSheetPicker()
    End Sub

    ''' <summary>
    ''' Main is the newer version. Each file's LastWriteDate comes from the workbook it was loaded
    ''' from, so the comparison reads the change log written between the two.
    ''' </summary>
    Public Sub SetFileObjects(ByVal Main As XLFile, ByVal Compare As XLFile)
        lclFile = Main
        lclCompareFile = Compare
        lclFileName = Main.FileName
        Main.LastWriteDate = IO.File.GetLastWriteTime(Main.FileName)
        Compare.LastWriteDate = IO.File.GetLastWriteTime(Compare.FileName)
        Main.Compareto(Compare, True)
        FillSheetPicker()
    End Sub

    ''' <summary>
    ''' Lists the file's sheets, those the compare file lacks marked inserted, then the sheets only
    ''' the compare file has, marked deleted and shown from it.
    ''' </summary>
    Private Sub FillSheetPicker()
        lclSheets.Clear()
        SheetPicker.Items.Clear()
        For I As Integer = 0 To lclFile.SheetCount - 1
            lclSheets.Add(lclFile.Sheet(I))
            SheetPicker.Items.Add(lclFile.Sheet(I).SheetName & If(lclFile.Sheet(I).wasInserted, " (inserted)", ""))
        Next
        If lclCompareFile IsNot Nothing Then
            For Each S As XLSheet In lclFile.DeletedSheets
                lclSheets.Add(S)
                SheetPicker.Items.Add(S.SheetName & " (deleted)")
            Next
        End If
        If lclSheets.Count > 0 Then
            SheetPicker.SelectedIndex = 0
        Else
            lclSheet = Nothing
            lclGrid = Nothing
            NewDraw(True)
        End If
    End Sub

    Private Sub SheetPicker_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SheetPicker.SelectedIndexChanged
        If SheetPicker.SelectedIndex >= 0 Then ShowSheet(lclSheets(SheetPicker.SelectedIndex))
    End Sub

    Private Sub ShowSheet(ByVal S As XLSheet)
        lclSheet = S
        lclSelected = Nothing
        lclGrid = New GBGrid2
        With lclGrid
            .Rows = S.Rows + 1
            .Columns = S.Columns + 1
            .HeaderRows = 1
            .HeaderColumns = 1
            .TitleText = S.ParentFile.ShortFileName & " - " & S.SheetName
            .Width = ClientSize.Width
            .Height = ClientSize.Height - lclBottomPanel.Height
            .ColumnWidth(0) = 40
            .Cell(0, 0) = NewCell(New SimpleCell, 0, 0, lclHeaderStyle)
            For C As Integer = 1 To S.Columns
                .Cell(0, C) = NewCell(New SimpleCell, 0, C, lclHeaderStyle)
                .Cell(0, C).CellValue = CommonFns.sharedCvtNumtoCol(C)
            Next
            For R As Integer = 1 To S.Rows
                .Cell(R, 0) = NewCell(New SimpleCell, R, 0, lclHeaderStyle)
                .Cell(R, 0).CellValue = R.ToString
                For C As Integer = 1 To S.Columns
                    Dim Cell As New SSACell
                    Cell.XLCell = S(R, C)
                    .Cell(R, C) = NewCell(Cell, R, C, lclBodyStyle)
                Next
            Next
        End With
        AuditCell(Nothing)
    End Sub

    Private Function NewCell(ByVal Cell As SimpleCell, ByVal Row As Integer, ByVal Column As Integer, ByVal Style As SimpleStyle) As SimpleCell
        Cell.Row = Row
        Cell.Column = Column
        Cell.Style = Style
        Return Cell
    End Function
#End Region

#Region "Drawing"
    ''' <summary>
    ''' Draws the grid again, at the control's size when Resize is set.
    ''' </summary>
    Public Sub NewDraw(ByVal Resize As Boolean)
        If lclGrid Is Nothing Then
            lclBitmap = Nothing
        Else
            If Resize Then
                lclGrid.Width = ClientSize.Width
                lclGrid.Height = ClientSize.Height - lclBottomPanel.Height
            End If
            Using Ref As New Bitmap(1, 1), G As Graphics = Graphics.FromImage(Ref)
                lclBitmap = lclGrid.toBitMap(G)
            End Using
            Using G As Graphics = Graphics.FromImage(lclBitmap)
                DrawAudit(lclPrecedents, lclPrecedentPen, G)
                DrawAudit(lclDependents, lclDependentPen, G)
            End Using
        End If
        Invalidate()
    End Sub

    Public Overrides Sub Refresh()
        NewDraw(True)
        MyBase.Refresh()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If lclBitmap IsNot Nothing Then e.Graphics.DrawImage(lclBitmap, 0, 0)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Outlines each item whose cells lie on the sheet shown. Rows and columns scrolled out of
    ''' view above or left of the cells are left out of the outline.
    ''' </summary>
    Private Sub DrawAudit(ByVal Items As ArrayList, ByVal P As Pen, ByVal G As Graphics)
        Dim Corner As Rectangle = lclGrid.GetRectangleForCell(0, 0, True)
        For Each Item As Object In Items
            Dim R1 As Integer = Integer.MaxValue, R2 As Integer = 0
            Dim C1 As Integer = Integer.MaxValue, C2 As Integer = 0
            For Each Cell As XLCell In CellsOf(Item)
                If Cell.ParentSheet Is lclSheet Then
                    R1 = Math.Min(R1, Cell.Address.Row)
                    R2 = Math.Max(R2, Cell.Address.Row)
                    C1 = Math.Min(C1, Cell.Address.Column)
                    C2 = Math.Max(C2, Cell.Address.Column)
                End If
            Next
            If R2 > 0 Then
                Do While R1 < R2 AndAlso lclGrid.GetRectangleForCell(R1, C1, True).Top < Corner.Bottom
                    R1 += 1
                Loop
                Do While C1 < C2 AndAlso lclGrid.GetRectangleForCell(R1, C1, True).Left < Corner.Right
                    C1 += 1
                Loop
                Dim First As Rectangle = lclGrid.GetRectangleForCell(R1, C1, True)
                If First.Top >= Corner.Bottom AndAlso First.Left >= Corner.Right Then lclGrid.DrawRectangle_Range(R1, C1, R2, C2, P, G)
            End If
        Next
    End Sub
#End Region

#Region "Keys, wheel and clicks"
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If lclGrid IsNot Nothing AndAlso lclGrid.HandleKeyDown(keyData And Keys.KeyCode, (keyData And Keys.Control) = Keys.Control,
                                                               (keyData And Keys.Alt) = Keys.Alt, (keyData And Keys.Shift) = Keys.Shift) Then
            NewDraw(False)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        If lclGrid IsNot Nothing Then
            lclGrid.ScrollBy(-3 * Math.Sign(e.Delta), 0)
            NewDraw(False)
        End If
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Focus()
        If lclGrid IsNot Nothing Then AuditCell(TryCast(lclGrid.GetCellAt(e.Location), SSACell))
        MyBase.OnMouseDown(e)
    End Sub
#End Region

#Region "Audit"
    ''' <summary>
    ''' Selects the cell, highlights the cells with the same formula and follows its precedents and
    ''' dependents; Nothing clears the audit.
    ''' </summary>
    Private Sub AuditCell(ByVal Cell As SSACell)
        If lclGrid Is Nothing Then Return
        lclSheet.ClearClickAuditSettings()
        lclPrecedents = New ArrayList
        lclDependents = New ArrayList
        lclSelected = Cell
        Using Ref As New Bitmap(1, 1), G As Graphics = Graphics.FromImage(Ref)
            lclGrid.ClearSelection(G)
            If Cell IsNot Nothing Then lclGrid.SelectCell(Cell, True, G)
        End Using
        If Cell Is Nothing Then
            StatusLine.Text = ""
        Else
            Dim X As XLCell = Cell.XLCell
            For Each M As XLCell In lclSheet.MatchingFormulas(X)
                M.isSimilar = True
            Next
            lclPrecedents = FollowLevels(X, lclPrecedentsLevels, True)
            lclDependents = FollowLevels(X, lclDependentsLevels, False)
            StatusLine.Text = StatusText(X)
        End If
        NewDraw(False)
    End Sub

    ''' <summary>
    ''' Level 1 holds the cell's own precedents (or dependents), level 2 those of level 1's cells,
    ''' and so on. Precedent ranges are split into cells unless grouped; neighbouring dependents are
    ''' joined into ranges when grouped.
    ''' </summary>
    Private Function FollowLevels(ByVal Start As XLCell, ByVal Levels As Integer, ByVal Precedents As Boolean) As ArrayList
        Dim Found As New ArrayList
        Dim Current As New ArrayList
        Current.Add(Start)
        For Level As Integer = 1 To Levels
            Dim Items As New ArrayList
            For Each C As XLCell In Current
                Items.AddRange(If(Precedents, C.Precedents, C.Dependents))
            Next
            If Precedents And Not lclGroupPrecedents Then Items = CommonFns.UnCollapsePrecedents(Items)
            If Not Precedents And lclGroupDependents Then Items = CommonFns.CollapseDependents(Items)
            Found.AddRange(Items)
            Current = New ArrayList
            For Each Item As Object In Items
                For Each C As XLCell In CellsOf(Item)
                    If Not Current.Contains(C) Then Current.Add(C)
                Next
            Next
        Next
        Return Found
    End Function

    ''' <summary>
    ''' The cells of this file that an audit item stands for: none for a range name or a reference
    ''' to another file.
    ''' </summary>
    Private Function CellsOf(ByVal Item As Object) As ArrayList
        Dim Cells As New ArrayList
        Dim Found As Object = Item
        If TypeOf Item Is XLCellRef Then Found = CType(Item, XLCellRef).toCell
        If TypeOf Found Is XLCell Then Cells.Add(Found)
        If TypeOf Found Is ArrayList Then
            For Each C As Object In Found
                If TypeOf C Is XLCell Then Cells.Add(C)
            Next
        End If
        Return Cells
    End Function

    ''' <summary>
    ''' "A3: (SUM(A1:A2) * 2)", then the old formula in a comparison, then the precedents and
    ''' dependents that are not on the sheet shown: range names, other sheets and other files.
    ''' </summary>
    Private Function StatusText(ByVal X As XLCell) As String
        Dim T As String = X.toCellRef.AddressStringA1.Substring(X.toCellRef.AddressStringA1.IndexOf("!") + 1) & ": " & X.DisplayFormula
        If lclCompareFile IsNot Nothing AndAlso X.OldFormula <> "" Then T &= "    was: " & X.OldFormula
        Dim Items As New ArrayList(lclPrecedents)
        Items.AddRange(lclDependents)
        Dim Elsewhere As New ArrayList
        For Each Item As Object In Items
            Dim OnSheet As Boolean = False
            For Each C As XLCell In CellsOf(Item)
                If C.ParentSheet Is lclSheet Then OnSheet = True
            Next
            Dim Name As String = Nothing
            If TypeOf Item Is XLRangeName Then Name = CType(Item, XLRangeName).RangeName
            If TypeOf Item Is XLCellRef Then Name = CType(Item, XLCellRef).AddressStringA1Long
            If TypeOf Item Is XLCell Then Name = CType(Item, XLCell).toCellRef.AddressStringA1Long
            If Not OnSheet And Name IsNot Nothing AndAlso Not Elsewhere.Contains(Name) Then
                If Elsewhere.Count = 0 Then T &= "    elsewhere: " Else T &= ", "
                T &= Name
                Elsewhere.Add(Name)
            End If
        Next
        Return T
    End Function
#End Region

End Class
