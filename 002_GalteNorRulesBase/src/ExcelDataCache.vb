' Keeps one shared object that manages a single Excel automation instance and the workbooks opened
' through it, and reads worksheet ranges into ParameterArray values. Callers are expected to call
' BeginTransaction, then StartTransactionItem once per pending lookup, then RetrieveExcelRange for
' each lookup, then EndTransaction. EndTransaction waits for the item count to reach zero, closes
' cached workbooks and quits Excel if it was started here. A lookup made outside a transaction
' opens and ends its own. Files found missing are recorded so later lookups skip them, and cell
' values are converted by ProcessContent and collected by ProcessRange according to ImportOptions.
Imports System.IO
Imports System.Threading
Imports GalteNor.RulesBase.Translation

Public Class ExcelDataCache
    ''' <summary>
    ''' Single shared instance that every Shared member works on; the private constructor keeps it
    ''' the only one.
    ''' </summary>
    Private Shared excelCache As New ExcelDataCache
    ''' <summary>
    ''' True only when Excel was started by CreateObject here, so EndTransaction quits only an
    ''' instance it launched and leaves an already running Excel open.
    ''' </summary>
    Private instanceCreated As Boolean = False
    ''' <summary>
    ''' Late-bound Excel.Application; Nothing means no transaction is active, which is how
    ''' BeginTransaction and ProcessExcelQuery decide whether to start one.
    ''' </summary>
    Private excelApp As Object = Nothing
    ''' <summary>
    ''' Maps full workbook name to workbook object for workbooks kept open during a transaction; its
    ''' SyncRoot also serializes use of the active workbook and sheet.
    ''' </summary>
    Private openExcelWorkbooks As New Hashtable()
    ''' <summary>
    ''' Lookups announced by StartTransactionItem and not yet released, changed through Interlocked.
    ''' </summary>
    Private transactionItemCount As Integer
    ''' <summary>
    ''' Manual-reset, so once set at zero it stays signaled until the next BeginTransaction resets
    ''' it.
    ''' </summary>
    Private transactionCompleteEvent As New ManualResetEvent(False)
    Private defImportSettings As ImportOptions
    ''' <summary>
    ''' Synchronized wrapper, so LoadExcelFile can record missing files while other threads read the
    ''' list.
    ''' </summary>
    Private missingExcelFilesList As ArrayList = ArrayList.Synchronized(New ArrayList())

    Private Sub New()
    End Sub

    ''' <summary>
    ''' ImportOptions is a structure, so the getter returns a copy and changing a field of it leaves
    ''' the stored default unchanged.
    ''' </summary>
    Public Shared Property DefaultImportSettings() As ImportOptions
        Get
            Return excelCache.defImportSettings
        End Get
        Set(ByVal value As ImportOptions)
            excelCache.defImportSettings = value
        End Set
    End Property
    Public Shared ReadOnly Property TransactionMissingFiles() As String()
        Get
            ' Returns a snapshot array, so files recorded afterwards do not appear in it.
            Return CType(excelCache.missingExcelFilesList.ToArray(GetType(String)), String())
        End Get
    End Property


    Public Shared Sub BeginTransaction()
        ' Do not start transaction if already in progress
        If excelCache.excelApp IsNot Nothing Then Return
        ' Missing files, the item count and the event are reset only when a new transaction really
        ' starts.
        excelCache.missingExcelFilesList.Clear()
        excelCache.transactionItemCount = 0
        excelCache.transactionCompleteEvent.Reset()
        Try
            ' GetObject with no path attaches to a running Excel; if none is running it throws and
            ' a new instance is created instead.
            excelCache.excelApp = GetObject(, "Excel.Application")
        Catch ex As Exception
            Try
                excelCache.excelApp = CreateObject("Excel.Application")
                excelCache.instanceCreated = True
            Catch
                ' excelApp stays Nothing, so no transaction is active and a later lookup calls
                ' BeginTransaction again.
                Return
            End Try
        End Try
    End Sub
    Public Shared Sub StartTransactionItem()
        ' The following code increments instance variable count
        Interlocked.Increment(excelCache.transactionItemCount)
    End Sub
    Private Sub ReleaseTransactionItem()
        ' This code decrement instance variable count
        ' If we are back at zero, set the event to signal free hand
        Interlocked.Decrement(transactionItemCount)
        ' At zero or below the event is set, which releases the wait in EndTransaction.
        If (transactionItemCount <= 0) Then
            transactionCompleteEvent.Set()
        End If
    End Sub

    Public Shared Function RetrieveExcelRange(ByVal fileName As String, ByVal sheetName As String, ByVal range As String,
                                              ByVal translator As iTranslator, ByVal options As ImportOptions) As ParameterArray
        Dim returnValue As ParameterArray = excelCache.ProcessExcelQuery(fileName, sheetName, range, translator, options)
        ' Releases one transaction item for each call, pairing with one StartTransactionItem.
        excelCache.ReleaseTransactionItem()
        Return returnValue
    End Function

    Private Function ProcessExcelQuery(ByVal fileName As String, ByVal sheetName As String, ByVal range As String,
                                       ByVal translator As iTranslator, ByVal options As ImportOptions) As ParameterArray
        Dim retArray As New ParameterArray
        ' A file found missing earlier returns an empty array without touching Excel.
        If excelCache.missingExcelFilesList.Contains(fileName) Then Return retArray
        Dim singleQuery As Boolean = False
        ' Outside a transaction the lookup opens its own and marks singleQuery so it is ended
        ' below.
        If excelCache.excelApp Is Nothing Then
            BeginTransaction()
            StartTransactionItem()
            singleQuery = True
        End If
        ' The active workbook and sheet are shared, so one lookup at a time uses them.
        Monitor.Enter(openExcelWorkbooks.SyncRoot)
        ' Starts True so that when LoadExcelFile throws, the catch does not close a workbook this
        ' lookup never opened.
        Dim excelWasAlreadyOpen As Boolean = True
        Try
            excelWasAlreadyOpen = LoadExcelFile(fileName)
            ' LoadExcelFile has just activated or opened the workbook, so Worksheets refers to it.
            excelCache.excelApp.Worksheets(sheetName).Activate()
            Dim tempRange = excelCache.excelApp.ActiveSheet.Range(range)
            ' Only the first column of the range is read, with translation on.
            retArray = ProcessRange(tempRange, 1, True, translator, options)
            ' A workbook opened for a lone query is closed at once; one opened in a transaction is
            ' kept in the table so later lookups reuse it and EndTransaction closes it. A workbook
            ' that was already open is left alone in both cases.
            If singleQuery And Not excelWasAlreadyOpen Then
                excelCache.excelApp.ActiveWorkbook.Close()
            ElseIf Not excelWasAlreadyOpen Then
                If Not excelCache.openExcelWorkbooks.Contains(excelCache.excelApp.ActiveWorkbook.FullName) Then
                    excelCache.openExcelWorkbooks.Add(excelCache.excelApp.ActiveWorkbook.FullName, excelCache.excelApp.ActiveWorkbook)
                End If
            End If
        Catch ex As Exception
            ' Errors are only written to the console; the caller gets an empty array unless the
            ' range was already read.
            Console.WriteLine(ex.ToString)
            ' A workbook opened for this lookup is not left open when its sheet or range fails.
            If Not excelWasAlreadyOpen Then excelCache.excelApp.ActiveWorkbook.Close()
        Finally
            Monitor.Exit(openExcelWorkbooks.SyncRoot)
        End Try
        If singleQuery Then
            ReleaseTransactionItem()
            EndTransaction()
        End If
        Return retArray
    End Function
    Public Shared Sub EndTransaction()
        ' Waits up to 10000 ms for outstanding items; after the timeout it goes on and closes
        ' workbooks anyway.
        excelCache.transactionCompleteEvent.WaitOne(10000, True)
        Dim excelIterator As IEnumerator = excelCache.openExcelWorkbooks.Keys.GetEnumerator
        While excelIterator.MoveNext
            ' A failing Close is ignored so the remaining workbooks are still closed.
            Try
                excelCache.openExcelWorkbooks(excelIterator.Current).Close()
            Catch
            End Try
        End While
        excelCache.openExcelWorkbooks.Clear()
        If excelCache.instanceCreated Then excelCache.excelApp.Quit()
        excelCache.instanceCreated = False
        excelCache.excelApp = Nothing
    End Sub

    ''' <summary>
    ''' Sets ModifiedDate to the current time when the object is a Rule; any other object is left
    ''' unchanged.
    ''' </summary>
    Private Shared Sub setRuleModifiedDateProc(ByVal ruleObject As Object)
        If TypeOf (ruleObject) Is Rule Then
            Dim myRule As Rule = DirectCast(ruleObject, Rule)
            myRule.ModifiedDate = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Reads one column, rows 1 to Rows.Count. Blank handling follows
    ''' options.BlankCellProcessing. Skip adds nothing, so the result can be
    ''' shorter than the range.
    ''' </summary>
    Public Shared Function ProcessRange(ByVal excelRange As Object, ByVal column As Integer, ByVal translate As Boolean,
                                        ByVal translator As iTranslator, ByVal options As ImportOptions) As ParameterArray
        ' Loop thru elements in range
        Dim element As Object
        Dim retVal As New ParameterArray
        ' Rows are counted from the top of the range, so row 1 is its first row, not sheet row 1.
        For i01 As Integer = 1 To excelRange.Rows.Count
            element = ProcessContent(excelRange, i01, column, translator, options)
            If element Is Nothing Then
                Select Case options.BlankCellProcessing
                    Case ExcelDataCache.ImportOptions.BlankCellProcessingOptions.ImportAsIs
                        ' The SGNull placeholder keeps result positions aligned with the range
                        ' rows; ReplaceWithZeroes does the same with 0.
                        retVal.Add(New SGNull(True))
                    Case ExcelDataCache.ImportOptions.BlankCellProcessingOptions.ReplaceWithZeroes
                        retVal.Add(0)
                    Case Else
                        'do nothing
                End Select
            Else
                ' If row is not null process row
                If translate Then
                    ' The converted cell text from ProcessContent is passed through the
                    ' translator.
                    retVal.Add(translator.TranslateAssignment(element.ToString))
                Else
                    retVal.Add(element)
                End If
            End If
        Next i01
        Return retVal
    End Function

    ''' <summary>
    ''' Dates become "#" plus their text; a string starting with "_" gets a "V" prefix and is quoted
    ''' unless TreatStringCellsAsVariables is set, so "_x" becomes "'V_x'" by default. Other types
    ''' pass unchanged, and any exception gives Nothing, which ProcessRange handles as a blank cell.
    ''' </summary>
    Public Shared Function ProcessContent(ByVal excelRange As Object, ByVal row As Integer, ByVal column As Integer,
                                          ByVal translator As iTranslator, ByVal options As ImportOptions) As Object
        Dim retVal As Object = Nothing
        Try
            retVal = excelRange.Cells(row, column).Value
            If TypeOf (retVal) Is DateTime Then
                retVal = "#" + retVal.ToString
            ElseIf TypeOf (retVal) Is String Then
                If retVal.Chars(0) = "_"c Then retVal = retVal.ToString.Insert(0, "V")
                If Not (options.TreatStringCellsAsVariables) Then retVal = "'" + retVal.ToString + "'"
                'Process Operators in Excel value
                If options.ReplaceOperators Then retVal = translator.ReplaceOperators(retVal)
            End If
        Catch ex As Exception
            retVal = Nothing
        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' A zeroed instance means no operator replacement, strings quoted, and blanks imported as
    ''' SGNull, because ImportAsIs is the first enum member.
    ''' </summary>
    Structure ImportOptions
        Dim ReplaceOperators As Boolean
        Dim TreatStringCellsAsVariables As Boolean
        Dim BlankCellProcessing As BlankCellProcessingOptions
        Enum BlankCellProcessingOptions
            ImportAsIs
            ReplaceWithZeroes
            Skip
        End Enum
    End Structure

    ''' <summary>
    ''' Returns True when the workbook was already open in Excel and has been activated, False when
    ''' it was opened here. A missing file is recorded and FileNotFoundException thrown, which
    ''' ProcessExcelQuery catches.
    ''' </summary>
    Private Function LoadExcelFile(ByVal fileName As String) As Boolean
        If fileName Is Nothing Then Throw New ArgumentNullException("fileName")
        Dim workbookName As String = fileName
        If Not File.Exists(workbookName) Then
            If Not excelCache.missingExcelFilesList.Contains(workbookName) Then
                excelCache.missingExcelFilesList.Add(workbookName)
            End If
            Throw New FileNotFoundException()
        End If
        Dim sameWorkbook As Boolean = False
        ' Monitor is reentrant, so taking this lock while ProcessExcelQuery holds it on the same
        ' thread does not block.
        Monitor.Enter(openExcelWorkbooks.SyncRoot)
        Try
            ' Check if the given file is already opened.
            Dim i01 As Integer
            For i01 = 1 To excelCache.excelApp.Workbooks.Count
                Dim openedWorkbookName As String = excelCache.excelApp.Workbooks(i01).FullName
                ' Compares full names case-insensitively, so fileName must name the workbook by
                ' the same full path Excel reports.
                If String.Compare(workbookName, openedWorkbookName, True) = 0 Then
                    ' Set focus
                    excelCache.excelApp.Workbooks(i01).Activate()
                    sameWorkbook = True
                End If
            Next i01
            ' Open it, if it's not opened already.
            If Not sameWorkbook Then excelCache.excelApp.Workbooks.Open(workbookName)
        Finally
            Monitor.Exit(openExcelWorkbooks.SyncRoot)
        End Try
        Return sameWorkbook
    End Function
End Class
