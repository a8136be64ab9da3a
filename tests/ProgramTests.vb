Imports System.IO
Imports ClosedXML.Excel
Imports Spreadsheet_Auditor_Application
Imports XLImport
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main form as the program starts it, with file drops and keys passed in as a user's would
''' be. The registration file of the machine is kept and put back after each test.
''' </summary>
Public Class TestForm
    Inherits SpreadsheetAuditorApp
    Public Sub Drop(ParamArray Files() As String)
        OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, Files), 0, 0, 0, DragDropEffects.All, DragDropEffects.All))
    End Sub
End Class

Public Class TestGrid
    Inherits SSAFile
    Public Sub ClickAt(ByVal X As Integer, ByVal Y As Integer)
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
    End Sub
    Public Sub Key(ByVal K As Keys)
        ProcessCmdKey(New Message, K)
    End Sub
End Class

Public Class ProgramTests
    Implements IDisposable
    Private ReadOnly DataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelreRen")
    Private ReadOnly RegFile As String = Path.Combine(DataPath, "ssard2.gba")
    Private ReadOnly Saved As Byte() = If(File.Exists(RegFile), File.ReadAllBytes(RegFile), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        If Saved Is Nothing Then File.Delete(RegFile) Else File.WriteAllBytes(RegFile, Saved)
    End Sub

    ''' <summary>
    ''' Starts the form with the registration file's install date set Days back: the date is the
    ''' third of its strings, kept as plain text.
    ''' </summary>
    Private Function StartForm(ByVal DaysBack As Integer) As TestForm
        If File.Exists(RegFile) Then File.Delete(RegFile)
        Using First As New TestForm
            First.Show()
        End Using
        Dim Strings As New List(Of String)
        Using R As New BinaryReader(File.OpenRead(RegFile))
            While R.BaseStream.Position < R.BaseStream.Length
                Strings.Add(R.ReadString)
            End While
        End Using
        Strings(2) = Format(Today.AddDays(-DaysBack), "Short Date")
        Using W As New BinaryWriter(File.Create(RegFile))
            Strings.ForEach(AddressOf W.Write)
        End Using
        Dim F As New TestForm
        F.Show()
        Return F
    End Function

    Private Function MakeBook(ByVal Name As String, ByVal B2 As Double) As String
        Dim P As String = Path.Combine(Path.GetTempPath, Name)
        Using WB As New XLWorkbook
            Dim WS As IXLWorksheet = WB.AddWorksheet("Sheet1")
            WS.Cell("A1").Value = 1
            WS.Cell("B2").Value = B2
            WS.Cell("C3").FormulaA1 = "A1+B2"
            WB.AddWorksheet("Other").Cell("A1").FormulaA1 = "Sheet1!C3*2"
            WB.SaveAs(P)
        End Using
        Return P
    End Function

    <Fact>
    Public Sub StartsInTheTrialAndOpensAndComparesDroppedWorkbooks()
        Using F As TestForm = StartForm(0)
            Assert.Equal("10 days left in Trial Period.", F.RegLabel.Text)
            Assert.True(F.TSOpen.Enabled)
            Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spreadsheet Auditor Help - Stand-alone Version.pdf")))
            Dim Older As String = MakeBook("SSAOlder.xlsx", 2), Newer As String = MakeBook("SSANewer.xlsx", 5)
            F.Drop(Older)
            Assert.Equal("Auditing SSAOlder.xlsx", F.Text)
            Assert.Equal({"Sheet1", "Other"}, F.lclGRID.SheetPicker.Items.Cast(Of String).ToArray)
            Assert.Equal("(A1 + B2)", F.lclGRID.File("Sheet1")(3, 3).DisplayFormula)
            F.Drop(Newer, Older)
            Assert.Equal("Comparing SSANewer.xlsx to SSAOlder.xlsx", F.Text)
            Assert.True(F.lclGRID.File("Sheet1")(2, 2).ConstantChanged)
            Assert.False(F.lclGRID.File("Sheet1")(3, 3).FormulaChanged)
        End Using
    End Sub

    <Fact>
    Public Sub AnExpiredTrialDisablesTheFileButtons()
        Using F As TestForm = StartForm(11)
            Assert.Equal("Trial Period has expired.", F.RegLabel.Text)
            Assert.True(F.Panel1.Visible)
            Assert.False(F.TSOpen.Enabled Or F.TSCompare.Enabled Or F.TSOptions.Enabled Or F.TSRefresh.Enabled)
        End Using
        ' The last day of the trial still counts.
        Using F As TestForm = StartForm(10)
            Assert.Equal("0 days left in Trial Period.", F.RegLabel.Text)
            Assert.True(F.TSOpen.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PreferencesRoundTripThroughTheOptionsDialog()
        Dim P As New QuateVan
        Using D As New OptionsDlg
            D.Preferences = P
            D.InputPrecLevels.Value = 5
            D.InputDepGrp.Checked = True
            Assert.Same(P, D.Preferences)
        End Using
        Dim FileName As String = Path.GetTempFileName
        P.WindowLeft = 42
        P.Save(FileName)
        Dim Back As New QuateVan
        Back.Load(FileName)
        Assert.Equal({5, 42}, {Back.PrecedentsLevel, Back.WindowLeft})
        Assert.True(Back.GroupDependents)
        ' A file that is not a preferences file leaves the defaults.
        File.WriteAllText(FileName, "not preferences")
        Dim Defaults As New QuateVan
        Defaults.Load(FileName)
        Assert.Equal(3, Defaults.PrecedentsLevel)
    End Sub

    <Fact>
    Public Sub AboutGivesBackTypedValuesOnlyOnOK()
        For Each Pressed As String In {"OK", "Cancel"}
            Using A As New NewAbout
                A.RegisteredUser = "Ann"
                A.RegistrationKey = "old"
                A.InstallDate = #1/2/2026#
                A.Show()
                A.InputUser.Text = "Bob"
                A.InputKey.Text = "new"
                If Pressed = "OK" Then A.OK_Button.PerformClick() Else A.Cancel_Button.PerformClick()
                Assert.Equal(If(Pressed = "OK", {"Bob", "new"}, {"Ann", "old"}), {A.RegisteredUser, A.RegistrationKey})
                Assert.Equal(#1/2/2026#, A.InstallDate)
            End Using
        Next
    End Sub

    Private Function ShowData(ByVal Main As String) As TestGrid
        Dim G As New TestGrid With {.Size = New Size(800, 400)}
        G.SetFileObjects(XLImportTests.LoadData(Main))
        G.NewDraw(True)
        Return G
    End Function

    Private Sub ClickCell(ByVal G As TestGrid, ByVal Row As Integer, ByVal Col As Integer)
        Dim R As Rectangle = G.lclGrid.GetRectangleForCell(Row, Col, True)
        G.ClickAt(R.Left + 5, R.Top + 5)
    End Sub

    <Fact>
    Public Sub GridShowsPicksAndScrollsSheets()
        Using G As TestGrid = ShowData("Budget.xml")
            Assert.Equal({"Sheet1", "Data", "Notes"}, G.SheetPicker.Items.Cast(Of String).ToArray)
            Assert.Equal({"", "A", "E"}, {G.lclGrid.Cell(0, 0).CellValue, G.lclGrid.Cell(0, 1).CellValue, G.lclGrid.Cell(0, 5).CellValue})
            Assert.Equal("3", G.lclGrid.Cell(3, 0).CellValue)
            ClickCell(G, 3, 1)
            Assert.Equal("A3: (SUM(A1:A2) * 2)    elsewhere: Data!A2, Total", G.StatusLine.Text)
            ' After a key down the same point shows the next row.
            Dim R As Rectangle = G.lclGrid.GetRectangleForCell(3, 1, True)
            G.Key(Keys.Down)
            G.ClickAt(R.Left + 5, R.Top + 5)
            Assert.StartsWith("A4:", G.StatusLine.Text)
            G.SheetPicker.SelectedIndex = 1
            ClickCell(G, 2, 1)
            Assert.Equal("A2: (Sheet1!A3 + 1)    elsewhere: Sheet1!A3, Sheet1!A1:A2", G.StatusLine.Text)
            ' A click outside the cells clears the audit.
            G.ClickAt(2, 2)
            Assert.Equal("", G.StatusLine.Text)
        End Using
        ' Before any file is set the control draws nothing and does not fail.
        Using Empty As New SSAFile
            Empty.NewDraw(True)
            Empty.Refresh()
        End Using
    End Sub

    <Fact>
    Public Sub AuditFollowsLevelsAndGrouping()
        Using G As TestGrid = ShowData("Budget.xml")
            G.DependentsLevels = 1
            ClickCell(G, 1, 1)
            Assert.Equal("A1: '1'", G.StatusLine.Text)
            ' Level 2 holds the dependents of A3, one of A1's dependents.
            G.DependentsLevels = 2
            Assert.Equal("A1: '1'    elsewhere: Data!A2, Total", G.StatusLine.Text)
            ClickCell(G, 1, 3)
            Assert.True(G.File("Sheet1")(2, 3).isSimilar)
            Assert.False(G.File("Sheet1")(3, 2).isSimilar)
            ' A precedent range is outlined whole when grouped, and cell by cell when not: the line
            ' between A1 and A2 is drawn only then.
            ClickCell(G, 3, 1)
            Dim Between As Rectangle = G.lclGrid.GetRectangleForCell(2, 1, True)
            Assert.NotEqual(Color.Blue.ToArgb, G.lclBitmap.GetPixel(Between.Left + 50, Between.Top).ToArgb)
            G.GroupPrecedents = False
            Assert.Equal(Color.Blue.ToArgb, G.lclBitmap.GetPixel(Between.Left + 50, Between.Top).ToArgb)
            Dim Dependent As Rectangle = G.lclGrid.GetRectangleForCell(3, 3, True)
            Assert.Equal(Color.Red.ToArgb, G.lclBitmap.GetPixel(Dependent.Left + 50, Dependent.Top).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub ComparisonReadsTheChangeLogBetweenTheFilesWriteTimes()
        Dim Newer As String = Path.Combine(Path.GetTempPath, "SSABudget.xlsx"), Older As String = Path.Combine(Path.GetTempPath, "SSABudget_old.xlsx")
        File.WriteAllText(Newer, "") : File.WriteAllText(Older, "")
        File.SetLastWriteTime(Newer, #2/1/2026#)
        For Each OlderTime As Date In {#1/5/2026#, #1/20/2026#}
            File.SetLastWriteTime(Older, OlderTime)
            Using G As New TestGrid With {.Size = New Size(800, 400)}
                G.SetFileObjects(XLImportTests.LoadData("Budget.xml", Newer), XLImportTests.LoadData("Budget_old.xml", Older))
                Assert.Equal(OlderTime, G.CompareFile.LastWriteDate)
                Assert.Equal({"Sheet1", "Data", "Notes (inserted)", "Archive (deleted)"}, G.SheetPicker.Items.Cast(Of String).ToArray)
                ' The log's row insertion of 10 January lies between the two files only the first time.
                Assert.Equal(If(OlderTime.Day = 5, 1, 0), G.File("Sheet1")(4, 1).wasInserted)
                ClickCell(G, 2, 3)
                Assert.Equal("C2: (A2 * 3)    was: (A2 * 2)", G.StatusLine.Text)
            End Using
        Next
    End Sub
End Class
