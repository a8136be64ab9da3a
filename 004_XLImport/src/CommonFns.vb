''' <summary>
''' Shared helpers for spreadsheet references: converting between column letters and numbers,
''' keeping ArrayLists free of duplicates, spotting Excel error texts, and reshaping lists of cells
''' and references. UnCollapsePrecedents expands multi-cell XLCellRef ranges into one reference per
''' cell. CollapseDependents goes the other way: it grows rectangles of adjacent XLCell items
''' through CalculateRange, which finds the row extent with CalculateRowLimit and then the column
''' extent with CalculateColumnLimit, all resting on the ListContainsCell overloads. SortArray
''' orders mixed cells and references through SortBefore and SwitchItems. The class holds no state
''' and every member is Shared.
''' </summary>
Public Class CommonFns
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''This homegrown function changes the letters that represent    ''''
    '' column names into a number value that is used a lot          ''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function sharedCvtColtoNum(ByVal Col As String) As Integer
        ' Reads the letters as base 26 with A=1 to Z=26, case ignored; e.g. "AB" gives 1*26+2 = 28
        ' and "AAA" gives 676+26+1 = 703. A string of any length other than one to three matches
        ' no case, so the function returns its default of 0.
        Select Case Col.Length
            Case 1
                sharedCvtColtoNum = Asc(Col.ToUpper.Chars(0)) - 64
            Case 2
                sharedCvtColtoNum = (Asc(Col.ToUpper.Chars(0)) - 64) * 26 + (Asc(Col.ToUpper.Chars(1)) - 64)
            Case 3
                sharedCvtColtoNum = (Asc(Col.ToUpper.Chars(0)) - 64) * 26 * 26 + (Asc(Col.ToUpper.Chars(1)) - 64) * 26 + (Asc(Col.ToUpper.Chars(2)) - 64)
        End Select
    End Function
    Public Shared Function sharedCvtNumtoCol(ByVal R As Integer) As String
        Dim DoubleMultipliers As Integer = 0
        Dim SingleMult As Integer = 0
        Dim SingleVal As Integer = 0

        ' Inverse of sharedCvtColtoNum. Numbers above 702 (ZZ) take three letters: the offset from
        ' 703 (AAA) is split into 676s, 26s and units, each plus one; e.g. 729 has offset 26,
        ' giving 1, 2, 1 and "ABA".
        If R > 702 Then
            DoubleMultipliers = Int((R - 703) / 676) + 1
            SingleMult = Int(((R - 703) Mod 676) / 26) + 1
            SingleVal = ((R - 703) Mod 26) + 1
            Return Chr(DoubleMultipliers + 64) & Chr(SingleMult + 64) & Chr(SingleVal + 64)
        ElseIf R > 26 Then
            ' DoubleMultipliers is still 0 here, so the 702 terms drop out; subtracting 1 before
            ' dividing keeps multiples of 26 on Z, e.g. 52 gives SingleMult Int(51/26)=1 and
            ' SingleVal 26, so "AZ", and 702 gives "ZZ".
            SingleMult = Int((R - DoubleMultipliers * 702 - 1) / 26)
            SingleVal = (R - DoubleMultipliers * 702) - SingleMult * 26
            Return Chr(SingleMult + 64) & Chr(SingleVal + 64)
        Else
            ' Values 1 to 26 map directly to A to Z.
            SingleVal = (R - DoubleMultipliers * 702) - SingleMult * 26
            Return Chr(SingleVal + 64)
        End If
    End Function

    ''' <summary>
    ''' Flattens Obj into toArray: a nested ArrayList is walked recursively, and each other item is
    ''' appended only if toArray holds no equal item. toArray itself is changed and returned; an
    ''' empty list leaves it untouched.
    ''' </summary>
    Public Shared Function AppendUnique(ByVal Obj As Object, ByVal toArray As ArrayList) As ArrayList
        If TypeOf Obj Is ArrayList Then
            Dim A As ArrayList = Obj
            Dim B As ArrayList = toArray
            If A.Count > 0 Then
                For i = 0 To A.Count - 1
                    B = AppendUnique(A(i), B)
                Next
            End If
            Return B
        Else
            If ArrayContains(Obj, toArray) Then Return toArray Else toArray.Add(Obj) : Return toArray
        End If
    End Function


    ''' <summary>
    ''' Builds a new list keeping the first occurrence of each item in its original order; Nothing
    ''' or an empty list gives an empty result.
    ''' </summary>
    Public Shared Function UniqueOnly(ByVal A As ArrayList) As ArrayList
        UniqueOnly = New ArrayList
        If A IsNot Nothing AndAlso A.Count > 0 Then
            For i = 0 To A.Count - 1
                If UniqueOnly.Contains(A(i)) = False Then UniqueOnly.Add(A(i))
            Next
        End If
    End Function


    Public Shared Function ArrayContains(ByVal O As Object, ByVal A As ArrayList) As Boolean
        Return A.Contains(O)
    End Function

    Public Shared Function isXLError(ByVal Obj As Object) As Boolean
        If Obj Is Nothing Then Return False
        'figure out first if the string contains an error value as posted by excel
        Dim str As String = Obj.ToString.Replace(" ", "")
        Select Case str
            Case "#DIV/0!", "#REF!", "#VALUE!", "#NAME?", "#NUM!", "#N/A", "#NULL!"
                Return True
        End Select
        Select Case str
            Case "DIV/0!", "REF!", "VALUE!", "NAME?", "NUM!", "N/A", "NULL!"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Sorts A in place: for each position PostNo, every later item that SortBefore puts ahead of
    ''' the one at PostNo is swapped into it, so after the inner loop PostNo holds the smallest
    ''' remaining item.
    ''' </summary>
    Private Shared Sub SortArray(ByRef A As ArrayList)
        Dim PostNo As Integer = 0
        Dim SortNo As Integer = 1
        Do While PostNo < A.Count - 1
            Do While SortNo < A.Count
                If SortNo <> PostNo Then
                    If SortBefore(A(SortNo), A(PostNo)) Then
                        SwitchItems(PostNo, SortNo, A)
                    End If
                End If
                SortNo = SortNo + 1
            Loop
            ' The next position is compared only with the items after it.
            SortNo = PostNo + 2
            PostNo = PostNo + 1
        Loop
    End Sub

    ''' <summary>
    ''' True only when Obj1 must come strictly before Obj2: cells and references compare by sheet
    ''' name, then column, then row, using a reference's start address and toCellRef for mixed
    ''' pairs; equal positions give False. Two XLRangeName items compare by name; any other pairing
    ''' returns the default False.
    ''' </summary>
    Private Shared Function SortBefore(ByVal Obj1 As Object, ByVal Obj2 As Object) As Boolean
        If TypeOf Obj1 Is XLCellRef Then
            If TypeOf Obj2 Is XLCellRef Then
                Dim C1 As XLCellRef = Obj1
                Dim C2 As XLCellRef = Obj2
                If C1.Sheet <> C2.Sheet Then Return C1.Sheet < C2.Sheet
                If C1.StartAddress.Column <> C2.StartAddress.Column Then Return C1.StartAddress.Column < C2.StartAddress.Column
                If C1.StartAddress.Row < C2.StartAddress.Row Then Return True
            ElseIf TypeOf Obj2 Is XLCell Then
                Dim C1 As XLCellRef = Obj1
                Dim C2 As XLCellRef = Obj2.tocellref
                If C1.Sheet <> C2.Sheet Then Return C1.Sheet < C2.Sheet
                If C1.StartAddress.Column <> C2.StartAddress.Column Then Return C1.StartAddress.Column < C2.StartAddress.Column
                If C1.StartAddress.Row < C2.StartAddress.Row Then Return True
            End If
            Return False
        ElseIf TypeOf Obj1 Is XLCell Then
            If TypeOf Obj2 Is XLCellRef Then
                Dim C1 As XLCellRef = Obj1.toCellRef
                Dim C2 As XLCellRef = Obj2
                If C1.Sheet <> C2.Sheet Then Return C1.Sheet < C2.Sheet
                If C1.StartAddress.Column <> C2.StartAddress.Column Then Return C1.StartAddress.Column < C2.StartAddress.Column
                If C1.StartAddress.Row < C2.StartAddress.Row Then Return True
            ElseIf TypeOf Obj2 Is XLCell Then
                Dim C1 As XLCell = Obj1
                Dim C2 As XLCell = Obj2
                If C1.ParentSheet.SheetName <> C2.ParentSheet.SheetName Then Return C1.ParentSheet.SheetName < C2.ParentSheet.SheetName
                If C1.Address.Column <> C2.Address.Column Then Return C1.Address.Column < C2.Address.Column
                If C1.Address.Row < C2.Address.Row Then Return True
            End If
            Return False
        ElseIf TypeOf Obj1 Is XLRangeName Then
            If TypeOf Obj2 Is XLRangeName Then
                Dim R1 As XLRangeName = Obj1
                Dim R2 As XLRangeName = Obj2
                Return R1.RangeName < R2.RangeName
            End If
        End If
    End Function
    Private Shared Sub SwitchItems(ByVal Item1 As Integer, ByVal Item2 As Integer, ByRef A As ArrayList)
        Dim TempObj As Object = A(Item1)
        A(Item1) = A(Item2)
        A(Item2) = TempObj
    End Sub

    ''' <summary>
    ''' Expands each multi-cell XLCellRef into one XLCellRef per cell via toCell, skipping Nothing
    ''' entries; single-cell references and range names pass through, XLCell items become
    ''' references, and items of other types are dropped.
    ''' </summary>
    Public Shared Function UnCollapsePrecedents(ByVal Src As ArrayList) As ArrayList
        UnCollapsePrecedents = New ArrayList
        For CtR = 0 To Src.Count - 1
            If TypeOf Src(CtR) Is XLCellRef Then
                Dim OCR As XLCellRef = Src(CtR)
                If OCR.isCell Then
                    UnCollapsePrecedents.Add(OCR)
                Else
                    Dim Cells As ArrayList = OCR.toCell
                    If Cells Is Nothing Then
                        ' A reference to another file gives no cells and passes as it is.
                        UnCollapsePrecedents.Add(OCR)
                    Else
                        For Ctr2 = 0 To Cells.Count - 1
                            If Cells(Ctr2) IsNot Nothing Then UnCollapsePrecedents.Add(Cells(Ctr2).tocellref)
                        Next
                    End If
                End If
            ElseIf TypeOf Src(CtR) Is XLRangeName Then
                UnCollapsePrecedents.Add(Src(CtR))
            ElseIf TypeOf Src(CtR) Is XLCell Then
                UnCollapsePrecedents.Add(Src(CtR).tocellref)
            End If
        Next
    End Function
    ''' <summary>
    ''' Works on a shallow clone so Src keeps its items. Each pass takes the first remaining item;
    ''' every item must be an XLCell, XLRangeName or XLCellRef, since only those branches shrink
    ''' Depends and let the loop end.
    ''' </summary>
    Public Shared Function CollapseDependents(ByVal Src As ArrayList) As ArrayList
        Dim Depends As ArrayList = Src.Clone
        Dim DependentNew As New ArrayList()
        Do While Depends.Count <> 0
            'work through the depedents adding blocks where these are part of the same cell ranges
            Dim Depend As Object = Depends(0)
            If TypeOf Depend Is XLCell Then
                Dim Cell As XLCell = Depend
                ' A cell already covered by an earlier block is dropped; otherwise a block is
                ' grown from it and everything inside that block, the seed cell included, leaves
                ' Depends.
                If ListContainsCell(Cell, DependentNew) = False Then
                    Dim NewRange As XLCellRef = CalculateRange(Cell, Depends)
                    Depends = RemoveRangefromArray(NewRange, Depends)
                    DependentNew.Add(NewRange)
                Else
                    Depends.Remove(Depend)
                End If
            ElseIf TypeOf Depend Is XLRangeName Then
                Depends.Remove(Depend)
                DependentNew.Add(Depend)
            ElseIf TypeOf (Depend) Is XLCellRef Then
                Depends.Remove(Depend)
                DependentNew.Add(Depend)
            End If
        Loop
        Return DependentNew
    End Function
    ''' <summary>
    ''' Returns a new list without the cells and references lying inside Rng; items of other types
    ''' are kept.
    ''' </summary>
    Private Shared Function RemoveRangefromArray(ByVal Rng As XLCellRef, ByVal A As ArrayList) As ArrayList
        RemoveRangefromArray = New ArrayList
        For i = 0 To A.Count - 1
            If TypeOf A(i) Is XLCellRef Then
                Dim CellRng As XLCellRef = A(i)
                If Rng.ContainsCell(CellRng) = False Then RemoveRangefromArray.Add(CellRng)
            ElseIf TypeOf A(i) Is XLCell Then
                Dim Cell As XLCell = A(i)
                If Rng.ContainsCell(Cell.toCellRef) = False Then RemoveRangefromArray.Add(Cell)
            Else
                RemoveRangefromArray.Add(A(i))
            End If
        Next
    End Function
    ''' <summary>
    ''' Grows the largest rectangle around C whose cells all appear in A: rows first, then columns.
    ''' E.g. with B2, B3, C2, C3 and C = B2, rows give 2 to 3 and columns 2 to 3, so B2:C3; a lone
    ''' cell gives a single-cell reference. Either way Parent is set to C.
    ''' </summary>
    Private Shared Function CalculateRange(ByVal C As XLCell, ByVal A As ArrayList) As XLCellRef
        'first calculate the top of the range
        Dim Sheet As XLSheet = C.ParentSheet
        Dim LeftCol As Integer
        Dim RightCol As Integer
        Dim TopRow As Integer = CalculateRowLimit(C.toCellRef, A, -1)
        Dim BotRow As Integer = CalculateRowLimit(C.toCellRef, A, 1)
        LeftCol = CalculateColumnLimit(C.toCellRef, A, -1, BotRow, TopRow)
        RightCol = CalculateColumnLimit(C.toCellRef, A, 1, BotRow, TopRow)
        If TopRow = BotRow And LeftCol = RightCol Then
            'this is a cell so it is as easy as pie
            CalculateRange = New XLCellRef(Sheet.SheetName, New XLAddress(TopRow, False, LeftCol, False))
            CalculateRange.Parent = C
        Else
            'this is the complex one
            CalculateRange = New XLCellRef(Sheet.SheetName, New XLAddress(TopRow, False, LeftCol, False), New XLAddress(BotRow, False, RightCol, False))
            CalculateRange.Parent = C
        End If

    End Function

    ''' <summary>
    ''' Steps from C by Direction (-1 up, 1 down) until it leaves A, then backs off one; e.g. from
    ''' row 5 with rows 5 to 7 in A and Direction 1 it fails at 8 and returns 7. If C is not in A,
    ''' the result is one step outside C.
    ''' </summary>
    Private Shared Function CalculateRowLimit(ByVal C As XLCellRef, ByVal A As ArrayList, ByVal Direction As Integer) As Integer
        'given the direction it will work the range up or down ward for as long as the range extends
        Dim TestCell As XLCellRef = C.Clone
        Do While ListContainsCell(TestCell, A)
            TestCell.StartAddress.Row = TestCell.StartAddress.Row + Direction
        Loop
        'adjust for the previous cell
        CalculateRowLimit = TestCell.StartAddress.Row - Direction
    End Function

    Private Shared Function CalculateColumnLimit(ByVal C As XLCellRef, ByVal A As ArrayList, ByVal Direction As Integer, ByVal BottomRow As Integer, ByVal TopRow As Integer) As Integer
        'given the direction it will work the range left or right for as long as the range extends, important thing is that the row height is the same otherwise it might not work properly
        Dim TestCell As XLCellRef = C.Clone
        ' A column joins only if it holds the test cell and its own vertical run, measured from
        ' the seed row, matches TopRow and BottomRow exactly, so ragged neighbours stop the
        ' widening and the block stays rectangular.
        Do While ListContainsCell(TestCell, A) AndAlso (CalculateRowLimit(TestCell, A, -1) = TopRow And CalculateRowLimit(TestCell, A, 1) = BottomRow)
            TestCell.StartAddress.Column = TestCell.StartAddress.Column + Direction
        Loop
        'adjust for the previous cell
        CalculateColumnLimit = TestCell.StartAddress.Column - Direction
    End Function

    ''' <summary>
    ''' An XLCellRef item matches when it covers C; an XLCell item matches when C's reference covers
    ''' it.
    ''' </summary>
    Private Shared Function ListContainsCell(ByVal C As XLCell, ByVal A As ArrayList) As Boolean
        Dim C2 As XLCellRef = C.toCellRef
        For i = 0 To A.Count - 1
            Dim O = A(i)
            If TypeOf O Is XLCell Then
                Dim C3 As XLCellRef = O.tocellref
                If C2.ContainsCell(C3) Then Return True
            ElseIf TypeOf O Is XLCellRef Then
                Dim C3 As XLCellRef = O
                If C3.ContainsCell(C.toCellRef) Then Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' An XLCellRef item matches when it covers C, and an XLCell item when C covers it, so a
    ''' multi-cell C matches any listed cell inside it.
    ''' </summary>
    Private Shared Function ListContainsCell(ByVal C As XLCellRef, ByVal A As ArrayList) As Boolean
        For i = 0 To A.Count - 1
            Dim O = A(i)
            If TypeOf O Is XLCell Then
                Dim C2 As XLCell = O
                If C.ContainsCell(C2.toCellRef) Then Return True
            ElseIf TypeOf O Is XLCellRef Then
                Dim C3 As XLCellRef = O
                If C3.ContainsCell(C) Then Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' A single-cell reference or XLCell must sit exactly at Sheet, R and C, while a range matches
    ''' when it covers that address.
    ''' </summary>
    Private Shared Function ListContainsCell(ByVal Sheet As String, ByVal R As Integer, ByVal C As Integer, ByVal A As ArrayList) As Boolean
        For i = 0 To A.Count - 1
            If TypeOf A(i) Is XLCellRef Then
                Dim C2 As XLCellRef = A(i)
                If C2.isCell Then
                    If C2.Sheet = Sheet And C2.StartAddress.Row = R And C2.StartAddress.Column = C Then Return True
                Else
                    If C2.ContainsCell(New XLCellRef(Sheet, New XLAddress(R, False, C, False))) Then Return True
                End If
            ElseIf TypeOf A(i) Is XLCell Then
                Dim C2 As XLCell = A(i)
                If C2.ParentSheet.SheetName = Sheet And C2.Address.Row = R And C2.Address.Column = C Then Return True
            End If
        Next
        Return False
    End Function
End Class
