''' <summary>
''' Wraps an XMLWorksheet as a sheet model: the constructor turns each XMLCell into an XLCell and
''' each named range into an XLRangeName, logs any that fail to build, and fills a row-by-column
''' grid so cells can be found by 1-based address. Query methods scan the cells and range names for
''' external file and sheet references, constants, errors, references to a cell or name, and
''' matching formulas. Match compares two sheets of equal size cell by cell. SGCompare2 compares
''' this sheet with a later one, shifting each address by offsets taken from an XLChangeLog, and
''' then flags inserted cells here and deleted cells on the other sheet. ClearClickAuditSettings and
''' ClearAllAuditSettings reset the flags those comparisons leave on the cells.
''' </summary>
Public Class XLSheet


    'represents a sheet from the original Excel Workbook

    Private lclCellPtrs(,) As Integer
    ''' <summary>
    ''' Cells in the order the XMLWorksheet lists them. Slots of lclCellPtrs hold indexes into this
    ''' array.
    ''' </summary>
    Private lclCells() As XLCell
    ''' <summary>
    ''' XLRangeName objects in the order the worksheet's NamedRanges yields them. The RangeName
    ''' lookups and the reference scans all walk this list.
    ''' </summary>
    Private lclRangeNames As New ArrayList

    ''' <summary>
    ''' Translator handed to every cell and range name, and used to turn change-log items into
    ''' XLCellRef values.
    ''' </summary>
    Private lclTrans As FormulaTranslator = Nothing
    ''' <summary>
    ''' Path handed to each ErrorHandler built when a cell or range name reports errors.
    ''' </summary>
    Private lclErrorFile As String = ""
    Private lclHadErrors As Boolean = False
    Private lclParent As XLFile = Nothing

    ''' <summary>
    ''' Largest row index seen among the source cells, not a count of populated rows. It bounds the
    ''' Cell lookup and the comparison loops.
    ''' </summary>
    Private lclRows As Integer = 0
    ''' <summary>
    ''' Largest column index seen among the source cells, with the same role as lclRows for columns.
    ''' </summary>
    Private lclColumns As Integer = 0
    Private lclSheetName As String = ""
    ''' <summary>
    ''' Replaced by a new list in ClearAllAuditSettings and exposed through DeletedCells.
    ''' </summary>
    Private lclDeletedCells As New ArrayList

    Private lclwasInserted As Boolean = False

    ''' <summary>
    ''' Runs in three passes: wrap the cells while tracking the largest row and column, size and
    ''' fill the pointer grid, then wrap the named ranges. The grid needs the final maxima, so it
    ''' cannot be built in the first pass.
    ''' </summary>
    Public Sub New(ByVal xSheet As XMLWorksheet, ByVal _ParentFile As XLFile, ByRef Translator As FormulaTranslator, ByVal _ErrorFile As String)
        Dim mxCol, mxRow As Integer
        lclParent = _ParentFile
        lclErrorFile = _ErrorFile
        mxRow = 0
        mxCol = 0
        lclSheetName = xSheet.SheetName
        lclTrans = Translator
        ' Sized from the source count, so each XMLCell gets exactly one slot, even if it reported
        ' errors.
        ReDim lclCells(xSheet.Cells.Count - 1)
        Dim ii As Integer
        For ii = 0 To xSheet.Cells.Count - 1
            Dim xc As XMLCell = xSheet.Cells(ii)
            If xc.RowIndex > mxRow Then
                mxRow = xc.RowIndex
            End If
            If xc.ColIndex > mxCol Then
                mxCol = xc.ColIndex
            End If
            Dim arrCell As New XLCell(xc, Me, Translator)
            If arrCell.hadErrors Then
                ' The ErrorHandler is built and not kept, so only its constructor is relied on
                ' here. The cell is still stored below, and hadErrors becomes True.
                Dim EH As New ErrorHandler(lclErrorFile, FormatErrorAddress(lclSheetName, xc.RowIndex, xc.ColIndex) & "=" & xc.Value, "Creating Cell", _ParentFile.FileName, False)
                lclHadErrors = True
            End If
            lclCells(ii) = arrCell
        Next
        lclRows = mxRow
        lclColumns = mxCol
        ' With no source cells both maxima stay 0, so this gives zero-length dimensions and every
        ' Cell lookup returns Nothing.
        ReDim lclCellPtrs(mxRow - 1, mxCol - 1)
        Dim zz, yy As Integer
        For zz = 0 To mxCol - 1
            For yy = 0 To mxRow - 1
                ' -1 marks a slot with no stored cell, and Cell turns it into a blank placeholder.
                lclCellPtrs(yy, zz) = -1
            Next
        Next
        'ok, now populate the CellPointer matrix
        Dim X As Integer
        For X = 0 To lclCells.Length - 1
            Dim C As XLCell = lclCells(X)
            ' Converts the 1-based Address to 0-based indexes. Example: a cell at row 3, column 2
            ' stores its array index in lclCellPtrs(2, 1). This requires each cell's Address to
            ' lie within the maxima taken from the XMLCells' RowIndex and ColIndex, or the
            ' assignment goes out of bounds.
            lclCellPtrs(C.Address.Row - 1, C.Address.Column - 1) = X
        Next
        Dim xRn As XMLRangeName
        For Each xRn In xSheet.NamedRanges
            ' Range names are built after the cell grid is complete, and the file name comes from
            ' the parent set at the start of the constructor.
            Dim arrRn As New XLRangeName(xRn, Me, Translator, lclParent.FileName)
            If arrRn.hadErrors Then
                Dim EH As New ErrorHandler(lclErrorFile, FormatErrorAddress(lclSheetName, arrRn.RangeName), "Creating Cell", _ParentFile.FileName, False)
                lclHadErrors = True
            End If
            lclRangeNames.Add(arrRn)
        Next


    End Sub
    ''' <summary>
    ''' Builds an R1C1-style address for error messages. A sheet name containing a space is quoted,
    ''' so "My Sheet", row 4, column 2 gives 'My Sheet'!R4C2, while Data gives Data!R4C2.
    ''' </summary>
    Private Function FormatErrorAddress(ByVal SheetName As String, ByVal Row As Integer, ByVal Col As Integer) As String
        If SheetName.Contains(" ") = True Then
            Return "'" & SheetName & "'!R" & Row & "C" & Col
        Else
            Return SheetName & "!R" & Row & "C" & Col
        End If
    End Function

    ''' <summary>
    ''' Same quoting rule as the row/column overload, but the range name follows the "!", as in 'My
    ''' Sheet'!Total.
    ''' </summary>
    Private Function FormatErrorAddress(ByVal SheetName As String, ByVal RngName As String) As String
        If SheetName.Contains(" ") = True Then
            Return "'" & SheetName & "'!" & RngName
        Else
            Return SheetName & "!" & RngName
        End If
    End Function

    ''' <summary>
    ''' True if any cell or range name reported errors while the constructor built it.
    ''' </summary>
    Public ReadOnly Property hadErrors As Boolean
        Get
            Return lclHadErrors
        End Get
    End Property

    Public Property ParentFile As XLFile
        Get
            Return lclParent
        End Get
        Set(ByVal value As XLFile)
            lclParent = value
        End Set
    End Property

    Public ReadOnly Property Translator As FormulaTranslator
        Get
            Return lclTrans
        End Get
    End Property
    Public ReadOnly Property Rows As Integer
        Get
            Return lclRows
        End Get
    End Property

    Public ReadOnly Property Columns As Integer
        Get
            Return lclColumns
        End Get
    End Property

    Public ReadOnly Property SheetName As String
        Get
            Return lclSheetName
        End Get
    End Property


    ''' <summary>
    ''' Takes 1-based Row and Col. Outside 1..Rows or 1..Columns it returns Nothing. For an in-range
    ''' slot with no stored cell, it returns a new blank XLCell that the sheet does not keep, so
    ''' each call gives a separate object and settings made on it are not seen by later lookups.
    ''' </summary>
    Default Public ReadOnly Property Cell(ByVal Row As Integer, ByVal Col As Integer) As XLCell
        Get
            If Row <= Rows And Row >= 1 And Col >= 1 And Col <= Columns Then
                Dim indx As Integer = lclCellPtrs(Row - 1, Col - 1)
                If indx = -1 Then
                    Dim blnkC As New XLCell(Me, Row, Col)
                    Return blnkC
                Else
                    Return lclCells(indx)
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing when ind is not below the list count, for example ind 3 with three names.
    ''' </summary>
    Public ReadOnly Property RangeName(ByVal ind As Integer) As XLRangeName
        Get
            If lclRangeNames.Count > ind Then
                Return lclRangeNames(ind)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first entry in list order whose RangeName equals Nm, or
    ''' Nothing if none does.
    ''' </summary>
    Public ReadOnly Property RangeName(ByVal Nm As String) As XLRangeName
        Get
            Dim xlrn As XLRangeName
            Dim X As Integer
            For X = 0 To lclRangeNames.Count - 1
                xlrn = lclRangeNames(X)
                If xlrn.RangeName = Nm Then
                    Return xlrn
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the live internal list, so changes made by callers change this sheet's range names.
    ''' </summary>
    Public ReadOnly Property RangeNames As ArrayList
        Get
            Return lclRangeNames
        End Get
    End Property

    ''' <summary>
    ''' Collects file names from ExternalFileRefs. Cells and range names supply their own lists of
    ''' names, and a plain XLCellRef supplies its File. The result passes through
    ''' CommonFns.UniqueOnly, so a file named by several cells appears once.
    ''' </summary>
    Public Function ExternalFileNames() As ArrayList
        Dim lcToutput As New ArrayList
        Dim arr As ArrayList = ExternalFileRefs()
        If arr IsNot Nothing AndAlso arr.Count > 0 Then
            For X = 0 To arr.Count - 1
                Dim OBJ As Object = arr(X)
                If TypeOf OBJ Is XLCell Then
                    Dim C As XLCell = OBJ
                    Dim arrOut As ArrayList = C.ExternalFileNames
                    lcToutput.AddRange(arrOut)
                ElseIf TypeOf OBJ Is XLCellRef Then
                    Dim C As XLCellRef = OBJ
                    lcToutput.Add(C.File)
                ElseIf TypeOf OBJ Is XLRangeName Then
                    Dim C As XLRangeName = OBJ
                    Dim arrOut As ArrayList = C.ExternalFileNames
                    lcToutput.AddRange(arrOut)
                End If
            Next
        End If
        Return CommonFns.UniqueOnly(lcToutput)
    End Function

    ''' <summary>
    ''' Cells come first, then range names, each added as a whole object when it reports an external
    ''' file reference. This list is not deduplicated.
    ''' </summary>
    Public Function ExternalFileRefs() As ArrayList
        Dim lcToutput As New ArrayList
        If lclCells IsNot Nothing AndAlso lclCells.Length > 0 Then
            For Each C As XLCell In lclCells
                If C.hasExternalFileRef Then
                    lcToutput.Add(C)
                End If
            Next
        End If
        If lclRangeNames IsNot Nothing AndAlso lclRangeNames.Count > 0 Then
            For Each RN As XLRangeName In lclRangeNames
                If RN.hasExternalFileRef Then
                    lcToutput.Add(RN)
                End If
            Next
        End If
        Return lcToutput
    End Function


    ''' <summary>
    ''' Only XLCell entries add sheet names here. Entries of any other type that ExternalSheetRefs
    ''' returns contribute nothing.
    ''' </summary>
    Public Function ExternalSheetNames() As ArrayList
        Dim lcToutput As New ArrayList
        Dim arr As ArrayList = ExternalSheetRefs()
        If arr IsNot Nothing AndAlso arr.Count > 0 Then
            For X = 0 To arr.Count - 1
                Dim OBJ As Object = arr(X)
                If TypeOf OBJ Is XLCell Then
                    Dim C As XLCell = OBJ
                    Dim arrOut As ArrayList = C.ExternalSheetNames
                    lcToutput.AddRange(arrOut)
                ElseIf TypeOf OBJ Is XLCellRef Then
                    Dim C As XLCellRef = OBJ
                    If C.RangeName <> "" Then
                    End If
                End If
            Next
        End If
        Return CommonFns.UniqueOnly(lcToutput)
    End Function
    ''' <summary>
    ''' Unlike ExternalFileRefs, a range name adds the items of its own ExternalSheetRefs list
    ''' rather than itself. The combined list is deduplicated.
    ''' </summary>
    Public Function ExternalSheetRefs() As ArrayList
        Dim lcToutput As New ArrayList
        If lclCells IsNot Nothing AndAlso lclCells.Length > 0 Then
            For Each C As XLCell In lclCells
                If C IsNot Nothing AndAlso C.hasExternalSheetRef Then
                    lcToutput.Add(C)
                End If
            Next
        End If
        If lclRangeNames IsNot Nothing AndAlso lclRangeNames.Count > 0 Then
            For Each RN As XLRangeName In lclRangeNames
                Dim arr As ArrayList = RN.ExternalSheetRefs
                lcToutput.AddRange(arr)
            Next
        End If
        Return CommonFns.UniqueOnly(lcToutput)
    End Function

    ''' <summary>
    ''' Returns every stored cell whose hasConstant is True. Blank slots have no stored cell and are
    ''' never included.
    ''' </summary>
    Public Function Constants() As ArrayList
        Dim lclTOut As New ArrayList
        Dim C As XLCell
        For Each C In lclCells
            If C IsNot Nothing AndAlso C.hasConstant Then
                lclTOut.Add(C)
            End If
        Next
        Return lclTOut
    End Function

    ''' <summary>
    ''' Returns every stored cell whose hasError is True, in storage order.
    ''' </summary>
    Public Function Errors() As ArrayList
        Dim lclTOut As New ArrayList
        Dim C As XLCell
        For Each C In lclCells
            If C IsNot Nothing AndAlso C.hasError Then
                lclTOut.Add(C)
            End If
        Next
        Return lclTOut
    End Function

    ''' <summary>
    ''' Compares only the parent file, the sheet name and the dimensions, not the cell contents. The
    ''' non-short-circuit And evaluates all four parts, so a Nothing ParentFile or S fails before
    ''' any result is returned.
    ''' </summary>
    Public ReadOnly Property Equals(ByVal S As XLSheet) As Boolean
        Get
            Return ParentFile.Equals(S.ParentFile) And
                       SheetName = S.SheetName And
                       Rows = S.Rows And
                       Columns = S.Columns
        End Get
    End Property

    ''' <summary>
    ''' Scans the cells and then the range names for anything whose formula refers to the given cell
    ''' or range. Mixed XLCell and XLRangeName results are deduplicated.
    ''' </summary>
    Public Function FindReferencestoCell(ByVal Cell As XLCellRef) As ArrayList
        Dim lclTOut As New ArrayList

        If lclCells IsNot Nothing AndAlso lclCells.Length >= 1 Then
            Dim C As XLCell
            For Each C In lclCells
                If C IsNot Nothing AndAlso C.ContainsReferencetoCell(Cell) Then
                    lclTOut.Add(C)
                End If
            Next
        End If

        If lclRangeNames IsNot Nothing AndAlso lclRangeNames.Count > 0 Then
            For zz As Integer = 0 To lclRangeNames.Count - 1
                Dim RN As XLRangeName
                RN = lclRangeNames(zz)
                If RN.ContainsReferencetoCell(Cell) Then
                    lclTOut.Add(RN)
                End If
            Next
        End If

        Return CommonFns.UniqueOnly(lclTOut)
    End Function

    ''' <summary>
    ''' Same scan as FindReferencestoCell, but for a range name, and the result is not passed
    ''' through UniqueOnly.
    ''' </summary>
    Public Function FindReferencestoRangeName(ByVal Nm As String) As ArrayList
        Dim lclTOut As New ArrayList
        If lclCells IsNot Nothing AndAlso lclCells.Length > 0 Then
            For Each C As XLCell In lclCells
                If C IsNot Nothing AndAlso C.ContainsReferencetoRangeName(Nm) Then
                    lclTOut.Add(C)
                End If
            Next
        End If

        If lclRangeNames IsNot Nothing AndAlso lclRangeNames.Count > 0 Then
            For zz As Integer = 0 To lclRangeNames.Count - 1
                Dim RNg As XLRangeName
                RNg = lclRangeNames(zz)
                If RNg.ContainsReferencetoRangeName(Nm) Then
                    lclTOut.Add(RNg)
                End If

            Next
        End If
        Return lclTOut
    End Function

    ''' <summary>
    ''' Tests every stored cell against C with C.FormulaMatch. C itself is not excluded.
    ''' </summary>
    Public Function MatchingFormulas(ByVal C As XLCell) As ArrayList
        Dim lclTOut As New ArrayList
        Dim F As XLCell
        For Each F In lclCells
            If F IsNot Nothing AndAlso C.FormulaMatch(F) Then
                lclTOut.Add(F)
            End If
        Next
        Return lclTOut
    End Function




    ''' <summary>
    ''' Returns Nothing when the dimensions differ. When they match, it returns a list, empty if
    ''' every position matched, so callers can tell "not comparable" from "no differences".
    ''' </summary>
    Public Function Match(ByVal Sh As XLSheet, ByVal Relative As Boolean, ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean, ByVal MatchConstants As Boolean, ByVal MatchStyles As Boolean) As ArrayList
        Dim lclTOut As New ArrayList
        If Rows = Sh.Rows And Columns = Sh.Columns Then
            ' Column-major walk over every position. Cell fills empty slots with blank
            ' placeholders, so positions that are empty in both sheets are also compared.
            For J As Integer = 1 To Columns
                For I As Integer = 1 To Rows
                    Dim C1 As XLCell = Cell(I, J)
                    Dim C2 As XLCell = Sh.Cell(I, J)
                    If C1 IsNot Nothing And C2 IsNot Nothing Then
                        If Not C1.Match(C2, Relative, MatchFiles, MatchSheets, MatchConstants, MatchStyles) Then
                            ' The cell from Sh, the sheet passed in, is recorded, not the one from
                            ' this sheet.
                            lclTOut.Add(C2)
                        End If
                    End If
                Next
            Next
            Return lclTOut
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only stored cells are checked, and a cell counts only if isBlank is False. Returns 0 when no
    ''' stored cell is populated.
    ''' </summary>
    Public Function LastPopulatedRow() As Integer
        Dim lclOutput As Integer = 0
        For Each C As XLCell In lclCells
            If C.Address.Row > lclOutput Then
                If C.isBlank = False Then
                    lclOutput = C.Address.Row
                End If
            End If
        Next
        Return lclOutput
    End Function

    ''' <summary>
    ''' Column counterpart of LastPopulatedRow, returning 0 when nothing is populated.
    ''' </summary>
    Public Function LastPopulatedColumn() As Integer
        Dim lclOutput As Integer = 0
        For Each C As XLCell In lclCells
            If C.Address.Column > lclOutput Then
                If C.isBlank = False Then
                    lclOutput = C.Address.Column
                End If
            End If
        Next
        Return lclOutput
    End Function


    ''' <summary>
    ''' Each cell of this sheet is compared with the cell of toSheet at (R+Roffset, C+Coffset), with
    ''' both offsets recomputed per cell from the whole log. Where the shifted address falls outside
    ''' toSheet, toCell is Nothing. With UseOffsets the cells the log inserted or deleted are then
    ''' marked.
    ''' </summary>
    Public Sub SGCompare2(ByVal toSheet As XLSheet, ByVal relative As Boolean, ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean, ByVal LogFile As XLChangeLog, ByVal UseOffsets As Boolean)
        'if UseOffsets = True then
        '  determine a RowOffset and a ColOffset from the logFile
        '  compare to sheet (Original) against (toSheet)(Next)
        '    since (Original)(r,c) corresponds to (Next)(r+Roffset, c+Coffset)



        For C As Integer = 1 To Columns
            ' Offsets are recomputed for every cell by scanning the whole log, so the cost grows
            ' with cells times log entries.
            For R As Integer = 1 To Rows
                ' R and C stay within Rows and Columns, so Cell returns a stored cell or a blank
                ' placeholder here, never Nothing.
                Dim OriginalCell As XLCell = Cell(R, C)
                Dim Coffset As Integer = 0
                Dim Roffset As Integer = 0

                If UseOffsets Then
                    Roffset = CalculateRowOffset(R, C, LogFile)
                    Coffset = CalculateColumnOffset(R, C, LogFile)

                End If
                Dim toCell As XLCell = toSheet.Cell(R + Roffset, C + Coffset)

                ' CompareTo is called even when toCell is Nothing, so it must handle that case.
                OriginalCell.CompareTo(toCell, MatchFiles, MatchSheets)

            Next
        Next
        ' Marking runs after every comparison, once per call, and only when offsets were used.
        If UseOffsets Then MarkInsertionsDeletions(toSheet, LogFile)


    End Sub

    ''' <summary>
    ''' Adds up the row shifts for one position. Only InsertRangeDown, counted as an insert, and
    ''' DeleteRangeUp, counted as a delete, change rows. Log items that the translator does not turn
    ''' into an XLCellRef are skipped.
    ''' </summary>
    Private Function CalculateRowOffset(ByVal CurrentRow As Integer, ByVal currentColumn As Integer, ByVal LogFile As XLChangeLog) As Integer
        Dim Roffset As Integer = 0

        For Each LogItem As XLChangeLogItem In LogFile.Items
            ' The indexer is evaluated once for the type test and again for the assignment, so
            ' both calls must return the same reference.
            If TypeOf LogItem(lclTrans) Is XLCellRef Then
                Dim LI As XLCellRef = LogItem(lclTrans)
                Select Case LogItem.LogEntry
                    Case XLChangeLogItem.LogEntryType.InsertRangeRight
                        'no affect
                    Case XLChangeLogItem.LogEntryType.InsertRangeDown
                        Roffset += CalculateRowOffset_item(CurrentRow, currentColumn, LI, True)
                    Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                        'no affect
                    Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                        Roffset += CalculateRowOffset_item(CurrentRow, currentColumn, LI, False)
                End Select
            End If
        Next
        Return Roffset

    End Function


    ''' <summary>
    ''' Returns the row shift that one logged range gives the position, or 0 if the range is on
    ''' another sheet or does not cover the column. sd is the range's row count, or 1 when there is
    ''' no end address. Example: inserting whole rows 5:7 gives sd 3, so row 10 gets -3 and row 6
    ''' gets 0. Deleting rows 5:7 gives row 5 and below +3.
    ''' </summary>
    Private Function CalculateRowOffset_item(ByVal CurrentRow As Integer, ByVal CurrentColumn As Integer, ByVal Rng As XLCellRef, ByVal isInsert As Boolean) As Integer
        'determine effects on row versus column
        If Rng.Sheet <> Me.SheetName Then
            Return 0
        End If
        Dim lastrow, startRow As Integer
        Dim sd As Integer = 1
        startRow = Rng.StartAddress.Row
        lastrow = Rng.StartAddress.Row
        If Rng.EndAddress IsNot Nothing Then
            sd = Rng.EndAddress.Row - Rng.StartAddress.Row + 1
            lastrow = Rng.EndAddress.Row
        End If

        If Rng.isWholeRow Then
            If isInsert And CurrentRow > lastrow Then
                Return -sd
            ElseIf isInsert = False And CurrentRow >= startRow Then
                Return sd
            End If

        ElseIf Rng.isWholeColumn Then
            'column insert does not affect
        ElseIf Rng.isCell Then
            If isInsert And Rng.StartAddress.Column = CurrentColumn And CurrentRow > lastrow Then
                Return -sd
            ElseIf isInsert = False And Rng.StartAddress.Column = CurrentColumn And CurrentRow >= startRow Then
                Return sd
            End If
        Else
            ' This branch covers ranges that are not whole rows, whole columns or single cells,
            ' and it reads EndAddress without a check. Such ranges must have one.
            If isInsert And Rng.StartAddress.Column <= CurrentColumn And Rng.EndAddress.Column >= CurrentColumn And CurrentRow > lastrow Then
                Return -sd
            ElseIf isInsert = False And Rng.StartAddress.Column <= CurrentColumn And Rng.EndAddress.Column >= CurrentColumn And CurrentRow >= startRow Then
                Return sd
            End If
        End If

        'do nothing in other cases
        Return 0
    End Function

    ''' <summary>
    ''' Column counterpart of CalculateRowOffset: only InsertRangeRight and DeleteRangeLeft
    ''' contribute, and the sum is kept in a variable named Roffset.
    ''' </summary>
    Private Function CalculateColumnOffset(ByVal CurrentRow As Integer, ByVal currentColumn As Integer, ByVal LogFile As XLChangeLog) As Integer
        Dim Roffset As Integer = 0

        For Each LogItem As XLChangeLogItem In LogFile.Items
            If TypeOf LogItem(lclTrans) Is XLCellRef Then
                Dim LI As XLCellRef = LogItem(lclTrans)
                Select Case LogItem.LogEntry
                    Case XLChangeLogItem.LogEntryType.InsertRangeRight
                        Roffset += CalculateColOffset_item(CurrentRow, currentColumn, LI, True)
                    Case XLChangeLogItem.LogEntryType.InsertRangeDown
                        'no affect
                    Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                        Roffset += CalculateColOffset_item(CurrentRow, currentColumn, LI, False)
                    Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                        'no affect
                End Select
            End If
        Next
        Return Roffset

    End Function
    ''' <summary>
    ''' Returns the column shift for one logged range. Example: deleting columns 3:4 gives sd 2, so
    ''' column 3 and later get +2. Inserting them gives columns beyond 4 -2. A single-cell range
    ''' affects only its own row, and a rectangle affects only the rows it spans.
    ''' </summary>
    Private Function CalculateColOffset_item(ByVal CurrentRow As Integer, ByVal CurrentColumn As Integer, ByVal Rng As XLCellRef, ByVal isInsert As Boolean) As Integer
        'determine effects on row versus column
        If Rng.Sheet <> Me.SheetName Then
            Return 0
        End If
        Dim lastColumn, startColumn As Integer
        Dim sd As Integer = 1
        startColumn = Rng.StartAddress.Column
        lastColumn = Rng.StartAddress.Column
        If Rng.EndAddress IsNot Nothing Then
            sd = Rng.EndAddress.Column - Rng.StartAddress.Column + 1
            lastColumn = Rng.EndAddress.Column
        End If

        If Rng.isWholeColumn Then
            If isInsert And CurrentColumn > lastColumn Then
                Return -sd
            ElseIf isInsert = False And CurrentColumn >= startColumn Then
                Return sd
            End If

        ElseIf Rng.isWholeRow Then
            'row insert does not affect
        ElseIf Rng.isCell Then
            If isInsert And Rng.StartAddress.Row = CurrentRow And CurrentColumn > lastColumn Then
                Return -sd
            ElseIf isInsert = False And Rng.StartAddress.Row = CurrentRow And CurrentColumn >= startColumn Then
                Return sd
            End If
        Else
            If isInsert And Rng.StartAddress.Row <= CurrentRow And Rng.EndAddress.Row >= CurrentRow And CurrentColumn > lastColumn Then
                Return -sd
            ElseIf isInsert = False And Rng.StartAddress.Row <= CurrentRow And Rng.EndAddress.Row >= CurrentRow And CurrentColumn >= startColumn Then
                Return sd
            End If
        End If

        'do nothing in other cases
        Return 0
    End Function
    ''' <summary>
    ''' Deletions are flagged on toSheet with wasDeleted (1 for up, 2 for left). Insertions are
    ''' flagged on this sheet with wasInserted (1 for down, 2 for right). Only XLCellRef items on
    ''' this sheet's name are handled.
    ''' </summary>
    Private Sub MarkInsertionsDeletions(ByRef toSheet As XLSheet, ByVal logfile As XLChangeLog)

        For Each Li As XLChangeLogItem In logfile.Items
            If Li.LogEntry = XLChangeLogItem.LogEntryType.InsertRangeDown Or
                Li.LogEntry = XLChangeLogItem.LogEntryType.InsertRangeRight Or
                Li.LogEntry = XLChangeLogItem.LogEntryType.DeleteRangeLeft Or
                Li.LogEntry = XLChangeLogItem.LogEntryType.DeleteRangeUp Then

                Dim obj As Object = Li(Me.Translator)
                If TypeOf obj Is XLCellRef Then
                    Dim RNG As XLCellRef = obj


                    If RNG.Sheet = Me.SheetName Then
                        ' For a whole-row range only its start row is marked, across this sheet's
                        ' column count, even when the marks go on toSheet.
                        If RNG.isWholeRow Then
                            For I As Integer = 1 To Me.Columns
                                Select Case Li.LogEntry
                                    Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                                        'assign to MOC cell at same location, Value = 2
                                        If toSheet.Cell(RNG.StartAddress.Row, I) IsNot Nothing Then
                                            toSheet.Cell(RNG.StartAddress.Row, I).wasDeleted = 2
                                        End If
                                    Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                                        'mark toSheet at this row = 1 / deleteUp
                                        If toSheet.Cell(RNG.StartAddress.Row, I) IsNot Nothing Then
                                            toSheet.Cell(RNG.StartAddress.Row, I).wasDeleted = 1
                                        End If
                                    Case XLChangeLogItem.LogEntryType.InsertRangeDown
                                        If Me.Cell(RNG.StartAddress.Row, I) IsNot Nothing Then
                                            Me.Cell(RNG.StartAddress.Row, I).wasInserted = 1 'down
                                        End If
                                    Case XLChangeLogItem.LogEntryType.InsertRangeRight
                                        If Me.Cell(RNG.StartAddress.Row, I) IsNot Nothing Then
                                            Me.Cell(RNG.StartAddress.Row, I).wasInserted = 2 'across
                                        End If
                                End Select
                            Next
                        ElseIf RNG.isWholeColumn Then
                            ' For a whole-column range only its start column is marked, down this
                            ' sheet's row count.
                            For I As Integer = 1 To Me.Rows
                                Select Case Li.LogEntry
                                    Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                                        'assign to MOC cell at same location, Value = 2
                                        If toSheet.Cell(I, RNG.StartAddress.Column) IsNot Nothing Then
                                            toSheet.Cell(I, RNG.StartAddress.Column).wasDeleted = 2
                                        End If
                                    Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                                        'mark toSheet at this row = 1 / deleteUp
                                        If toSheet.Cell(I, RNG.StartAddress.Column) IsNot Nothing Then
                                            toSheet.Cell(I, RNG.StartAddress.Column).wasDeleted = 1
                                        End If
                                    Case XLChangeLogItem.LogEntryType.InsertRangeDown
                                        If Me.Cell(I, RNG.StartAddress.Column) IsNot Nothing Then
                                            Me.Cell(I, RNG.StartAddress.Column).wasInserted = 1 'down
                                        End If
                                    Case XLChangeLogItem.LogEntryType.InsertRangeRight
                                        If Me.Cell(I, RNG.StartAddress.Column) IsNot Nothing Then
                                            Me.Cell(I, RNG.StartAddress.Column).wasInserted = 2 'across
                                        End If
                                End Select
                            Next
                        ElseIf RNG.isCell Then
                            Select Case Li.LogEntry
                                Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                                    'assign to MOC cell at same location, Value = 2
                                    If toSheet.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column) IsNot Nothing Then
                                        toSheet.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column).wasDeleted = 2
                                    End If
                                Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                                    'mark toSheet at this row = 1 / deleteUp
                                    If toSheet.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column) IsNot Nothing Then
                                        toSheet.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column).wasDeleted = 1
                                    End If
                                Case XLChangeLogItem.LogEntryType.InsertRangeDown
                                    If Me.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column) IsNot Nothing Then
                                        Me.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column).wasInserted = 1
                                    End If
                                Case XLChangeLogItem.LogEntryType.InsertRangeRight
                                    If Me.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column) IsNot Nothing Then
                                        Me.Cell(RNG.StartAddress.Row, RNG.StartAddress.Column).wasInserted = 2
                                    End If
                            End Select
                        Else
                            ' For a rectangle every cell from the start to the end address is
                            ' marked, with the same flag values as the other shapes.
                            For J As Integer = RNG.StartAddress.Column To RNG.EndAddress.Column
                                For I As Integer = RNG.StartAddress.Row To RNG.EndAddress.Row
                                    Select Case Li.LogEntry
                                        Case XLChangeLogItem.LogEntryType.DeleteRangeLeft
                                            'assign to MOC cell at same location, Value = 2
                                            If toSheet.Cell(I, J) IsNot Nothing Then
                                                toSheet.Cell(I, J).wasDeleted = 2
                                            End If
                                        Case XLChangeLogItem.LogEntryType.DeleteRangeUp
                                            'mark toSheet at this row = 1 / deleteUp
                                            If toSheet.Cell(I, J) IsNot Nothing Then
                                                toSheet.Cell(I, J).wasDeleted = 1
                                            End If
                                        Case XLChangeLogItem.LogEntryType.InsertRangeDown
                                            If Me.Cell(I, J) IsNot Nothing Then
                                                Me.Cell(I, J).wasInserted = 1 'down
                                            End If
                                        Case XLChangeLogItem.LogEntryType.InsertRangeRight
                                            If Me.Cell(I, J) IsNot Nothing Then
                                                Me.Cell(I, J).wasInserted = 2 'across
                                            End If
                                    End Select
                                Next
                            Next
                        End If

                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets only isSimilar and leaves the insert, delete and old-formula marks in place.
    ''' </summary>
    Public Sub ClearClickAuditSettings()
        For Each C As XLCell In lclCells
            C.isSimilar = False
        Next

    End Sub

    ''' <summary>
    ''' Resets every audit mark on the stored cells. DeletedCells gets a new list, so callers
    ''' holding the old list keep its contents.
    ''' </summary>
    Public Sub ClearAllAuditSettings()
        For Each C As XLCell In lclCells
            C.isSimilar = False
            C.wasInserted = 0
            C.wasDeleted = 0
            C.OldFormula = ""
        Next
        lclDeletedCells = New ArrayList
    End Sub

    Public ReadOnly Property DeletedCells As ArrayList
        Get
            Return lclDeletedCells
        End Get
    End Property

    ''' <summary>
    ''' Sheet-level flag held apart from the per-cell wasInserted marks. Nothing in this class sets
    ''' it.
    ''' </summary>
    Public Property wasInserted As Boolean
        Get
            Return lclwasInserted
        End Get
        Set(ByVal value As Boolean)
            lclwasInserted = value
        End Set
    End Property

End Class
