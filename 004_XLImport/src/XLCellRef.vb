' Holds a worksheet reference (a single cell, a rectangle, a whole row or column, or a named
' range), optionally qualified by file and sheet and tied to a Parent that is an XLCell or an
' XLRangeName. The Parent supplies context: relative addresses are turned into absolute ones
' through a parent cell, and the file and sheet are found through it when File or Sheet is empty.
' The text properties render the reference as address strings. toCell resolves it against the
' loaded XLFile and XLSheet into a cell or an ArrayList of cells. Match and ContainsCell compare
' two references after resolving file, sheet and absolute positions. A named reference stores its
' name on StartAddress and short-circuits most of these paths.
#Region " New Class Cell_ref "

''' <summary>
''' The form is read from the addresses. A non-empty RangeName makes it a named reference, an
''' absolute column of -1 a whole row, an absolute row of -1 a whole column, and a set EndCell a
''' range; otherwise it is a single cell.
''' </summary>
Public Class XLCellRef

#Region "Properties"
    ''' <summary>
    ''' First corner of the reference; for a named reference it also carries the name in its
    ''' RangeName.
    ''' </summary>
    Private StartCell As XLAddress = Nothing
    ''' <summary>
    ''' Second corner; Nothing means there is no explicit end, which isCell requires, and EndAddress
    ''' then falls back to StartCell.
    ''' </summary>
    Private EndCell As XLAddress = Nothing
    Private lclFile As String = String.Empty
    Private lclSheet As String = String.Empty
    ''' <summary>
    ''' Context object; the code here only acts on an XLCell or an XLRangeName, and relative
    ''' addresses are resolved against an XLCell parent.
    ''' </summary>
    Private lclParent As Object = Nothing

#Region "Constructors"

    ''' <summary>
    ''' Leaves StartCell Nothing, so StartAddress must be set before RangeName, isWholeRow,
    ''' AddressString or any other member that reads it is used.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Addr As XLAddress)
        StartCell = Addr
    End Sub

    Public Sub New(ByVal _Sheet As String, ByVal Addr As XLAddress)
        StartCell = Addr

        Sheet = _Sheet
    End Sub

    Public Sub New(ByVal _File As String, ByVal _Sheet As String, ByVal Addr As XLAddress)
        StartCell = Addr
        Sheet = _Sheet
        File = _File
    End Sub

    ''' <summary>
    ''' Passing an end address, even one equal to the start, sets EndCell and so makes isCell False;
    ''' pass only a start for a single cell.
    ''' </summary>
    Public Sub New(ByVal StartAddr As XLAddress, ByVal EndAddr As XLAddress)
        StartCell = StartAddr
        EndCell = EndAddr
    End Sub

    Public Sub New(ByVal _Sheet As String, ByVal StartAddr As XLAddress, ByVal EndAddr As XLAddress)
        StartCell = StartAddr
        EndCell = EndAddr
        Sheet = _Sheet
    End Sub

    Public Sub New(ByVal _File As String, ByVal _Sheet As String, ByVal StartAddr As XLAddress, ByVal EndAddr As XLAddress)
        StartCell = StartAddr
        EndCell = EndAddr
        Sheet = _Sheet
        File = _File
    End Sub

    ''' <summary>
    ''' EndCell stays Nothing, so EndAddress returns the same XLAddress as StartAddress and both
    ''' assignments write one object; the name is what marks the reference as named.
    ''' </summary>
    Public Sub New(ByVal RngName As String)
        StartCell = New XLAddress()
        StartAddress.RangeName = RngName
        EndAddress.RangeName = RngName
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The constructors never set this, so the owner must assign it after construction for relative
    ''' resolution and file or sheet lookup to work.
    ''' </summary>
    Public Property Parent() As Object
        Get
            Return lclParent
        End Get
        Set(ByVal value As Object)
            lclParent = value
        End Set
    End Property

    ''' <summary>
    ''' For a named reference only the name is carried, and File and Sheet are not copied in that
    ''' branch. Otherwise new XLAddress objects are built from the row, the column and the relative
    ''' flags, so the copy shares no address object with the source. A whole row or column built
    ''' without an end gets its start copied in as an explicit end, and isCell stays False because
    ''' the whole-row or whole-column test already fails it.
    ''' </summary>
    Public ReadOnly Property Clone() As XLCellRef
        Get
            Dim newCell As XLCellRef = Nothing
            If RangeName <> "" Then
                newCell = New XLCellRef(RangeName)
            Else
                Dim newStartAddress As XLAddress = New XLAddress(StartAddress.Row, StartAddress.RelativeRow, StartAddress.Column, StartAddress.RelativeColumn)
                Dim newEndAddress As XLAddress = New XLAddress(EndAddress.Row, EndAddress.RelativeRow, EndAddress.Column, EndAddress.RelativeColumn)
                If isCell Then
                    newCell = New XLCellRef(File, Sheet, newStartAddress)
                Else
                    newCell = New XLCellRef(File, Sheet, newStartAddress, newEndAddress)
                End If
            End If
            ' The copy keeps the same Parent, so its relative addresses resolve against the same
            ' cell.
            newCell.Parent = Parent
            Return newCell
        End Get
    End Property

    ''' <summary>
    ''' Default property, so a reference can be indexed as ref(rows, cols). Only StartAddress is
    ''' moved, and the result is always built as a single cell, even when the source is a range. For
    ''' B2 (row 2, column 2), Offset(1, 2) gives row 3, column 4, that is D3. A named reference
    ''' yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property Offset(ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As XLCellRef
        Get
            If RangeName <> "" Then
                Offset = Nothing
            Else
                ' Cloned so that the additions below do not change this reference's own
                ' StartAddress.
                Dim newAddr As XLAddress = StartAddress.Clone
                newAddr.Row = newAddr.Row + RowOffset
                newAddr.Column = newAddr.Column + ColumnOffset
                Dim newCellRef As XLCellRef = New XLCellRef(File, Sheet, newAddr)
                newCellRef.Parent = Parent
                Offset = newCellRef
            End If

        End Get
    End Property
#End Region

    ''' <summary>
    ''' Empty means the reference lies in its Parent's file. A non-empty value makes GetFile and
    ''' GetSheet return Nothing, so toCell and toRangeName cannot resolve it.
    ''' </summary>
    Public Property File() As String
        Get
            Return lclFile
        End Get
        Set(ByVal value As String)
            lclFile = value
        End Set
    End Property

    ''' <summary>
    ''' Empty means the Parent's sheet; a name is looked up in the resolved file by GetSheet.
    ''' </summary>
    Public Property Sheet() As String
        Get
            Return lclSheet
        End Get
        Set(ByVal value As String)
            lclSheet = value
        End Set
    End Property

    Public Property StartAddress() As XLAddress
        Get
            Return StartCell
        End Get
        Set(ByVal value As XLAddress)
            StartCell = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to StartCell, so for a single cell both ends are the same object and the range
    ''' loops in toCell run once along each axis.
    ''' </summary>
    Public Property EndAddress() As XLAddress
        Get
            If EndCell Is Nothing Then
                Return StartCell
            Else
                Return EndCell
            End If
        End Get
        Set(ByVal value As XLAddress)
            EndCell = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike AddressStringA1, the sheet name is quoted whether or not it has spaces, and addresses
    ''' are written with XLAddress.toString rather than AddressA1. With File set, File and Sheet
    ''' share one pair of quotes, as in '[Book.xls]Data'!.
    ''' </summary>
    Public ReadOnly Property AddressString() As String
        Get
            If StartAddress.RangeName = "" Then
                Dim AddStr As String = ""
                If File <> "" Then
                    AddStr += "'" & "[" & File & "]" & Sheet & "'" & "!"
                ElseIf Sheet <> "" Then
                    AddStr += "'" & Sheet & "'" & "!"
                End If
                If isCell Then
                    AddStr += StartAddress.toString
                Else
                    AddStr += StartAddress.toString() & ":" & EndAddress.toString()
                End If
                Return AddStr
            Else
                Return StartAddress.RangeName
            End If
        End Get
    End Property

    ''' <summary>
    ''' The sheet name is quoted only when IndexOf finds a space past position 0. When Parent is an
    ''' XLCell, addresses are rendered through AddressA1(Cell), relative to that cell.
    ''' </summary>
    Public ReadOnly Property AddressStringA1() As String
        Get
            If StartAddress.RangeName = "" Then
                Dim AddStr As String = ""
                ' A file prefix is always quoted here; only a sheet on its own may go unquoted.
                If File <> "" Then
                    AddStr += "'" & "[" & File & "]" & Sheet & "'" & "!"
                ElseIf Sheet <> "" Then
                    If Sheet.IndexOf(" ") > 0 Then
                        AddStr += "'" & Sheet & "'" & "!"
                    Else
                        AddStr += Sheet & "!"
                    End If
                End If
                If Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLCell Then
                    Dim Cell As XLCell = Parent
                    If isCell Then
                        AddStr += StartAddress.AddressA1(Cell)
                    Else
                        AddStr += StartAddress.AddressA1(Cell) & ":" & EndAddress.AddressA1(Cell)
                    End If
                Else
                    If isCell Then
                        AddStr += StartAddress.AddressA1
                    Else
                        AddStr += StartAddress.AddressA1 & ":" & EndAddress.AddressA1
                    End If
                End If
                Return AddStr
            Else
                Return StartAddress.RangeName
            End If
        End Get
    End Property

    ''' <summary>
    ''' The sheet prefix comes from GetSheet rather than the Sheet field, so it is written only when
    ''' the sheet can be resolved. Without a parent cell the addresses fall back to
    ''' XLAddress.toString, not AddressA1.
    ''' </summary>
    Public ReadOnly Property AddressStringA1Long() As String
        Get
            If StartAddress.RangeName = "" Then
                Dim AddStr As String = ""
                If File <> "" Then
                    AddStr += "'" & "[" & File & "]" & Sheet & "'" & "!"
                Else
                    ' This local Sheet hides the Sheet property for the rest of the getter.
                    Dim Sheet As XLSheet = GetSheet()
                    If Sheet IsNot Nothing Then
                        If Sheet.SheetName.IndexOf(" ") > 0 Then
                            AddStr += "'" & Sheet.SheetName & "'" & "!"
                        Else
                            AddStr += Sheet.SheetName & "!"
                        End If
                    End If
                End If
                If Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLCell Then
                    Dim Cell As XLCell = Parent
                    If isCell Then
                        AddStr += StartAddress.AddressA1(Cell)
                    Else
                        AddStr += StartAddress.AddressA1(Cell) & ":" & EndAddress.AddressA1(Cell)
                    End If
                Else
                    If isCell Then
                        AddStr += StartAddress.toString
                    Else
                        AddStr += StartAddress.toString & ":" & EndAddress.toString
                    End If
                End If
                Return AddStr
            Else
                Return StartAddress.RangeName
            End If
        End Get
    End Property

    ''' <summary>
    ''' And and AndAlso share precedence and evaluate left to right, so this reads as (not a whole
    ''' column and not a whole row) and no EndCell.
    ''' </summary>
    Public ReadOnly Property isCell() As Boolean
        Get
            Return Not isWholeColumn And Not isWholeRow AndAlso EndCell Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Comparison binds tighter than Not, so Not applies to RelativeColumn alone: a whole row is an
    ''' absolute column set to -1.
    ''' </summary>
    Public ReadOnly Property isWholeRow() As Boolean
        Get
            Return Not StartAddress.RelativeColumn And StartAddress.Column = -1
        End Get
    End Property

    ''' <summary>
    ''' Mirror of isWholeRow: an absolute row of -1 covers every row of the column.
    ''' </summary>
    Public ReadOnly Property isWholeColumn() As Boolean
        Get
            Return Not StartAddress.RelativeRow And StartAddress.Row = -1
        End Get
    End Property

    ''' <summary>
    ''' Gives the same text as AddressStringA1.
    ''' </summary>
    Public ReadOnly Property toString() As String
        Get
            Return AddressStringA1()
        End Get
    End Property

    Public ReadOnly Property RangeName() As String
        Get
            Return StartAddress.RangeName
        End Get
    End Property

    ''' <summary>
    ''' The result type depends on the form. A single cell gives an XLCell or Nothing, and ranges,
    ''' rows and columns give an ArrayList. A named reference gives whatever XLFile.RangeName
    ''' returns, and an unresolvable sheet gives Nothing.
    ''' </summary>
    Public ReadOnly Property toCell() As Object
        Get
            ' The following implies that if the parent is a
            ' placeholder, the StartAddress and EndAddress are copy
            ' and paste links to cells in another file IF the file
            ' whether file name is specified

            If RangeName <> "" Then
                Return toRangeName
            End If

            If TypeOf (Parent) Is XLCell Then
                Dim FSheet As XLSheet
                Dim FCell As XLCell
                Dim newAddress As XLAddress
                ' Get the File containing the Parent
                FSheet = GetSheet()
                ' A missing sheet, which includes every reference with File set, ends the lookup
                ' with Nothing.
                If FSheet Is Nothing Then Return Nothing
                FCell = Parent
                If isCell Then
                    ' The parent cell turns relative row and column parts into sheet positions
                    ' before the lookup.
                    newAddress = StartAddress.toAbsoluteAddress(FCell)
                    Return FSheet.Cell(newAddress.Row, newAddress.Column)
                End If
                ' Nothing entries are kept, so the list count always equals the number of
                ' positions walked. Whole columns are walked column by column. Whole rows and
                ' rectangles are walked row by row, between the absolute start and end, so a
                ' range such as $A$1:A3 is walked whatever its relative flags.
                Dim AbsStart As XLAddress = StartAddress.toAbsoluteAddress(FCell)
                Dim AbsEnd As XLAddress = EndAddress.toAbsoluteAddress(FCell)
                Dim ColList As New ArrayList
                ' Columns are the outer loop, so the list runs down each column in turn: for B:C
                ' the order is B1 to Bn and then C1 to Cn, where n is FSheet.Rows.
                If isWholeColumn Then
                    For Col As Integer = AbsStart.Column To AbsEnd.Column
                        ' A whole column spans rows 1 to FSheet.Rows.
                        For Row As Integer = 1 To FSheet.Rows
                            Dim MyAddress As XLAddress = New XLAddress(Row, False, Col, False)
                            newAddress = MyAddress.toAbsoluteAddress(FCell)
                            Dim LclCell As XLCell = FSheet.Cell(newAddress.Row, newAddress.Column)
                            If LclCell Is Nothing Then
                                ColList.Add(LclCell)
                            Else
                                ' should it be added if blank??
                                ColList.Add(LclCell)
                            End If
                        Next
                    Next
                ElseIf isWholeRow Then
                    For Row As Integer = AbsStart.Row To AbsEnd.Row
                        For Column As Integer = 1 To FSheet.Columns
                            Dim MyAddress As XLAddress = New XLAddress(Row, False, Column, False)
                            newAddress = MyAddress.toAbsoluteAddress(FCell)
                            Dim LclCell As XLCell = FSheet.Cell(newAddress.Row, newAddress.Column)
                            If LclCell Is Nothing Then
                                ColList.Add(LclCell)
                            Else
                                ' should it be added if blank??
                                ColList.Add(LclCell)
                            End If
                        Next
                    Next

                Else
                    ' Row-major order: for B1:C2 the entries are B1, C1, B2, C2.
                    For Row As Integer = AbsStart.Row To AbsEnd.Row
                        For Column As Integer = AbsStart.Column To AbsEnd.Column
                            Dim MyAddress As XLAddress = New XLAddress(Row, False, Column, False)
                            newAddress = MyAddress.toAbsoluteAddress(FCell)
                            Dim LclCell As XLCell = FSheet.Cell(newAddress.Row, newAddress.Column)
                            If LclCell Is Nothing Then
                                ColList.Add(LclCell)
                            Else
                                ' should it be added if blank??
                                ColList.Add(LclCell)
                            End If
                        Next
                    Next
                End If
                Return ColList
            Else
                ' The Parent is a placeholder (Range Name)
                Dim NmFSheet As XLSheet
                Dim NmFName As XLRangeName
                Dim NewStart As XLAddress
                ' Get the File containing the Parent
                NmFSheet = GetSheet()
                If NmFSheet Is Nothing Then Return Nothing
                NmFName = Parent
                ' Any parent that is not an XLCell is handled as a range name here. Its addresses
                ' are used as stored, with no relative-to-absolute conversion, since there is no
                ' cell to measure from.
                If isCell Then
                    NewStart = StartAddress
                    Dim NmLclCell As XLCell = NmFSheet.Cell(NewStart.Row, NewStart.Column)
                    If NmLclCell Is Nothing Then
                        Return NmLclCell
                    Else
                        Return NmLclCell
                    End If
                ElseIf isWholeColumn Then
                    Dim NmColList As New ArrayList
                    For Col As Integer = StartAddress.Column To EndAddress.Column
                        For Row As Integer = 1 To NmFSheet.Rows
                            Dim NmAddress As XLAddress = New XLAddress(Row, False, Col, False)
                            Dim NmLclCell As XLCell = NmFSheet.Cell(NmAddress.Row, NmAddress.Column)
                            If NmLclCell Is Nothing Then
                                NmColList.Add(NmLclCell)
                            Else
                                NmColList.Add(NmLclCell)
                            End If
                        Next
                    Next
                    Return NmColList
                ElseIf isWholeRow Then
                    Dim NmRowList As New ArrayList
                    For Row As Integer = StartAddress.Row To EndAddress.Row
                        For Column As Integer = 1 To NmFSheet.Columns
                            Dim NmAddress As XLAddress = New XLAddress(Row, False, Column, False)
                            Dim NmLclCell As XLCell = NmFSheet.Cell(NmAddress.Row, NmAddress.Column)
                            If NmLclCell Is Nothing Then
                                NmRowList.Add(NmLclCell)
                            Else
                                NmRowList.Add(NmLclCell)
                            End If
                        Next
                    Next
                    Return NmRowList
                Else
                    Dim NmRangeList As New ArrayList
                    For Row As Integer = StartAddress.Row To EndAddress.Row
                        For Column As Integer = StartAddress.Column To EndAddress.Column
                            Dim NmAddress As XLAddress = New XLAddress(Row, False, Column, False)
                            Dim NmLclCell As XLCell = NmFSheet.Cell(NmAddress.Row, NmAddress.Column)
                            If NmLclCell Is Nothing Then
                                NmRangeList.Add(NmLclCell)
                            Else
                                NmRangeList.Add(NmLclCell)
                            End If
                        Next
                    Next
                    Return NmRangeList
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resolves the name through the file from GetFile, so it returns Nothing when File is set or
    ''' no parent file can be found.
    ''' </summary>
    Public ReadOnly Property toRangeName() As Object
        Get
            Dim FFile As XLFile
            FFile = GetFile()
            If FFile Is Nothing Then Return Nothing
            Return FFile.RangeName(RangeName)
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' A single cell or a named reference can only contain an exact match, so those cases defer to
    ''' Match with files and sheets compared and no relative mode. For ranges, both sides are made
    ''' absolute through their own parents before the bounds are compared. When CR is named, no
    ''' branch returns and the function yields Boolean's default False.
    ''' </summary>
    Public Function ContainsCell(ByVal CR As XLCellRef) As Boolean
        If isCell Or RangeName <> "" Then
            Return Match(CR, False, True, True)
        End If
        If CR.RangeName = "" Then
            If Not MatchFileName(CR) OrElse Not MatchSheetName(CR) Then
                Return False
            End If
            Dim AbsStAddr As XLAddress = GetAbsoluteAddress(Parent, StartAddress)
            Dim AbsEndAddr As XLAddress = GetAbsoluteAddress(Parent, EndAddress)
            Dim AbsStAddr_CR As XLAddress = GetAbsoluteAddress(CR.Parent, CR.StartAddress)
            Dim AbsEndAddr_CR As XLAddress = GetAbsoluteAddress(CR.Parent, CR.EndAddress)
            ' Only rows are compared here; columns are ignored for a whole row.
            If isWholeRow Then
                ' cel must be wholerow;  And Parent Sheets and Files must match
                Return AbsStAddr.Row <= AbsStAddr_CR.Row And AbsEndAddr.Row >= AbsEndAddr_CR.Row
            End If
            If isWholeColumn Then
                ' cel must be wholenColumn - anyt address i nthe Row is  in it;  Pparent Sheets and Files must match
                Return AbsStAddr.Column <= AbsStAddr_CR.Column And AbsEndAddr.Column >= AbsEndAddr_CR.Column
            Else
                ' Both of CR's corners must lie inside. For B2:D5 and C3, rows give 2<=3 and 5>=3
                ' and columns give 2<=3 and 4>=3, so the result is True.
                Return AbsStAddr.Row <= AbsStAddr_CR.Row And AbsEndAddr.Row >= AbsEndAddr_CR.Row And AbsStAddr.Column <= AbsStAddr_CR.Column And AbsEndAddr.Column >= AbsEndAddr_CR.Column
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts only through an XLCell parent; with any other parent, or none, the address is
    ''' returned unchanged and so is taken as already absolute.
    ''' </summary>
    Private Function GetAbsoluteAddress(ByVal _Parent As Object, ByVal CAddr As XLAddress) As XLAddress
        If CAddr Is Nothing Then Return Nothing
        ' REturn the Absolute Adress for the C:Addr
        '  If the CAddr is releative - ie - in an Excel FOrmula  or Vb6 prog (o MidSheet) Macro
        '  use the _Parent - that implies there is a range_name for the Macro, Form, Report
        '  or Cell Containing the Formula
        If TypeOf (_Parent) Is XLCell Then
            Dim MyParent As XLCell = _Parent
            Return CAddr.toAbsoluteAddress(MyParent)
        Else
            Return CAddr
        End If
    End Function

    ''' <summary>
    ''' Checks run in order. Named references match only on equal non-empty names; then file and
    ''' sheet are checked when asked; then a named CR fails against an unnamed reference. Relative
    ''' mode defers to isRelativeMatch, the only place RowOffset and ColOffset are used. Otherwise
    ''' each side's start and end are made absolute through its own parent cell, where it has one,
    ''' and compared with XLAddress.Equals.
    ''' </summary>
    Public Function Match(ByVal CR As XLCellRef, ByVal Relative As Boolean, ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean, Optional ByVal RowOffset As Integer = 0, Optional ByVal ColOffset As Integer = 0) As Boolean
        If CR Is Nothing Then Return False
        If RangeName <> "" Then
            Return CR.RangeName <> "" AndAlso RangeName = CR.RangeName
        End If
        If MatchFiles AndAlso Not MatchFileName(CR) Then Return False
        If MatchSheets AndAlso Not MatchSheetName(CR) Then Return False
        If CR.RangeName <> "" Then Return False
        If Relative Then
            Return isRelativeMatch(CR, RowOffset, ColOffset)
        End If

        If TypeOf (Parent) Is XLCell Then
            Dim Cell As XLCell = Parent
            If TypeOf CR.Parent Is XLCell Then
                Dim Cell_CR As XLCell = CR.Parent
                Dim Saddress As XLAddress = StartAddress.toAbsoluteAddress(Cell)
                Dim Saddress_CR As XLAddress = CR.StartAddress.toAbsoluteAddress(Cell_CR)
                Dim Eaddress As XLAddress = EndAddress.toAbsoluteAddress(Cell)
                Dim Eaddress_CR As XLAddress = CR.EndAddress.toAbsoluteAddress(Cell_CR)
                Return Saddress.Equals(Saddress_CR) And Eaddress.Equals(Eaddress_CR)
            Else
                Dim Saddress As XLAddress = StartAddress.toAbsoluteAddress(Cell)
                Dim Saddress_CR As XLAddress = CR.StartAddress
                Dim Eaddress As XLAddress = EndAddress.toAbsoluteAddress(Cell)
                Dim Eaddress_CR As XLAddress = CR.EndAddress
                Return Saddress.Equals(Saddress_CR) And Eaddress.Equals(Eaddress_CR)
            End If
        Else
            ' Any parent that is not a cell is taken as an XLRangeName, whose addresses are used
            ' as already absolute.
            Dim RngName As XLRangeName = Parent
            If TypeOf CR.Parent Is XLRangeName Then
                Dim Saddress As XLAddress = StartAddress
                Dim Eaddress As XLAddress = EndAddress
                Dim Saddress_CR As XLAddress = CR.StartAddress
                Dim Eaddress_CR As XLAddress = CR.EndAddress
                Return Saddress.Equals(Saddress_CR) And Eaddress.Equals(Eaddress_CR)
            Else
                Dim cell_CR As XLCell = CR.Parent
                Dim Saddress As XLAddress = StartAddress
                Dim Eaddress As XLAddress = EndAddress
                Dim Saddress_CR As XLAddress = CR.StartAddress.toAbsoluteAddress(cell_CR)
                Dim Eaddress_CR As XLAddress = CR.EndAddress.toAbsoluteAddress(cell_CR)
                Return Saddress.Equals(Saddress_CR) And Eaddress.Equals(Eaddress_CR)
            End If

        End If
    End Function

    ''' <summary>
    ''' Both references need XLCell parents and the same shape (both single cells or both not);
    ''' otherwise the result is False. Each absolute coordinate becomes its distance from the parent
    ''' cell (parent minus address), while relative coordinates are used as stored. This reference's
    ''' numbers must then equal CR's plus the offsets.
    ''' </summary>
    Private Function isRelativeMatch(ByVal CR As XLCellRef, ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As Boolean
        If TypeOf (Parent) Is XLCell AndAlso TypeOf (CR.Parent) Is XLCell Then
            Dim ParentCell As XLCell = Parent
            Dim CRParentCell As XLCell = CR.Parent
            If isCell Then
                If CR.isCell Then
                    ' Step One - Convert Bothj incoming CellRef4 Addresses to Absolute
                    Dim CRrow As Integer = StartAddress.Row
                    ' get the RowOffset to next cell that is on a different row to the reference cell row
                    If Not StartAddress.RelativeRow Then
                        ' Example: a parent on row 5 with absolute row 2 gives 3, and a CR parent
                        ' on row 7 with absolute row 4 also gives 3, so with RowOffset 0 the rows
                        ' match.
                        CRrow = ParentCell.Address.Row - StartAddress.Row
                    End If
                    Dim CRcolumn As Integer = StartAddress.Column
                    If Not StartAddress.RelativeColumn Then
                        CRcolumn = ParentCell.Address.Column - StartAddress.Column
                    End If
                    Dim CR_CRrow As Integer = CR.StartAddress.Row
                    If Not CR.StartAddress.RelativeRow Then
                        CR_CRrow = CRParentCell.Address.Row - CR.StartAddress.Row
                    End If
                    Dim CR_CRcolumn As Integer = CR.StartAddress.Column
                    If Not CR.StartAddress.RelativeColumn Then
                        CR_CRcolumn = CRParentCell.Address.Column - CR.StartAddress.Column
                    End If
                    Return CRrow = CR_CRrow + RowOffset And CRcolumn = CR_CRcolumn + ColumnOffset
                Else
                    Return False
                End If
            Else
                If CR.isCell Then
                    Return False
                End If
                ' Step One - Convert Bothj incoming CellRef4 Addresses to Absolute
                ' incoming CR = formula in Range name - this Address must be first adjusted to absolute
                ' get the RowOffset to next cell that is on a different row to the reference cell row
                Dim CRstartRow As Integer = StartAddress.Row
                If Not StartAddress.RelativeRow Then
                    CRstartRow = ParentCell.Address.Row - StartAddress.Row
                End If
                Dim CRendRow As Integer = EndAddress.Row
                If Not EndAddress.RelativeRow Then
                    CRendRow = ParentCell.Address.Row - EndAddress.Row
                End If

                Dim CRstartcolumn As Integer = StartAddress.Column
                If Not StartAddress.RelativeColumn Then
                    CRstartcolumn = ParentCell.Address.Column - StartAddress.Column
                End If
                Dim CRendcolumn As Integer = EndAddress.Column
                If Not EndAddress.RelativeColumn Then
                    CRendcolumn = ParentCell.Address.Column - EndAddress.Column
                End If

                Dim CR_CRstartRow As Integer = CR.StartAddress.Row
                If Not CR.StartAddress.RelativeRow Then
                    CR_CRstartRow = CRParentCell.Address.Row - CR.StartAddress.Row
                End If
                Dim CR_CRendRow As Integer = CR.EndAddress.Row
                If Not CR.EndAddress.RelativeRow Then
                    CR_CRendRow = CRParentCell.Address.Row - CR.EndAddress.Row
                End If

                Dim CR_CRstartcolumn As Integer = CR.StartAddress.Column
                If Not CR.StartAddress.RelativeColumn Then
                    CR_CRstartcolumn = CRParentCell.Address.Column - CR.StartAddress.Column
                End If
                Dim CR_CRendcolumn As Integer = CR.EndAddress.Column
                If Not CR.EndAddress.RelativeColumn Then
                    CR_CRendcolumn = CRParentCell.Address.Column - CR.EndAddress.Column
                End If

                ' All four corner coordinates must agree; a range that matches only at its start
                ' is not a match.
                Return CRstartRow = CR_CRstartRow + RowOffset And CRstartcolumn = CR_CRstartcolumn + ColumnOffset And CRendRow = CR_CRendRow + RowOffset And CRendcolumn = CR_CRendcolumn + ColumnOffset
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares bare file names, so any folder path before the name is dropped; an empty name on
    ''' one side matches only an empty name on the other.
    ''' </summary>
    Public Function MatchFileName(ByVal CR As XLCellRef) As Boolean
        Dim ThisName As String = GetFileName(Me)
        Dim CRName As String = GetFileName(CR)
        If ThisName = "" Then Return CRName = ""
        Return ThisName = CRName
    End Function

    ''' <summary>
    ''' Lookup order: the explicit File, then the file of a parent cell's sheet, then the range
    ''' name's ParentFileName; with none of these the name is empty.
    ''' </summary>
    Private Function GetFileName(ByVal CR As XLCellRef) As String
        Dim RetName As String = ""
        If CR.File <> "" Then
            RetName = CR.File
            Return System.IO.Path.GetFileName(RetName)
        End If
        If CR.Parent IsNot Nothing AndAlso TypeOf (CR.Parent) Is XLCell Then
            Dim MyParent As XLCell = CR.Parent
            RetName = MyParent.ParentSheet.ParentFile.FileName
            Return System.IO.Path.GetFileName(RetName)
        End If
        If CR.Parent IsNot Nothing AndAlso TypeOf (CR.Parent) Is XLRangeName Then
            Dim MyNm As XLRangeName = CR.Parent
            RetName = MyNm.ParentFileName
            Return System.IO.Path.GetFileName(RetName)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Resolves only when File is empty. The file is reached through the parent cell's sheet, or
    ''' through a range name's parent object, which is either the XLFile itself for a file-wide name
    ''' or a sheet whose ParentFile is used.
    ''' </summary>
    Private Function GetFile() As XLFile
        If File = "" Then
            If Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLCell Then
                Dim MyParent As XLCell = Parent
                Dim MyFile As XLFile
                MyFile = MyParent.ParentSheet.ParentFile
                Return MyFile
            Else
                If Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLRangeName Then
                    ' Parent is Formula Name (File wide or local Sheet)
                    Dim ParentName As XLRangeName = Parent
                    If TypeOf (ParentName.ParentObject) Is XLFile Then
                        Return ParentName.ParentObject
                    Else
                        Dim ParSheet As XLSheet = ParentName.ParentObject
                        Return ParSheet.ParentFile
                    End If
                Else
                    Return Nothing
                End If
            End If

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The resolved names are compared as strings, so two references whose sheets both resolve to
    ''' empty count as being on the same sheet.
    ''' </summary>
    Public Function MatchSheetName(ByVal CR As XLCellRef) As Boolean
        Dim ThisName As String = GetSheetName(Me)
        Dim CRName As String = GetSheetName(CR)
        Return ThisName = CRName
    End Function

    ''' <summary>
    ''' Order: the explicit Sheet, then the parent cell's sheet, then the range name's owner. A
    ''' file-wide name gives an empty string, and an owner that is neither file nor sheet is reached
    ''' late-bound through its parent member and read as a sheet.
    ''' </summary>
    Private Function GetSheetName(ByVal CR As XLCellRef) As String
        If CR.Sheet <> "" Then
            Return CR.Sheet
        End If
        If CR.Parent IsNot Nothing AndAlso TypeOf (CR.Parent) Is XLCell Then
            Dim MyParent As XLCell = CR.Parent
            Return MyParent.ParentSheet.SheetName
        End If
        If CR.Parent IsNot Nothing AndAlso TypeOf (CR.Parent) Is XLRangeName Then
            Dim MyNm As XLRangeName = CR.Parent
            ' If the parent is the File - ie the Range name is File Wide 
            ' it is possible to return nothing??
            ' If the parent is a Sheet, it is a RangeName local to the sheetName
            ' Can return an empty string
            Dim ParObj As Object = MyNm.ParentObject
            If TypeOf (ParObj) Is XLFile Then
                Return ""
            ElseIf TypeOf (ParObj) Is XLSheet Then
                Dim ParSht As XLSheet = ParObj
                Return ParSht.SheetName
            Else
                Dim ParSht As XLSheet = ParObj.parent
                Return ParSht.SheetName
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' With File set nothing is resolved. With Sheet empty the sheet comes straight from the
    ''' Parent, and a file-wide range name gives Nothing because its sheet is unknown. With Sheet
    ''' set, the name is looked up in the file from GetFile.
    ''' </summary>
    Private Function GetSheet() As XLSheet
        If File = "" Then
            If Sheet = "" Then
                If Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLCell Then
                    Dim MyParent As XLCell = Parent
                    Return MyParent.ParentSheet
                ElseIf Parent IsNot Nothing AndAlso TypeOf (Parent) Is XLRangeName Then
                    Dim RngName As XLRangeName = Parent
                    If TypeOf (RngName.ParentObject) Is XLFile Then
                        Return Nothing
                        ' File wide RangeName - unknoen sheet
                    ElseIf TypeOf (RngName.ParentObject) Is XLSheet Then
                        Dim TheSheet As XLSheet = RngName.ParentObject
                        Return TheSheet
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Dim TheFile As XLFile = GetFile()
                If TheFile IsNot Nothing Then
                    Dim FSheet As XLSheet = TheFile.Sheet(Sheet)
                    Return FSheet
                Else
                    Return Nothing
                End If
            End If
        Else
            Return Nothing
        End If
    End Function
#End Region
End Class
#End Region
