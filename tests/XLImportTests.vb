Imports XLImport
Imports Xunit

Public Class XLImportTests
    ''' <summary>
    ''' Loads a test file from the Data folder next to the test binary and logs errors to a file in
    ''' the temp folder; when RealName is not given, the .xml path with ".xml" replaced by ".xlsx"
    ''' is passed as the second argument.
    ''' </summary>
    Friend Shared Function LoadData(ByVal Name As String, Optional ByVal RealName As String = Nothing) As XLFile
        Dim F As New XLFile With {.ErrorFile = IO.Path.Combine(IO.Path.GetTempPath, "SSATestErrors.log")}
        Dim P As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", Name)
        F.Load(P, If(RealName, P.Replace(".xml", ".xlsx")))
        Return F
    End Function

    Private Function Refs(ByVal A As ArrayList) As String()
        ' Turns each XLCell or XLCellRef in the list into its A1 address string, so assertions
        ' compare plain text; any other item type fails the cast.
        Return A.ToArray.Select(Function(O) If(TypeOf O Is XLCell, CType(O, XLCell).toCellRef.AddressStringA1, CType(O, XLCellRef).AddressStringA1)).ToArray
    End Function

    <Fact>
    Public Sub LoadsSheetsFormulasNamesAndChangeLog()
        Dim F As XLFile = LoadData("Budget.xml")
        Assert.False(F.hadErrors)
        ' The SSALog sheet is read as the change log, not as a sheet.
        Assert.Equal({"Sheet1", "Data", "Notes"}, Enumerable.Range(0, F.SheetCount).Select(Function(I) F.Sheet(I).SheetName).ToArray)
        ' The change log holds one entry, of type InsertRangeDown; the creating user and the last
        ' changing user are read from the file.
        Assert.Equal(1, F.ChangeLog.Items.Count)
        Assert.Equal(XLChangeLogItem.LogEntryType.InsertRangeDown, F.ChangeLog(0).LogEntry)
        Assert.Equal("Ann", F.CreateUser)
        Assert.Equal("Bob", F.LastChangeUser)
        Dim S As XLSheet = F("Sheet1")
        ' Cells are indexed as (row, column), so S(3, 1) is A3; its formula prints in the
        ' bracketed Expression form.
        Assert.Equal("(SUM(A1:A2) * 2)", S(3, 1).DisplayFormula)
        Assert.Equal("(A1 + Data!A1)", S(3, 2).DisplayFormula)
        ' A reference to another sheet keeps its sheet name, "Sheet1!A3".
        Assert.Equal("(Sheet1!A3 + 1)", F("Data")(2, 1).DisplayFormula)
        Assert.Equal("Label", S(1, 2).Data)
        ' RangeNames holds the names in the order Rate, Total.
        Assert.Equal({"Rate", "Total"}, F.RangeNames.ToArray.Select(Function(N) CType(N, XLRangeName).RangeName).ToArray)
    End Sub

    <Fact>
    Public Sub ReadsEveryCellAndFormulaFormOfACompactFile()
        Dim F As XLFile = LoadData("Forms.xml")
        Assert.False(F.hadErrors)
        Dim S As XLSheet = F(0)
        ' Non-ASCII text survives loading unchanged.
        Assert.Equal("Straße Ärger Ωmega", S(1, 1).Data)
        ' The cell after an empty self-closing one keeps its formula, and a - b + a its value.
        Assert.Equal("((A2 - B2) + A2)", S(1, 3).DisplayFormula)
        Assert.Equal("(if (A2 > 1) then <> else 5)", S(1, 4).DisplayFormula)
        Assert.Equal("TODAY()", S(1, 5).DisplayFormula)
        ' A cell holding an error sets hasError.
        Assert.True(S(1, 6).hasError)
        Assert.Equal({"Book.xlsx"}, F.ExternalFileNames.ToArray)
        Dim FT As New FormulaTranslator
        ' Translating "=R1C1+R1C2" leaves exactly one result on ResultsStack.
        FT.TranslateExpression("=R1C1+R1C2")
        Assert.Single(FT.ResultsStack)
        Dim TA As New TokenArray
        TA.Add(New Token("a"))
        ' A TokenArray equals its clone through iToken.Equals.
        Assert.True(CType(TA, iToken).Equals(TA.Clone))
    End Sub

    <Fact>
    Public Sub LoadsXmlFilesWhateverTheCaseOfTheirName()
        ' Copies Forms.xml to an upper-case ".XML" name in the temp folder, overwriting any
        ' earlier copy.
        Dim Upper As String = IO.Path.Combine(IO.Path.GetTempPath, "SSAForms.XML")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Forms.xml"), Upper, True)
        Dim F As New XLFile With {.ErrorFile = IO.Path.Combine(IO.Path.GetTempPath, "SSATestErrors.log")}
        Dim Other As New XLFile With {.ErrorFile = F.ErrorFile}
        ' Any other file is logged, shown line by line, and leaves no sheets.
        Dim Shown As New List(Of String)
        ' The handler splits the ErrorText control's text into lines, dropping empty ones, and
        ' closes the dialog so the load can go on.
        Using W As New DialogWatcher(Sub(D)
                                         Shown.AddRange(D.Controls.Find("ErrorText", True)(0).Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries))
                                         D.Close()
                                     End Sub)
            F.Load(Upper, Upper)
            Other.Load("Budget.txt", "Budget.txt")
        End Using
        ' The upper-case file loads one sheet, while the .txt file loads none.
        Assert.Equal(1, F.SheetCount)
        Assert.Equal(0, Other.SheetCount)
        ' Shown holds exactly these three lines from the error text.
        Assert.Equal({"Location: XLFile.Load", "Action: Invalid File Type", "File: "}, Shown)
    End Sub

    <Fact>
    Public Sub AuditsPrecedentsDependentsReferencesAndErrors()
        Dim F As XLFile = LoadData("Budget.xml")
        Dim S As XLSheet = F("Sheet1")
        ' Precedents keep a range as one item, "A1:A2", and UnCollapsePrecedents expands it into
        ' A1 and A2.
        Assert.Equal({"A1:A2"}, Refs(S(3, 1).Precedents))
        Assert.Equal({"A1", "A2"}, Refs(CommonFns.UnCollapsePrecedents(S(3, 1).Precedents)))
        ' A range from an absolute start to a relative end, as $A$1:A2, holds the cells between.
        Assert.Equal({"A1", "A2"}, Refs(CommonFns.UnCollapsePrecedents(LoadData("Forms.xml")(0)(2, 3).Precedents)))
        ' A1 is used by C1, A3 and B3.
        Assert.Equal({"C1", "A3", "B3"}, Refs(S(1, 1).Dependents))
        ' B3's reference to Data!A1 counts as a sheet reference but not as a file reference, while
        ' D3 points to another file, Other.xlsx.
        Assert.True(S(3, 2).hasExternalSheetRef)
        Assert.False(S(3, 2).hasExternalFileRef)
        Assert.True(S(3, 4).hasExternalFileRef)
        Assert.Equal({"Other.xlsx"}, F.ExternalFileNames.ToArray)
        Assert.True(S(3, 5).hasError)
        ' The one error cell gives exactly one entry in Errors.
        Assert.Equal(1, F.Errors.Count)
        Assert.True(S(1, 1).hasConstant)
        Assert.False(S(1, 2).hasConstant)
        ' C1 and C2 hold the same formula shape relative to their cells.
        Assert.Equal({"C1", "C2"}, Refs(S.MatchingFormulas(S(1, 3))))
        ' Only C3 uses the name Rate.
        Assert.Equal({"C3"}, Refs(F.FindReferencestoRangeName("Rate")))
    End Sub

    <Fact>
    Public Sub ANameReferenceClonesWithItsName()
        Dim F As XLFile = LoadData("Budget.xml")
        ' The first parameter of C3's formula refers to a cell by name; a clone of it and a new
        ' reference built from the name both keep RangeName.
        Dim RateRef As XLCellRef = CType(F("Sheet1")(3, 3).FormulaObject, GalteNor.RulesBase.Expression).Parameters(0)
        Assert.Equal("Rate", RateRef.Clone.RangeName)
        Assert.Equal("Rate", New XLCellRef("Rate").RangeName)
    End Sub

    <Fact>
    Public Sub ANameMatchesOnlyACellWithItsFormula()
        Dim F As XLFile = LoadData("Budget.xml")
        Dim Rate As XLRangeName = F.RangeName("Rate")
        ' Rate's formula matches only the cell at row 1, column 2 of Notes, not C3, which uses the
        ' name, and not A1.
        Assert.True(Rate.FormulaMatch(F("Notes")(1, 2)))
        Assert.False(Rate.FormulaMatch(F("Sheet1")(3, 3)))
        Assert.False(Rate.FormulaMatch(F("Sheet1")(1, 1)))
    End Sub

    <Fact>
    Public Sub GroupsNeighbouringDependentsIntoRanges()
        Dim F As XLFile = LoadData("Budget.xml")
        Dim S As XLSheet = F("Sheet1")
        ' The cells group into C1:C2 down a column, A3:B3 across a row and B5 on its own, each
        ' with the sheet name.
        Dim Cells As New ArrayList From {S(1, 3), S(2, 3), S(3, 1), S(3, 2), S(5, 2)}
        Assert.Equal({"Sheet1!C1:C2", "Sheet1!A3:B3", "Sheet1!B5"}, Refs(CommonFns.CollapseDependents(Cells)))
    End Sub

    <Fact>
    Public Sub ComparesWithTheChangeLogOffsets()
        Dim Newer As XLFile = LoadData("Budget.xml"), Older As XLFile = LoadData("Budget_old.xml")
        ' Older gets the earlier last write date, so it is treated as the older file.
        Older.LastWriteDate = #1/1/2026#
        Newer.LastWriteDate = #2/1/2026#
        Newer.Compareto(Older, True)
        Dim S As XLSheet = Newer("Sheet1")
        Assert.True(S(2, 3).ConstantChanged)
        ' OldFormula keeps the formula from the older file.
        Assert.Equal("(A2 * 2)", S(2, 3).OldFormula)
        ' Row 4 was inserted, so it is marked and row 5 is compared with the old row 4.
        Assert.Equal(1, S(4, 1).wasInserted)
        Assert.Equal(0, S(5, 1).wasInserted)
        Assert.True(S(5, 1).ConstantChanged)
        Assert.False(S(5, 2).FormulaChanged Or S(5, 2).ConstantChanged)
        Assert.False(S(3, 1).FormulaChanged Or S(3, 1).ConstantChanged)
        ' Notes exists only in the newer file and is marked as inserted, while Archive exists only
        ' in the older one and is listed as deleted.
        Assert.True(Newer("Notes").wasInserted)
        Assert.Equal({"Archive"}, Newer.DeletedSheets.ToArray.Select(Function(D) CType(D, XLSheet).SheetName).ToArray)
    End Sub

    <Fact>
    Public Sub AnInsertedWholeRowIsMarkedToItsLastColumn()
        Dim Newer As XLFile = LoadData("Budget.xml"), Older As XLFile = LoadData("Budget_old.xml")
        Older.LastWriteDate = #1/1/2026#
        Newer.LastWriteDate = #2/1/2026#
        ' The log is replaced by a single entry that inserts the whole of row 3, "$3:$3".
        Newer.ChangeLog.Items.Clear()
        Newer.ChangeLog.Add(New XLChangeLogItem(#1/10/2026#, XLChangeLogItem.LogEntryType.InsertRangeDown, "Sheet1!$3:$3", "Bob"))
        Newer.Compareto(Older, True)
        ' Both A3 and E3 are marked with 1, so the insert covers more than the first cell of the
        ' row.
        Assert.Equal({1, 1}, {Newer("Sheet1")(3, 1).wasInserted, Newer("Sheet1")(3, 5).wasInserted})
    End Sub
End Class
