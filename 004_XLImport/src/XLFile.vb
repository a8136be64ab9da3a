' Reads a spreadsheet saved as XML into an in-memory model of its sheets, named ranges and change
' log, then answers queries over that model and compares it with another loaded copy. Load reads
' the workbook through NewXMLReader and wraps each worksheet and each named range, passing all of
' them one shared FormulaTranslator and the same error log path. Sheets whose names start with
' "SSALog" go into the change log rather than the sheet array. Compareto needs two files that have
' both been loaded; it fills the deleted lists and then marks or compares each sheet and range
' name. Failures do not stop loading: they are logged through ErrorHandler and set hadErrors.
Imports System.IO
Imports CommonClasses

Public Class XLFile
    ''' <summary>
    ''' Starts as an empty array, so SheetCount is 0 and every sheet loop is skipped until Load
    ''' fills it, and also when the file is not XML.
    ''' </summary>
    Private lclsheets() As XLSheet = {}
    ''' <summary>
    ''' One translator instance is handed to every sheet and range name built in Load, so any state
    ''' it keeps is shared across the whole workbook.
    ''' </summary>
    Private FormTrans As New FormulaTranslator
    Private lclRangeNames As New ArrayList
    Private lclCreateUser As String = ""
    ''' <summary>
    ''' The 1900-01-01 defaults stay in place whenever Load never reaches the metadata or reading it
    ''' fails partway.
    ''' </summary>
    Private lclCreateDate As Date = #1/1/1900#
    Private lclUpdateUser As String = ""
    Private lclUpdateDate As Date = #1/1/1900#
    Private lclLastPrinted As Date = #1/1/1900#
    Private lclFileName As String = ""
    ''' <summary>
    ''' Set by the caller, never by Load. Compareto reads this value on both files to choose the
    ''' change log entries that fall between the two versions.
    ''' </summary>
    Private lclLastWriteDate As Date = #1/1/1900#
    Private lclXLWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Private lclWaitTime As Integer = 0
    Private lclRetries As Integer = 1
    Private lclChangeLog As New XLChangeLog
    Private lclDeletedSheets As New ArrayList
    Private lclDeletedRangeNames As New ArrayList
    ''' <summary>
    ''' The path is handed to each sheet and range name when it is built, so changing ErrorFile
    ''' after Load does not change where those objects log.
    ''' </summary>
    Private lclErrorFile As String = "SSAErrors.log"
    Private lclhadErrors As Boolean = False
    ''' <summary>
    ''' _FileName is the path actually read, while RealFileName is the name stored as FileName and
    ''' given to each range name, so the two can differ.
    ''' </summary>
    Public Sub Load(ByVal _FileName As String, ByVal RealFileName As String)
        Dim extension As String = System.IO.Path.GetExtension(_FileName)
        ' The extension test ignores case, so ".XML" is read too.
        If extension.ToLower = ".xml" Then
            Dim XMLRdr As New NewXMLReader
            XMLRdr.FileName = _FileName
            Dim WB As XMLWorkbook = XMLRdr.Load
            lclFileName = RealFileName
            ' If one metadata read throws, the reads after it are skipped. For example, a failure
            ' on Created leaves the creator name set but the dates and the last author at their
            ' defaults.
            Try
                lclCreateUser = WB.Author
                lclCreateDate = WB.Created
                lclUpdateUser = WB.LastAuthor
                lclUpdateDate = WB.LastSaved
            Catch ex As Exception
            End Try
            Dim ShArr As New ArrayList
            For SheetCounter As Integer = 0 To WB.Sheets.Count - 1
                ' Each sheet gets its own Try, so a sheet that fails is logged and left out while
                ' the remaining sheets still load.
                Try
                    Dim XWS As XMLWorksheet = WB.Sheets(SheetCounter)
                    Dim S As New XLSheet(XWS, Me, FormTrans, lclErrorFile)
                    ' The length test keeps Substring from throwing on short names. The prefix
                    ' match is case-sensitive, so "SSALog2" goes to the change log but "ssalog"
                    ' stays a normal sheet. Log sheets never appear in Sheet, SheetCount or
                    ' Compareto.
                    If S.SheetName.Length >= 6 AndAlso S.SheetName.Substring(0, 6) = "SSALog" Then
                        lclChangeLog.Append(S)
                    Else
                        ShArr.Add(S)
                    End If
                    If S.hadErrors Then
                        Me.hadErrors = True
                    End If
                Catch ex As Exception
                    ' The sheet name is read from WB again here because S may never have been
                    ' built.
                    Dim E As New ErrorHandler(lclErrorFile, "XLFile.Load.Sheet " & WB.Sheets(SheetCounter).sheetname, ex.Message, lclFileName, True)
                    Me.hadErrors = True
                End Try
            Next
            ' A single Try covers every range name, so one failure stops the rest while the names
            ' already added are kept.
            Try
                For Each XRN As XMLRangeName In WB.NamedRanges
                    Dim RN As New XLRangeName(XRN, Me, FormTrans, RealFileName)
                    If RN.hadErrors Then
                        lclhadErrors = True
                    End If
                    lclRangeNames.Add(RN)
                Next
            Catch ex As Exception
                Dim E As New ErrorHandler(lclErrorFile, "XLFile.Load.RangeNames", ex.Message, lclFileName, True)
                Me.hadErrors = True
            End Try
            ' With no regular sheets, Count - 1 is -1, and ReDim gives an empty array of length 0.
            ReDim lclsheets(ShArr.Count - 1)
            For SN As Integer = 0 To ShArr.Count - 1
                lclsheets(SN) = ShArr(SN)
            Next

        Else
            ' Nothing is loaded for other extensions. lclFileName has not been set by this call at
            ' this point, so the log entry carries whatever name was there before.
            Dim E As New ErrorHandler(lclErrorFile, "XLFile.Load", "Invalid File Type", lclFileName, True)
            Me.hadErrors = True
        End If
    End Sub
    ReadOnly Property ChangeLog() As XLChangeLog
        Get
            Return lclChangeLog
        End Get
    End Property
    Property LastWriteDate() As Date
        Get
            Return lclLastWriteDate
        End Get
        Set(ByVal value As Date)
            lclLastWriteDate = value
        End Set
    End Property
    ''' <summary>
    ''' Looks in the interop workbook's "SSALog" sheet; a missing sheet makes the lookup throw,
    ''' which ends in Nothing. The walk starts one row above the first blank cell in column A and
    ''' one column to the right, then moves up until it meets "SaveBKU" or row 1. Example: if A6 is
    ''' blank, the walk starts at B5; if B3 holds "SaveBKU", the value of C3 is returned. A match
    ''' found only in row 1 still returns Nothing.
    ''' </summary>
    Private Function FindLastSaveXMLLogEntry(ByVal W As Microsoft.Office.Interop.Excel.Workbook) As String
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = W.Worksheets("SSALog")
        Catch ex As Exception
        End Try
        If ws IsNot Nothing Then
            Dim R As Microsoft.Office.Interop.Excel.Range = GetEntryCell(ws)
            R = R.Offset(-1, 1)
            Do Until R.Row <= 1 Or R.Value = "SaveBKU"
                R = R.Offset(-1, 0)
            Loop
            If R.Row > 1 Then
                Return R.Offset(0, 1).Value
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Scans column A from row 1 down to the first blank cell and stops at row 65000, which it
    ''' returns if no blank cell is found before then.
    ''' </summary>
    Private Function GetEntryCell(ByVal Sheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.Range
        Dim i As Integer = 1
        Do Until i >= 65000 Or isBlankCell(Sheet.Cells(i, 1))
            i += 1
        Loop
        Return Sheet.Cells(i, 1)
    End Function
    ''' <summary>
    ''' A cell counts as blank if it has no value at all or its value's text is empty.
    ''' </summary>
    Private Function isBlankCell(ByVal R As Microsoft.Office.Interop.Excel.Range) As Boolean
        If R.Value Is Nothing OrElse R.Value.ToString = "" Then
            Return True
        End If
        Return False
    End Function
    ReadOnly Property FileObject() As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return lclXLWorkbook
        End Get
    End Property
    ReadOnly Property FileName() As String
        Get
            Return lclFileName
        End Get
    End Property
    ReadOnly Property ShortFileName() As String
        Get
            Return System.IO.Path.GetFileName(lclFileName)
        End Get
    End Property
    ReadOnly Property SheetCount() As Integer
        Get
            Return lclsheets.Length
        End Get
    End Property
    ''' <summary>
    ''' The index is zero-based and covers only non-log sheets; an out-of-range index throws from
    ''' the array access.
    ''' </summary>
    Default ReadOnly Property Sheet(ByVal Index As Integer) As XLSheet
        Get
            Return lclsheets(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returns the first sheet whose name matches exactly and case-sensitively, or Nothing if none
    ''' does.
    ''' </summary>
    Default ReadOnly Property Sheet(ByVal SheetName As String) As XLSheet
        Get
            For x As Integer = 0 To lclsheets.Length - 1
                If lclsheets(x).SheetName = SheetName Then
                    Return lclsheets(x)
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' An index at or past Count returns Nothing instead of throwing.
    ''' </summary>
    ReadOnly Property RangeName(ByVal index As Integer) As XLRangeName
        Get
            If lclRangeNames.Count > index Then
                Return lclRangeNames.Item(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ReadOnly Property RangeName(ByVal Nm As String) As XLRangeName
        Get
            For rn As Integer = 0 To lclRangeNames.Count - 1
                Dim R As XLRangeName = lclRangeNames.Item(rn)
                If R.RangeName = Nm Then
                    Return R
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns the list this file uses itself, so any change a caller makes also changes the
    ''' lookups and comparisons here.
    ''' </summary>
    ReadOnly Property RangeNames() As ArrayList
        Get
            Return lclRangeNames
        End Get
    End Property
    ReadOnly Property LastChangeDate() As Date
        Get
            Return lclUpdateDate
        End Get
    End Property
    ReadOnly Property LastChangeUser() As String
        Get
            Return lclUpdateUser
        End Get
    End Property
    ReadOnly Property CreateDate() As Date
        Get
            Return lclCreateDate
        End Get
    End Property
    ReadOnly Property CreateUser() As String
        Get
            Return lclCreateUser
        End Get
    End Property
    ReadOnly Property DeletedSheets() As ArrayList
        Get
            Return lclDeletedSheets
        End Get
    End Property
    ReadOnly Property DeletedRangeNames() As ArrayList
        Get
            Return lclDeletedRangeNames
        End Get
    End Property
    ''' <summary>
    ''' This file is treated as the newer version and CompareFile as the older one. Sheets and names
    ''' found only in CompareFile are reported as deleted; those found only here are flagged
    ''' wasInserted. The deleted lists are replaced with new ones, so a list a caller got earlier
    ''' keeps the results of the previous call.
    ''' </summary>
    Public Sub Compareto(ByVal CompareFile As XLFile, ByVal UseOffsets As Boolean)
        lclDeletedRangeNames = New ArrayList
        lclDeletedSheets = New ArrayList
        FindDeletedRangeNames(CompareFile)
        FindDeletedSheets(CompareFile)
        Dim ChangeLogDifferences As XLChangeLog = ChangeLog.GetInsertDeleteItems(CompareFile.LastWriteDate, LastWriteDate)
        For SheetCount As Integer = 0 To lclsheets.Count - 1
            Dim S2 As XLSheet = lclsheets(SheetCount)
            ' Sheets are paired by name, not by position, so moving a sheet does not matter, but a
            ' renamed sheet shows up as one deletion plus one insertion.
            Dim S1 As XLSheet = CompareFile.Sheet(S2.SheetName)
            If S1 Is Nothing Then
                S2.wasInserted = True
            Else
                S2.SGCompare2(S1, False, False, True, ChangeLogDifferences, UseOffsets)
            End If
        Next
        For N2 As Integer = 0 To lclRangeNames.Count - 1
            Dim RN2 As XLRangeName = lclRangeNames(N2)
            Dim RN1 As XLRangeName = CompareFile.RangeName(RN2.RangeName)
            If RN1 Is Nothing Then
                RN2.wasInserted = True
            Else
                RN2.CompareTo(RN1, False, True)
            End If
        Next
    End Sub
    Private Sub FindDeletedSheets(ByVal CompareFile As XLFile)
        'This lists sheets in C that are no longer in S
        'If C has a sheet name that we do not in S
        ' it goes to deleted sheets
        For C As Integer = 0 To CompareFile.SheetCount - 1
            ' Each sheet in the other file triggers a linear scan of this file's sheets, so the
            ' cost grows with the product of the two sheet counts.
            If Not ContainsSheetName(CompareFile.Sheet(C).SheetName) Then
                lclDeletedSheets.Add(CompareFile.Sheet(C))
            End If
        Next
    End Sub
    Private Sub FindDeletedRangeNames(ByVal CompareFile As XLFile)
        For C As Integer = 0 To CompareFile.RangeNames.Count - 1
            ' As with sheets, matching is by exact name, so a renamed range name is reported as
            ' deleted here and inserted by Compareto.
            If Not ContainsRangeName(CompareFile.RangeNames(C).rangename) Then
                lclDeletedRangeNames.Add(CompareFile.RangeNames(C))
            End If
        Next
    End Sub
    Private Function ContainsSheetName(ByVal N As String) As Boolean
        For Each S As XLSheet In lclsheets
            If S.SheetName = N Then Return True
        Next
        Return False
    End Function
    Private Function ContainsRangeName(ByVal N As String) As Boolean
        For Each RN As XLRangeName In lclRangeNames
            If RN.RangeName = N Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Sheet results come first and then range name results; the combined list goes through
    ''' CommonFns.UniqueOnly, which Constants and Errors skip.
    ''' </summary>
    Public Function ExternalFileNames() As ArrayList
        Dim ExtFileNames As New ArrayList
        For SN As Integer = 0 To SheetCount - 1 'each sheet on source file
            Dim Ws As XLSheet = Sheet(SN)
            ExtFileNames.AddRange(Ws.ExternalFileNames)
        Next
        For Each rn As XLRangeName In lclRangeNames
            Dim L As ArrayList = rn.ExternalFileNames
            ExtFileNames.AddRange(L)
        Next
        Return CommonFns.UniqueOnly(ExtFileNames)
    End Function
    Public Function ExternalFileRefs() As ArrayList
        Dim ExtFileRefs As New ArrayList
        For SN As Integer = 0 To SheetCount - 1 'each sheet on source file
            Dim Ws As XLSheet = Sheet(SN)
            ExtFileRefs.AddRange(Ws.ExternalFileRefs)
        Next
        For Each rn As XLRangeName In lclRangeNames
            Dim L As ArrayList = rn.ExternalFileRefs
            ExtFileRefs.AddRange(L)
        Next
        Return CommonFns.UniqueOnly(ExtFileRefs)
    End Function
    Public Function Constants() As ArrayList
        Dim ConstList As New ArrayList
        For SN As Integer = 0 To SheetCount - 1 'each sheet on source file
            Dim Ws As XLSheet = Sheet(SN)
            ConstList.AddRange(Ws.Constants)
        Next
        ' Only sheets contribute to this list; range names are not included.
        Return ConstList
    End Function
    Public Function Errors() As ArrayList
        Dim ErrList As New ArrayList
        For SN As Integer = 0 To SheetCount - 1 'each sheet on source file
            Dim Ws As XLSheet = Sheet(SN)
            ErrList.AddRange(Ws.Errors)
        Next
        Return ErrList
    End Function
    ''' <summary>
    ''' Each sheet returns its own matches, and a range name is added whole if its definition
    ''' contains the cell. The combined list goes through CommonFns.UniqueOnly.
    ''' </summary>
    Public Function FindReferencestoCell(ByVal Cell As XLCellRef) As ArrayList
        Dim Refs As New ArrayList
        For SN As Integer = 0 To SheetCount - 1
            Dim C As XLSheet = Sheet(SN)
            Dim l As ArrayList = C.FindReferencestoCell(Cell)
            If l.Count > 0 Then
                Refs.AddRange(l)
            End If
        Next
        For RN As Integer = 0 To lclRangeNames.Count - 1
            Dim R As XLRangeName = lclRangeNames(RN)
            If R.ContainsReferencetoCell(Cell) Then
                Refs.Add(R)
            End If
        Next
        Return CommonFns.UniqueOnly(Refs)
    End Function
    ''' <summary>
    ''' Unlike FindReferencestoCell, this result does not go through UniqueOnly.
    ''' </summary>
    Public Function FindReferencestoRangeName(ByVal Nm As String) As ArrayList
        Dim Refs As New ArrayList
        For SN As Integer = 0 To SheetCount - 1
            Dim C As XLSheet = Sheet(SN)
            Refs.AddRange(C.FindReferencestoRangeName(Nm))
        Next
        For RN As Integer = 0 To lclRangeNames.Count - 1
            Dim R As XLRangeName = lclRangeNames(RN)
            If R.ContainsReferencetoRangeName(Nm) Then
                Refs.Add(R)
            End If
        Next
        Return Refs
    End Function
    ''' <summary>
    ''' Compares only the stored FileName, case-sensitively, so two loads recorded under the same
    ''' name count as equal whatever their contents.
    ''' </summary>
    ReadOnly Property Equals(ByVal F As XLFile) As Boolean
        Get
            Return FileName = F.FileName
        End Get
    End Property
    ''' <summary>
    ''' Sheets are paired by position, and only when both files have the same number of sheets.
    ''' Otherwise the result is Nothing rather than an empty list, so callers must check for it.
    ''' Sheet pairs that return Nothing add nothing to the result.
    ''' </summary>
    Public Function Match(ByVal F As XLFile, ByVal Relative As Boolean, ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean, _
                          ByVal MatchConstants As Boolean, ByVal MatchStyles As Boolean) As ArrayList
        Dim Matches As New ArrayList
        If SheetCount = F.SheetCount Then ' we can only check this way if the # of sheets are the same
            For x As Integer = 0 To SheetCount - 1 ' for each source sheet
                Dim S As XLSheet = Sheet(x) 'source sheet 
                Dim SF As XLSheet = F.Sheet(x) 'findsheet
                Dim M As ArrayList = S.Match(SF, Relative, MatchFiles, MatchSheets, MatchConstants, MatchStyles) 'match the sheets array lists
                If M IsNot Nothing Then
                    Matches.AddRange(M)
                End If
            Next
            Return Matches
        End If
        Return Nothing
    End Function
    Property ErrorFile() As String
        Get
            Return lclErrorFile
        End Get
        Set(ByVal value As String)
            lclErrorFile = value
        End Set
    End Property
    ''' <summary>
    ''' Load only ever sets this to True and never clears it, so it stays True after any earlier
    ''' failure until a caller resets it.
    ''' </summary>
    Property hadErrors() As Boolean
        Get
            Return lclhadErrors
        End Get
        Set(ByVal value As Boolean)
            lclhadErrors = value
        End Set
    End Property
    Public Event NewSheetLoading(ByVal PctComplete As Single)
    ReadOnly Property CurrentSheetLoading() As String
        Get
            Return lclSheetLoading
        End Get
    End Property
    Private lclSheetLoading As String = ""
    ReadOnly Property PercentComplete() As Single
        Get
            Return lclpctComplete
        End Get
    End Property
    Private lclpctComplete As Single = 0

End Class
