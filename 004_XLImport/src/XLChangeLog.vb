' Keeps an ordered, in-memory list of workbook change events (sheet additions, saves, outside
' changes and range inserts or deletes) and answers queries over it. XLChangeLog holds the entries
' in the order they were added. Every filter builds a new XLChangeLog that holds the same item
' objects, so filters can be chained, as the date-plus-sheet and date-plus-type overloads do.
' Append loads entries from a worksheet laid out in four-column blocks. XLChangeLogItem turns each
' entry's stored text into a range object through a FormulaTranslator and caches the result.
Imports Microsoft.Office.Interop.Excel
Imports CommonClasses
Public Class XLChangeLog
    ''' <summary>
    ''' Entries in the order they were added. The backward searches in the GetLast methods treat the
    ''' highest index as the newest event and never look at LogDate.
    ''' </summary>
    Private _Log As ArrayList
    Public Sub New()
        MyBase.New()
        _Log = New ArrayList
    End Sub
    ''' <summary>
    ''' Reading an index past the end gives Nothing, and writing to one is ignored. The list
    ''' therefore never grows through this property; Add is the way to append.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As XLChangeLogItem
        Get
            If Index <= _Log.Count - 1 Then Return CType(_Log.Item(Index), XLChangeLogItem)
            Return Nothing
        End Get
        Set(ByVal Value As XLChangeLogItem)
            If Index <= _Log.Count - 1 Then _Log.Item(Index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list rather than a copy, so changes made through it show up in this log.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Return _Log
        End Get
    End Property

    Public Sub Add(ByVal Item As XLChangeLogItem)
        _Log.Add(Item)
    End Sub
    ''' <summary>
    ''' Both bounds are inclusive, so an entry stamped exactly at StartDate or EndDate is kept. The
    ''' new log shares the item objects with this one.
    ''' </summary>
    Public Function GetItemsBetween(ByVal StartDate As Date, ByVal EndDate As Date) As XLChangeLog
        Dim CL As New XLChangeLog
        For Each itm As XLChangeLogItem In _Log
            If itm.LogDate >= StartDate And itm.LogDate <= EndDate Then CL.Add(itm)
        Next
        Return CL
    End Function
    ''' <summary>
    ''' Filters by date first, then runs the sheet-name test on the smaller result.
    ''' </summary>
    Public Function GetItemsforSheet(ByVal SheetName As String, ByVal StartDate As Date, ByVal EndDate As Date) As XLChangeLog
        Dim CL As XLChangeLog = GetItemsBetween(StartDate, EndDate)
        Return CL.GetItemsforSheet(SheetName)
    End Function

    ''' <summary>
    ''' Keeps range insert and delete entries of all six kinds whose date falls inclusively in the
    ''' range. Save, sheet and outside-change entries are dropped.
    ''' </summary>
    Public Function GetInsertDeleteItems(ByVal StartDate As Date, ByVal EndDate As Date) As XLChangeLog
        Dim CL As New XLChangeLog
        For Each itm As XLChangeLogItem In _Log
            If itm.LogDate >= StartDate And itm.LogDate <= EndDate And (itm.LogEntry = XLChangeLogItem.LogEntryType.DeleteRange Or itm.LogEntry = XLChangeLogItem.LogEntryType.DeleteRangeLeft Or itm.LogEntry = XLChangeLogItem.LogEntryType.DeleteRangeUp _
                                                Or itm.LogEntry = XLChangeLogItem.LogEntryType.InsertRange Or itm.LogEntry = XLChangeLogItem.LogEntryType.InsertRangeDown Or itm.LogEntry = XLChangeLogItem.LogEntryType.InsertRangeRight) Then CL.Add(itm)
        Next
        Return CL
    End Function
    ''' <summary>
    ''' Calling toObject caches the translated object on each item, so the translator passed on the
    ''' first call decides the result for later calls too. Non-range entries come back as their raw
    ''' text, which is not an XLCellRef, so they are skipped without a separate type check.
    ''' </summary>
    Public Function GetInsertDeleteItemsContaining(ByVal CR As XLCellRef, ByVal _Translator As FormulaTranslator) As XLChangeLog
        Dim CL As New XLChangeLog
        For Each itm As XLChangeLogItem In _Log
            If TypeOf itm.toObject(_Translator) Is XLCellRef Then
                Dim XR As XLCellRef = CType(itm.toObject(_Translator), XLCellRef)
                If XR.ContainsCell(CR) Then CL.Add(itm)
            End If
        Next
        Return CL
    End Function

    ''' <summary>
    ''' A plain, case-sensitive substring test on the entry text. A search for Sheet1 also matches
    ''' text that names Sheet10.
    ''' </summary>
    Public Function GetItemsforSheet(ByVal SheetName As String) As XLChangeLog
        Dim CL As New XLChangeLog
        For Each itm As XLChangeLogItem In _Log
            If itm.LogValue.Contains(SheetName) Then CL.Add(itm)
        Next
        Return CL
    End Function
    Public Function GetAllType(ByVal T As XLChangeLogItem.LogEntryType, ByVal StartDate As Date, ByVal EndDate As Date) As XLChangeLog
        Dim CL As XLChangeLog = GetItemsBetween(StartDate, EndDate)
        Return CL.GetAllType(T)
    End Function
    ''' <summary>
    ''' Exact match on entry type, so directional variants such as InsertRangeDown do not match
    ''' InsertRange.
    ''' </summary>
    Public Function GetAllType(ByVal T As XLChangeLogItem.LogEntryType) As XLChangeLog
        Dim CL As New XLChangeLog
        For Each itm As XLChangeLogItem In _Log
            If itm.LogEntry = T Then CL.Add(itm)
        Next
        Return CL
    End Function

    ''' <summary>
    ''' Scans back from the newest entry. The loop stops at index 0 without testing it, so the check
    ''' after the loop covers that entry. With an empty log n is -1 and Nothing comes back. Example:
    ''' types Save, AddSheet, Save, InsertRange with T = Save stop at index 2 and return that entry.
    ''' </summary>
    Public Function GetLastOf(ByVal T As XLChangeLogItem.LogEntryType) As XLChangeLogItem
        Dim n As Integer = _Log.Count - 1
        While n > 0 AndAlso _Log(n).logentry <> T
            n -= 1
        End While
        If n >= 0 AndAlso _Log(n).logentry = T Then
            Return CType(_Log(n), XLChangeLogItem)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stops at the newest entry of either type and returns it only when it is of type T, so a T2
    ''' entry after the last T hides it. Example: Save then SaveAs, with T = Save and T2 = SaveAs,
    ''' stops at SaveAs and returns Nothing.
    ''' </summary>
    Public Function GetLastOf(ByVal T As XLChangeLogItem.LogEntryType, ByVal T2 As XLChangeLogItem.LogEntryType) As XLChangeLogItem
        Dim n As Integer = _Log.Count - 1
        ' An empty log has to leave here, because the loop condition reads _Log(n) before it tests
        ' n.
        If n < 0 Then Return Nothing
        While Not (_Log(n).logentry = T Or _Log(n).logentry = T2 Or n <= 0)
            n -= 1
        End While
        If _Log(n).logentry = T Then
            Return CType(_Log(n), XLChangeLogItem)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Finds the newest entry that is a Save, SaveAs or OutsideChange; SaveBKU entries are passed
    ''' over. When the scan reaches index 0 without a match, the final test rejects that entry and
    ''' Nothing comes back.
    ''' </summary>
    Public Function GetLastSaveEvent() As XLChangeLogItem
        Dim n As Integer = _Log.Count - 1
        If n < 0 Then Return Nothing
        While Not (_Log(n).logentry = XLChangeLogItem.LogEntryType.Save Or _Log(n).logentry = XLChangeLogItem.LogEntryType.SaveAs Or _Log(n).logentry = XLChangeLogItem.LogEntryType.OutsideChange Or n <= 0)
            n -= 1
        End While
        If _Log(n).logentry = XLChangeLogItem.LogEntryType.Save Or _Log(n).logentry = XLChangeLogItem.LogEntryType.SaveAs Or _Log(n).logentry = XLChangeLogItem.LogEntryType.OutsideChange Then
            Return CType(_Log(n), XLChangeLogItem)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Only plain InsertRange entries count here, and ContainsCell also answers False for the
    ''' directional insert kinds.
    ''' </summary>
    Public Function isInserted(ByVal CellRef As XLCellRef) As Boolean
        For Each itm As XLChangeLogItem In Me.Items
            If itm.LogEntry = XLChangeLogItem.LogEntryType.InsertRange AndAlso itm.ContainsCell(CellRef) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only plain DeleteRange entries count; the directional delete kinds are never matched.
    ''' </summary>
    Public Function isDeleted(ByVal CellRef As XLCellRef) As Boolean
        For Each itm As XLChangeLogItem In Me.Items
            If itm.LogEntry = XLChangeLogItem.LogEntryType.DeleteRange AndAlso itm.ContainsCell(CellRef) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Reads entries from a sheet made of blocks of four columns in the order date, type, text,
    ''' user, which matches the string constructor. There is one spare column between blocks, and
    ''' data starts at row 2 in every block.
    ''' </summary>
    Public Sub Append(ByVal WS As XLSheet)
        Dim col As Integer = 1
        Dim XC As XLCell
        Dim Row As Integer = 2
        XC = WS(Row, col)
        ' A block whose row-2 date cell is blank ends the whole load. Columns 1, 6, 11 and so on
        ' are checked, up to column 250.
        While Not (col >= 250 Or (XC Is Nothing OrElse XC.isBlank))
            ' Rows are read downward until the first blank cell in the block's date column, or row
            ' 65536. Only that column is tested for blanks; the other three are read straight
            ' through Data.ToString.
            While Not (Row >= 65536 Or (XC Is Nothing OrElse XC.isBlank))
                ' The string constructor runs the date text through Date.Parse, so a cell that
                ' does not parse throws here. The load then stops part-way, with the earlier rows
                ' already added.
                Dim _Itm As New XLChangeLogItem(WS(Row, col).Data.ToString, WS(Row, col + 1).Data.ToString, WS(Row, col + 2).Data.ToString, WS(Row, col + 3).Data.ToString)
                Me.Add(_Itm)
                Row += 1
                XC = WS(Row, col)
            End While
            ' Resets to row 2 for the next block, five columns to the right.
            Row = 2
            col += 5
            XC = WS(Row, col)
        End While
    End Sub
    ''' <summary>
    ''' Treats a Range whose value is Nothing, or whose text is empty, as blank.
    ''' </summary>
    Private Function isBlankCell(ByVal R As Range) As Boolean
        If R.Value Is Nothing OrElse R.Value.ToString = "" Then Return True
        Return False
    End Function
End Class

''' <summary>
''' One log entry: a date, a type, the text and the user, plus an object translated from the text
''' and cached.
''' </summary>
Public Class XLChangeLogItem
    Public Enum LogEntryType
        AddSheet
        Save
        SaveAs
        SaveBKU
        InsertRange
        DeleteRange
        OutsideChange
        InsertRangeDown
        InsertRangeRight
        DeleteRangeUp
        DeleteRangeLeft
    End Enum
    ''' <summary>
    ''' Each type maps to its own name, the same text LogTypefmString accepts, so a round trip
    ''' through TypeString keeps the type.
    ''' </summary>
    Private Function LogTypetoString(ByVal LE As LogEntryType) As String
        Select Case LE
            Case LogEntryType.AddSheet
                Return "AddSheet"
            Case LogEntryType.DeleteRange
                Return "DeleteRange"
            Case LogEntryType.InsertRange
                Return "InsertRange"
            Case LogEntryType.OutsideChange
                Return "OutsideChange"
            Case LogEntryType.Save
                Return "Save"
            Case LogEntryType.SaveAs
                Return "SaveAs"
            Case LogEntryType.SaveBKU
                Return "SaveBKU"
            Case LogEntryType.InsertRangeDown
                Return "InsertRangeDown"
            Case LogEntryType.InsertRangeRight
                Return "InsertRangeRight"
            Case LogEntryType.DeleteRangeLeft
                Return "DeleteRangeLeft"
            Case LogEntryType.DeleteRangeUp
                Return "DeleteRangeUp"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Text that matches no Case returns the enum's default value, AddSheet.
    ''' </summary>
    Private Function LogTypefmString(ByVal LES As String) As LogEntryType
        Select Case LES
            Case "AddSheet"
                Return LogEntryType.AddSheet
            Case "DeleteRange"
                Return LogEntryType.DeleteRange
            Case "InsertRange"
                Return LogEntryType.InsertRange
            Case "OutsideChange"
                Return LogEntryType.OutsideChange
            Case "Save"
                Return LogEntryType.Save
            Case "SaveAs"
                Return LogEntryType.SaveAs
            Case "SaveBKU"
                Return LogEntryType.SaveBKU
            Case "InsertRangeDown"
                Return LogEntryType.InsertRangeDown
            Case "InsertRangeRight"
                Return LogEntryType.InsertRangeRight
            Case "DeleteRangeUp"
                Return LogEntryType.DeleteRangeUp
            Case "DeleteRangeLeft"
                Return LogEntryType.DeleteRangeLeft
        End Select
    End Function

    ''' <summary>
    ''' New entries count as AddSheet until a type is set.
    ''' </summary>
    Private _LEType As LogEntryType = LogEntryType.AddSheet
    Private _LogDate As Date
    Private _LogText As String
    Private _LogUser As String
    Private _Trans As FormulaTranslator
    ''' <summary>
    ''' Cache filled by toObject or ContainsCell. It is not cleared when LogEntry or LogValue
    ''' changes, so it can fall out of step with them.
    ''' </summary>
    Private _Obj As Object
    Public Property LogEntry() As LogEntryType
        Get
            Return _LEType
        End Get
        Set(ByVal Value As LogEntryType)
            _LEType = Value
        End Set
    End Property
    Public Property LogDate() As Date
        Get
            Return _LogDate
        End Get
        Set(ByVal Value As Date)
            _LogDate = Value
        End Set
    End Property
    Public Property LogValue() As String
        Get
            Return _LogText
        End Get
        Set(ByVal Value As String)
            _LogText = Value
        End Set
    End Property
    Public Property LogUser() As String
        Get
            Return _LogUser
        End Get
        Set(ByVal Value As String)
            _LogUser = Value
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        _Trans = Nothing
        _Obj = Nothing
    End Sub
    Public Sub New(ByVal _Date As Date, ByVal _Type As LogEntryType, ByVal _Value As String, ByVal _User As String)
        MyBase.New()
        _Trans = Nothing
        _Obj = Nothing
        Me._LogDate = _Date
        Me._LEType = _Type
        Me._LogText = _Value
        Me._LogUser = _User
    End Sub

    ''' <summary>
    ''' Used by XLChangeLog.Append with cell text. Date.Parse reads the date using the current
    ''' culture, and type text it does not recognise becomes AddSheet.
    ''' </summary>
    Public Sub New(ByVal _Date As String, ByVal _Type As String, ByVal _Value As String, ByVal _User As String)
        MyBase.New()
        _Trans = Nothing
        _Obj = Nothing
        Me._LogDate = Date.Parse(_Date)
        Me._LEType = LogTypefmString(_Type)
        Me._LogText = _Value
        Me._LogUser = _User
    End Sub

    Public Property TypeString() As String
        Get
            Return LogTypetoString(Me._LEType)
        End Get
        Set(ByVal Value As String)
            Me._LEType = LogTypefmString(Value)
        End Set
    End Property
    ''' <summary>
    ''' Translation happens only on the first call; later calls return the cached object whatever
    ''' translator they pass. Entries of the six insert and delete kinds go through
    ''' FixInvalidRangeNames and TranslateExpression. Every other kind returns the entry text
    ''' itself.
    ''' </summary>
    Default Public ReadOnly Property toObject(ByVal _Translator As FormulaTranslator) As Object
        Get
            If _Obj Is Nothing Then
                Select Case Me._LEType
                    Case LogEntryType.InsertRange, LogEntryType.DeleteRange, LogEntryType.InsertRangeDown, LogEntryType.InsertRangeRight, LogEntryType.DeleteRangeUp, LogEntryType.DeleteRangeLeft
                        _Obj = _Translator.TranslateExpression(FixInvalidRangeNames(_LogText))

                    Case Else
                        _Obj = _LogText
                End Select
            End If
            Return _Obj
        End Get
    End Property

    ''' <summary>
    ''' Adds a missing leading quote when the first quote in the text sits just before the "!".
    ''' Example: My Sheet'!A1 becomes 'My Sheet'!A1. Text that already starts with a quote, or has
    ''' no "!", comes back unchanged.
    ''' </summary>
    Private Function FixInvalidRangeNames(ByVal T As String) As String
        If T.Substring(0, 1) <> "'" Then
            Dim n As Integer = T.IndexOf("!")
            If n > 0 And T.IndexOf("'") = n - 1 Then
                Return "'" & T
            Else
                Return T
            End If
        Else
            Return T
        End If
    End Function

    ''' <summary>
    ''' Only plain InsertRange and DeleteRange entries are tested. A cell-reference entry defers to
    ''' XLCellRef.ContainsCell. A named-range entry matches when the cell carries a non-empty name
    ''' equal to the range's name.
    ''' </summary>
    Public Function ContainsCell(ByVal CR As XLCellRef) As Boolean
        'returns true if Cell Ref is in a Range object 
        If _LEType = LogEntryType.DeleteRange Or _LEType = LogEntryType.InsertRange Then
            ' Reuses the object cached by toObject when there is one. When it has to translate
            ' here, the text does not pass through FixInvalidRangeNames first.
            If _Obj Is Nothing Then _Obj = _Trans.TranslateExpression(_LogText)
            If TypeOf _Obj Is XLCellRef Then
                Dim cr2 As XLCellRef = CType(_Obj, XLCellRef)
                Return cr2.ContainsCell(CR)
            ElseIf TypeOf _Obj Is XLRangeName Then
                If CR.RangeName = "" Then Return False
                Dim RN As XLRangeName = CType(_Obj, XLRangeName)
                If RN.RangeName = CR.RangeName Then Return True Else Return False
            End If
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads and writes the same field as LogDate.
    ''' </summary>
    Public Property ObDate() As Date
        Get
            Return Me._LogDate
        End Get
        Set(ByVal Value As Date)
            Me._LogDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Numeric code for the type. The codes run 1 to 11 and do not follow the enum's declared
    ''' order: DeleteRange, for example, is 2 here but fifth in the enum. The setter ignores numbers
    ''' outside 1 to 11 and leaves the type unchanged.
    ''' </summary>
    Public Property ObType() As Integer
        Get
            Select Case Me._LEType
                Case LogEntryType.AddSheet
                    Return 1
                Case LogEntryType.DeleteRange
                    Return 2
                Case LogEntryType.InsertRange
                    Return 3
                Case LogEntryType.OutsideChange
                    Return 4
                Case LogEntryType.Save
                    Return 5
                Case LogEntryType.SaveAs
                    Return 6
                Case LogEntryType.SaveBKU
                    Return 7
                Case LogEntryType.DeleteRangeLeft
                    Return 8
                Case LogEntryType.DeleteRangeUp
                    Return 9
                Case LogEntryType.InsertRangeDown
                    Return 10
                Case LogEntryType.InsertRangeRight
                    Return 11
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal Value As Integer)
            Select Case Value
                Case 1
                    Me._LEType = LogEntryType.AddSheet
                Case 2
                    Me._LEType = LogEntryType.DeleteRange
                Case 3
                    Me._LEType = LogEntryType.InsertRange
                Case 4
                    Me._LEType = LogEntryType.OutsideChange
                Case 5
                    Me._LEType = LogEntryType.Save
                Case 6
                    Me._LEType = LogEntryType.SaveAs
                Case 7
                    Me._LEType = LogEntryType.SaveBKU
                Case 8
                    Me._LEType = LogEntryType.DeleteRangeLeft
                Case 9
                    Me._LEType = LogEntryType.DeleteRangeUp
                Case 10
                    Me._LEType = LogEntryType.InsertRangeDown
                Case 11
                    Me._LEType = LogEntryType.InsertRangeRight
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Reading shifts each character code of the text up by 11, and the setter shifts it down by
    ''' 11. Writing back a value read here therefore restores the original. Example: "A" (65) reads
    ''' as "L" (76).
    ''' </summary>
    Public Property ObValue() As String
        Get
            Return Me.ObfuscateString(Me._LogText)
        End Get
        Set(ByVal Value As String)
            Me._LogText = DeObfuscateString(Value)
        End Set
    End Property
    ''' <summary>
    ''' Applies the same shift of 11 to the user name, in both directions.
    ''' </summary>
    Public Property ObUser() As String
        Get
            Return Me.ObfuscateString(Me._LogUser)
        End Get
        Set(ByVal Value As String)
            Me._LogUser = DeObfuscateString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Builds the result by appending one shifted character at a time.
    ''' </summary>
    Private Function ObfuscateString(ByVal S As String) As String
        Dim s2 As String = ""
        Dim c As Char
        For count As Integer = 0 To S.Length - 1
            c = S.Chars(count)
            s2 &= Chr(Asc(c) + 11)
        Next
        Return s2
    End Function
    Private Function DeObfuscateString(ByVal Field As String) As String
        Dim S As String = ""
        Dim n As Integer = Field.Length
        Dim C As Char
        For count As Integer = 0 To n - 1
            C = Field(count)
            S &= Chr(Asc(C) - 11)
        Next
        Return S
    End Function

End Class
