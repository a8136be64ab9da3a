Imports System.IO
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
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
    ''' <summary>
    ''' Files reach a form that allows drops, as they do on the desktop.
    ''' </summary>
    Public Sub Drop(ParamArray Files() As String)
        ' Nothing happens when the form's AllowDrop is False, as on the desktop; the expired-trial
        ' test relies on this. The files travel under DataFormats.FileDrop with both the allowed
        ' and the chosen effect set to All.
        If AllowDrop Then OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, Files), 0, 0, 0, DragDropEffects.All, DragDropEffects.All))
    End Sub
    Public Sub Key(ByVal K As Keys)
        ' OnKeyDown is called directly, so the form needs no focus and no message loop to handle
        ' the key.
        OnKeyDown(New KeyEventArgs(K))
    End Sub
End Class

''' <summary>
''' While it runs, each modal dialog that opens is recorded by its type name and handed to Answer,
''' or closed, so that a test never blocks on one.
''' </summary>
Public Class DialogWatcher
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly Answer As Action(Of Form)
    ''' <summary>
    ''' A WinForms Timer ticks on the UI thread, so ticks run only while messages are pumped, as
    ''' inside a modal ShowDialog or Application.DoEvents.
    ''' </summary>
    Private WithEvents Tick As New Timer With {.Interval = 100}

    Public Sub New(Optional ByVal Answer As Action(Of Form) = Nothing)
        Me.Answer = Answer
        Tick.Start()
    End Sub

    Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
        ' ToArray takes a snapshot before any form closes, because closing changes OpenForms. A
        ' modal form that Answer leaves open is seen again on the next tick, so Seen can hold its
        ' name more than once.
        For Each F As Form In Application.OpenForms.Cast(Of Form).Where(Function(O) O.Modal).ToArray
            Seen.Add(F.GetType.Name)
            If Answer Is Nothing Then F.Close() Else Answer(F)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the timer stops it, so later dialogs are neither recorded nor closed.
        Tick.Dispose()
    End Sub
End Class

Public Class TestGrid
    Inherits SSAFile
    Public Sub ClickAt(ByVal X As Integer, ByVal Y As Integer)
        ' A left click with a click count of 1 goes through OnMouseDown, the same handler a real
        ' click reaches.
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
    End Sub
    Public Sub Key(ByVal K As Keys)
        ' ProcessCmdKey gets an empty Message with the key; it is the path that command keys such
        ' as Down take before OnKeyDown.
        ProcessCmdKey(New Message, K)
    End Sub
End Class

Public Class ProgramTests
    Implements IDisposable
    ''' <summary>
    ''' All three files sit in one folder under the machine's common application data. Dispose
    ''' restores RegFile and PrefsFile, not the error log.
    ''' </summary>
    Private ReadOnly DataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelreRen")
    Private ReadOnly RegFile As String = Path.Combine(DataPath, "ssard2.gba")
    Private ReadOnly PrefsFile As String = Path.Combine(DataPath, "SSAApp.gbp")
    Private ReadOnly ErrorLog As String = Path.Combine(DataPath, "SSAAppErrors.log")
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so these initializers save the bytes
    ''' present before every test, or Nothing when the file is absent.
    ''' </summary>
    Private ReadOnly Saved As Byte() = If(File.Exists(RegFile), File.ReadAllBytes(RegFile), Nothing)
    Private ReadOnly SavedPrefs As Byte() = If(File.Exists(PrefsFile), File.ReadAllBytes(PrefsFile), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A file that did not exist before the test is deleted again; File.Delete does nothing
        ' when the file is missing.
        If Saved Is Nothing Then File.Delete(RegFile) Else File.WriteAllBytes(RegFile, Saved)
        If SavedPrefs Is Nothing Then File.Delete(PrefsFile) Else File.WriteAllBytes(PrefsFile, SavedPrefs)
    End Sub

    ''' <summary>
    ''' Starts the form with the registration file's install date set Days back: the date is the
    ''' third of its strings, kept as plain text.
    ''' </summary>
    Private Function StartForm(ByVal DaysBack As Integer, Optional ByVal Prefs As QuateVan = Nothing) As TestForm
        ' With both files gone, the first form starts as on a new machine and writes a fresh
        ' RegFile, which the rest of this function then edits.
        If File.Exists(RegFile) Then File.Delete(RegFile)
        If File.Exists(PrefsFile) Then File.Delete(PrefsFile)
        If Prefs IsNot Nothing Then Prefs.Save(PrefsFile)
        ' This first form is shown only so that it creates RegFile, and it is disposed at once.
        Using First As New TestForm
            First.Show()
        End Using
        Dim Strings As New List(Of String)
        ' The file is read as BinaryReader length-prefixed strings, one after another up to the
        ' end of the stream.
        Using R As New BinaryReader(File.OpenRead(RegFile))
            While R.BaseStream.Position < R.BaseStream.Length
                Strings.Add(R.ReadString)
            End While
        End Using
        ' Only the third string changes. From the tests below, 0 days back gives 10 days left, 10
        ' days back gives 0 days left, and 11 days back expires the trial.
        Strings(2) = Format(Today.AddDays(-DaysBack), "Short Date")
        ' BinaryWriter.Write(String) writes the same length-prefixed form that ReadString reads
        ' back.
        Using W As New BinaryWriter(File.Create(RegFile))
            Strings.ForEach(AddressOf W.Write)
        End Using
        ' The second form reads the edited date, so its trial state follows DaysBack.
        Dim F As New TestForm
        F.Show()
        Return F
    End Function

    ''' <summary>
    ''' Two books made with different B2 values differ in that one constant, while C3's formula
    ''' A1+B2 and the cross-sheet formula on Other stay the same.
    ''' </summary>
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
            ' The help file has to be in the output folder, where the F1 test expects the opener
            ' to receive it.
            Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spreadsheet Auditor Help - Stand-alone Version.pdf")))
            Dim Older As String = MakeBook("SSAOlder.xlsx", 2), Newer As String = MakeBook("SSANewer.xlsx", 5)
            F.Drop(Older)
            Assert.Equal("Auditing SSAOlder.xlsx", F.Text)
            ' Sheets are listed in the order the book added them.
            Assert.Equal({"Sheet1", "Other"}, F.lclGRID.SheetPicker.Items.Cast(Of String).ToArray)
            ' Cell (3,3) is C3; its formula is shown with spaces and parentheses around the sum.
            Assert.Equal("(A1 + B2)", F.lclGRID.File("Sheet1")(3, 3).DisplayFormula)
            ' With two files dropped, the first is compared to the second: B2 is 5 against 2, so
            ' it counts as a changed constant, while C3's formula is unchanged.
            F.Drop(Newer, Older)
            Assert.Equal("Comparing SSANewer.xlsx to SSAOlder.xlsx", F.Text)
            Assert.True(F.lclGRID.File("Sheet1")(2, 2).ConstantChanged)
            Assert.False(F.lclGRID.File("Sheet1")(3, 3).FormulaChanged)
            ' An extension in capitals is a workbook too.
            F.Drop(MakeBook("SSAUPPER.XLSX", 2))
            Assert.Equal("Auditing SSAUPPER.XLSX", F.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A workbook whose formulas carry empty results, as other programs write them.
    ''' </summary>
    Private Function MakeUncalculatedBook() As String
        ' Every call writes to the same temp file, so each test that drops it gets a fresh copy.
        Dim P As String = Path.Combine(Path.GetTempPath, "SSAValues.xlsx")
        Using WB As New XLWorkbook
            Dim WS As IXLWorksheet = WB.AddWorksheet("Sheet1")
            WS.Cell("A1").Value = 3
            WS.Cell("B1").Value = 5
            WS.Cell("C1").FormulaA1 = "A1*B1"
            WS.Cell("D1").FormulaA1 = "1/0"
            WS.Cell("E1").FormulaA1 = "SUM(A1:A20)"
            WB.SaveAs(P)
        End Using
        ' The Open XML SDK sets the stored result of each formula cell on the first sheet to an
        ' empty CellValue, so the values shown later cannot come from saved results.
        Using D As SpreadsheetDocument = SpreadsheetDocument.Open(P, True)
            For Each C As Spreadsheet.Cell In D.WorkbookPart.WorksheetParts.First.Worksheet.Descendants(Of Spreadsheet.Cell)
                If C.CellFormula IsNot Nothing Then C.CellValue = New Spreadsheet.CellValue("")
            Next
        End Using
        Return P
    End Function

    <Fact>
    Public Sub FormulaCellsShowTheirComputedValues()
        Using F As TestForm = StartForm(0)
            F.Drop(MakeUncalculatedBook)
            ' C1 is 3 times 5, which gives 15, and 1/0 gives the error text #DIV/0!.
            Assert.Equal({"15", "#DIV/0!"}, {CStr(F.lclGRID.File("Sheet1")(1, 3).Data), CStr(F.lclGRID.File("Sheet1")(1, 4).Data)})
        End Using
    End Sub

    <Fact>
    Public Sub AnUngroupedRangePastTheSheetOutlinesItsCells()
        ' A separate 800 by 400 grid gets the form's file objects, so its drawing can be checked
        ' pixel by pixel.
        Using F As TestForm = StartForm(0), G As New TestGrid With {.Size = New Size(800, 400)}
            F.Drop(MakeUncalculatedBook)
            G.SetFileObjects(F.lclGRID.File)
            ' Without grouping, each cell of a precedent range gets its own outline.
            G.GroupPrecedents = False
            ' E1 sums A1:A20, a range that runs far past the sheet's one used row.
            ClickCell(G, 1, 5)
            Assert.Equal("E1: SUM(A1:A20)", G.StatusLine.Text)
            Dim A1 As Rectangle = G.lclGrid.GetRectangleForCell(1, 1, True)
            ' A blue pixel 20 pixels in along A1's top edge shows that A1 is outlined even though
            ' the range goes beyond the cells that hold data.
            Assert.Equal(Color.Blue.ToArgb, G.lclBitmap.GetPixel(A1.Left + 20, A1.Top).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreadableWorkbookIsLoggedAndLeavesTheFormRunning()
        Dim Bad As String = Path.Combine(Path.GetTempPath, "SSAOld.xls")
        ' The file has a workbook extension but holds plain text, so reading it fails.
        File.WriteAllText(Bad, "not a workbook")
        ' A DialogWatcher with no Answer closes the error dialog, so Drop returns.
        Using F As TestForm = StartForm(0), W As New DialogWatcher
            F.Drop(Bad)
            ' The plain title and the visible picture box show that the form went back to its
            ' state before the drop.
            Assert.Equal("Spreadsheet Auditor", F.Text)
            Assert.True(F.PictureBox1.Visible)
            Assert.Equal({"ErrorHandlerForm"}, W.Seen)
            ' The last log line starts with the failing method's name and ends with the path of
            ' the file.
            Assert.StartsWith("GetXLFile, ", File.ReadAllLines(ErrorLog).Last)
            Assert.EndsWith(", " & Bad, File.ReadAllLines(ErrorLog).Last)
        End Using
    End Sub

    <Fact>
    Public Sub AnExpiredTrialDisablesTheFileButtons()
        ' 11 days back is one day past the trial, so the file buttons are disabled.
        Using F As TestForm = StartForm(11), W As New DialogWatcher
            Assert.Equal("Trial Period has expired.", F.RegLabel.Text)
            Assert.True(F.Panel1.Visible)
            Assert.False(F.TSOpen.Enabled Or F.TSCompare.Enabled Or F.TSOptions.Enabled Or F.TSRefresh.Enabled)
            ' Neither the keys nor a drop get past it.
            F.Key(Keys.Control Or Keys.D1)
            F.Key(Keys.Control Or Keys.D2)
            ' DoEvents pumps the messages that the key handling may have queued; Seen stays empty,
            ' so no modal dialog was opened.
            Application.DoEvents()
            Assert.Empty(W.Seen)
            F.Drop(MakeBook("SSAOlder.xlsx", 2))
            ' The grid refuses drops, and the title stays plain because no workbook was opened.
            Assert.False(F.lclGRID.AllowDrop)
            Assert.Equal("Spreadsheet Auditor", F.Text)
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
        ' Setting the dialog's controls after assigning Preferences changes that same QuateVan,
        ' which the reloaded values 5 and True confirm.
        Using D As New OptionsDlg
            D.Preferences = P
            D.InputPrecLevels.Value = 5
            D.InputDepGrp.Checked = True
            Assert.Same(P, D.Preferences)
        End Using
        ' GetTempFileName creates an empty file, which Save then fills.
        Dim FileName As String = Path.GetTempFileName
        P.WindowLeft = 42
        P.Save(FileName)
        Dim Back As New QuateVan
        Back.Load(FileName)
        Assert.Equal({5, 42}, {Back.PrecedentsLevel, Back.WindowLeft})
        Assert.True(Back.GroupDependents)
        ' A file that is not a preferences file leaves the defaults.
        File.WriteAllText(FileName, "not preferences")
        ' Loading a file that is not a preferences file leaves the defaults, among them a
        ' PrecedentsLevel of 3.
        Dim Defaults As New QuateVan
        Defaults.Load(FileName)
        Assert.Equal(3, Defaults.PrecedentsLevel)
    End Sub

    <Fact>
    Public Sub DefaultAuditSettingsReachTheToolbarAndTheGrid()
        Dim P As New QuateVan
        P.PrecedentsLevel = 5
        P.DependentsLevel = 1
        P.GroupPrecedents = False
        P.GroupDependents = True
        ' StartForm saves P to PrefsFile before either form starts, so the form reads these
        ' settings when it starts.
        Using F As TestForm = StartForm(0, P)
            ' The toolbar's Value is compared as Decimal, hence 5D and 1D.
            Assert.Equal({5D, 1D}, {F.TSPrecedentsLevels.Value, F.TSDependentsLevels.Value})
            Assert.Equal({5, 1}, {F.lclGRID.PrecedentsLevels, F.lclGRID.DependentsLevels})
            Assert.Equal({False, True}, {F.lclGRID.GroupPrecedents, F.lclGRID.GroupDependents})
        End Using
    End Sub

    <Fact>
    Public Sub AboutSavesAChangedNameAndKeyForTheNextStart()
        Dim Shown As New List(Of String)
        ' Each time About opens, Answer records the user name it shows, types a new name and key,
        ' and presses OK.
        Dim Answer As Action(Of Form) = Sub(D As Form)
                                            Dim A As NewAbout = D
                                            Shown.Add(A.InputUser.Text)
                                            A.InputUser.Text = "Bob"
                                            A.InputKey.Text = "ABCDEFGHJK"
                                            A.OK_Button.PerformClick()
                                        End Sub
        ' First start: About shows an empty name, and Bob is entered with a key.
        Using F As TestForm = StartForm(0), W As New DialogWatcher(Answer)
            F.TSAbout.PerformClick()
        End Using
        ' A form started without StartForm keeps the registration file the first form wrote.
        Using F As New TestForm, W As New DialogWatcher(Answer)
            F.Show()
            ' A wrong key leaves the trial as it was.
            Assert.Equal("10 days left in Trial Period.", F.RegLabel.Text)
            F.TSAbout.PerformClick()
        End Using
        ' The second About shows Bob, so the name was saved even though the key was refused.
        Assert.Equal({"", "Bob"}, Shown)
    End Sub

    <Fact>
    Public Sub F1HandsTheHelpFileToTheDesktopsOpener()
        Dim Bin As String = Path.Combine(Path.GetTempPath, "SSAOpener"), Called As String = Path.Combine(Bin, "called.txt")
        Directory.CreateDirectory(Bin)
        File.Delete(Called)
        ' The script writes its first argument to a .part file and then renames it, so the file
        ' appears only when it is complete and the polling below never reads half a line.
        File.WriteAllText(Path.Combine(Bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & Called & ".part && mv " & Called & ".part " & Called & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Bin, "xdg-open")).WaitForExit()
        Dim OldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' Bin goes in front of PATH, so this xdg-open is found before any other; the colon is the
        ' Unix PATH separator.
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & OldPath)
        Try
            Using F As TestForm = StartForm(0)
                F.Key(Keys.F1)
            End Using
            ' The opener runs as its own process, so the loop waits up to 50 times 100 ms, five
            ' seconds, for its output.
            For Waited As Integer = 1 To 50
                If File.Exists(Called) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spreadsheet Auditor Help - Stand-alone Version.pdf"), File.ReadAllText(Called).Trim)
        Finally
            ' PATH is restored even when an assertion fails, so later tests find the real opener.
            Environment.SetEnvironmentVariable("PATH", OldPath)
        End Try
    End Sub

    <Fact>
    Public Sub AboutGivesBackTypedValuesOnlyOnOK()
        ' The same steps run once for OK and once for Cancel.
        For Each Pressed As String In {"OK", "Cancel"}
            Using A As New NewAbout
                A.RegisteredUser = "Ann"
                A.RegistrationKey = "old"
                A.InstallDate = #1/2/2026#
                A.Show()
                A.InputUser.Text = "Bob"
                A.InputKey.Text = "new"
                If Pressed = "OK" Then A.OK_Button.PerformClick() Else A.Cancel_Button.PerformClick()
                ' OK copies the typed name and key into the properties and Cancel keeps the old
                ' ones; InstallDate stays the same either way.
                Assert.Equal(If(Pressed = "OK", {"Bob", "new"}, {"Ann", "old"}), {A.RegisteredUser, A.RegistrationKey})
                Assert.Equal(#1/2/2026#, A.InstallDate)
            End Using
        Next
    End Sub

    Private Function ShowData(ByVal Main As String) As TestGrid
        Dim G As New TestGrid With {.Size = New Size(800, 400)}
        ' The grid loads Main's data and draws it once, so clicks and pixel checks have a layout
        ' to work on.
        G.SetFileObjects(XLImportTests.LoadData(Main))
        G.NewDraw(True)
        Return G
    End Function

    Private Sub ClickCell(ByVal G As TestGrid, ByVal Row As Integer, ByVal Col As Integer)
        ' The click lands 5 pixels inside the cell's top left corner, within the cell, away from
        ' its border lines.
        Dim R As Rectangle = G.lclGrid.GetRectangleForCell(Row, Col, True)
        G.ClickAt(R.Left + 5, R.Top + 5)
    End Sub

    <Fact>
    Public Sub GridShowsPicksAndScrollsSheets()
        Using G As TestGrid = ShowData("Budget.xml")
            Assert.Equal({"Sheet1", "Data", "Notes"}, G.SheetPicker.Items.Cast(Of String).ToArray)
            ' Header row 0 holds the column letters under a blank corner, and header column 0
            ' holds the row numbers.
            Assert.Equal({"", "A", "E"}, {G.lclGrid.Cell(0, 0).CellValue, G.lclGrid.Cell(0, 1).CellValue, G.lclGrid.Cell(0, 5).CellValue})
            Assert.Equal("3", G.lclGrid.Cell(3, 0).CellValue)
            ClickCell(G, 3, 1)
            ' The status line gives the address, the formula, and after "elsewhere:" the
            ' dependents on other sheets.
            Assert.Equal("A3: (SUM(A1:A2) * 2)    elsewhere: Data!A2, Total", G.StatusLine.Text)
            ' After a key down the same point shows the next row.
            Dim R As Rectangle = G.lclGrid.GetRectangleForCell(3, 1, True)
            G.Key(Keys.Down)
            G.ClickAt(R.Left + 5, R.Top + 5)
            Assert.StartsWith("A4:", G.StatusLine.Text)
            ' Index 1 selects the sheet Data.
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
            Assert.Null(Empty.lclBitmap)
        End Using
    End Sub

    <Fact>
    Public Sub AuditFollowsLevelsAndGrouping()
        Using G As TestGrid = ShowData("Budget.xml")
            ' At level 1, A1 shows only its constant, with nothing elsewhere.
            G.DependentsLevels = 1
            ClickCell(G, 1, 1)
            Assert.Equal("A1: '1'", G.StatusLine.Text)
            ' Level 2 holds the dependents of A3, one of A1's dependents.
            G.DependentsLevels = 2
            Assert.Equal("A1: '1'    elsewhere: Data!A2, Total", G.StatusLine.Text)
            ClickCell(G, 1, 3)
            ' After clicking C1, C2 is marked similar and B3 is not.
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
            ' Cell (3,3), C3, is outlined in red as a dependent of A3.
            Assert.Equal(Color.Red.ToArgb, G.lclBitmap.GetPixel(Dependent.Left + 50, Dependent.Top).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub ComparisonReadsTheChangeLogBetweenTheFilesWriteTimes()
        Dim Newer As String = Path.Combine(Path.GetTempPath, "SSABudget.xlsx"), Older As String = Path.Combine(Path.GetTempPath, "SSABudget_old.xlsx")
        ' The empty files are there only for their write times; the data comes from the XML files.
        File.WriteAllText(Newer, "") : File.WriteAllText(Older, "")
        File.SetLastWriteTime(Newer, #2/1/2026#)
        For Each OlderTime As Date In {#1/5/2026#, #1/20/2026#}
            File.SetLastWriteTime(Older, OlderTime)
            Using G As New TestGrid With {.Size = New Size(800, 400)}
                ' Each data set is loaded with the path of a workbook, and the comparison takes
                ' that file's write time.
                G.SetFileObjects(XLImportTests.LoadData("Budget.xml", Newer), XLImportTests.LoadData("Budget_old.xml", Older))
                Assert.Equal(OlderTime, G.CompareFile.LastWriteDate)
                ' Sheets found in only one of the two files are listed with (inserted) or
                ' (deleted).
                Assert.Equal({"Sheet1", "Data", "Notes (inserted)", "Archive (deleted)"}, G.SheetPicker.Items.Cast(Of String).ToArray)
                ' The log's row insertion of 10 January lies between the two files only the first time.
                Assert.Equal(If(OlderTime.Day = 5, 1, 0), G.File("Sheet1")(4, 1).wasInserted)
                ClickCell(G, 2, 3)
                ' A changed formula shows its old text after "was:".
                Assert.Equal("C2: (A2 * 3)    was: (A2 * 2)", G.StatusLine.Text)
            End Using
        Next
    End Sub
End Class
