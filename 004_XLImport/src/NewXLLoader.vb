' Loads an XML spreadsheet file, whose elements carry ss: attributes, into an XMLWorkbook of
' worksheets, cells, column settings and named ranges. Load opens FileName through GBStreamReader,
' so characters XML forbids are removed before XmlReader parses the file. It skips ahead to the
' Workbook element and passes each Worksheet and Names subtree to its loader; LoadWorksheet in
' turn passes each Row subtree to LoadRow. FileName must be set before Load is called. A failure
' inside a worksheet, row or name list is reported through ErrorHandler with ErrorFile and sets
' HadErrors, and the partial result is kept while loading goes on.
Imports System.Xml
Imports CommonClasses

Public Class NewXMLReader
    Private lclFileName As String
    Private lclErrorFile As String = "SSAErrors.log"
    ''' <summary>
    ''' Each caught error sets this, and Load never clears it, so on a reused instance it stays True
    ''' after the first load that failed.
    ''' </summary>
    Private lclErrorsOccured As Boolean = False
#Region "Main Load function"
    Public Function Load() As XMLWorkbook
        Dim WB As New XMLWorkbook

        Dim XMLSettings = New XmlReaderSettings()
        ' GBStreamReader has already dropped raw forbidden characters. With checking off, the
        ' parser also accepts character references to those characters instead of throwing.
        XMLSettings.CheckCharacters = False
        ' A DOCTYPE is skipped instead of raising the exception it would cause under the default
        ' setting.
        XMLSettings.DtdProcessing = DtdProcessing.Ignore
        ' Both are closed on every way out of Load, returns and errors alike.
        Using Stream As New GBStreamReader(lclFileName), XR As XmlReader = XmlReader.Create(Stream, XMLSettings)
            ' Skips every node before the first node named Workbook. A file without one runs to
            ' EOF and is rejected below.
            Do Until XR.Name = "Workbook" Or XR.EOF
                XR.Read()
            Loop
            If XR.EOF Then
                Dim E As New ErrorHandler(ErrorFile, "XMLLoader.Workbook", "Invalid XML File", lclFileName, True)
                HadErrors = True
                Return Nothing
            End If
            ' Reads node by node to the end of the document and acts only on element start nodes.
            ' Subtrees are handed to the loader functions, which read them through their own
            ' subtree readers.
            While Not XR.EOF
                XR.Read()
                Select Case XR.NodeType

                    Case XmlNodeType.Element
                        Select Case XR.Name
                            Case "Worksheet"
                                Dim SN As String = XR.GetAttribute("ss:Name")
                                Dim WS As XMLWorksheet = LoadWorksheet(XR.ReadSubtree, SN)
                                WB.Sheets.Add(WS)

                            Case "ExcelWorkbook"

                            Case "SupBook"

                            Case "Names"
                                Dim NR As System.Collections.ArrayList = LoadNamedRange(XR.ReadSubtree())
                                WB.NamedRanges = NR

                            Case "Styles"
                                Dim Styles As System.Collections.ArrayList = LoadStyles(XR.ReadSubtree)
                                WB.Styles = Styles

                            Case "Author"
                                ' Steps onto the element's text node, whose Value holds the author
                                ' text.
                                XR.Read()
                                WB.Author = XR.Value

                            Case "LastAuthor"
                                XR.Read()
                                WB.LastAuthor = XR.Value

                            Case "Created"
                                XR.Read()
                                ' CDate throws on text it cannot parse, and Load has no Catch, so
                                ' that exception reaches the caller. The parsed date is then
                                ' stored back as text in the String field.
                                WB.Created = CDate(XR.Value)

                            Case "LastSaved"
                                XR.Read()
                                WB.LastSaved = CDate(XR.Value)
                        End Select
                End Select

            End While
            Return WB
        End Using
    End Function
#End Region
    ''' <summary>
    ''' Reads one Worksheet subtree: named ranges from its Names element, then, from the Table
    ''' onward, the settings of each Column and the cells of each Row. Columns and rows are numbered
    ''' from 1 by counters that step up by one per element and jump to ss:Index when it is given.
    ''' For example, a row with no index, then ss:Index 5, then no index get rows 1, 5 and 6. On any
    ''' exception the error is reported and the sheet read so far is returned.
    ''' </summary>
    Private Function LoadWorksheet(ByVal SubTree As XmlReader, ByVal Name As String) As XMLWorksheet
        Dim X As New XMLWorksheet
        X.SheetName = Name
        Try
            While Not SubTree.EOF
                SubTree.Read()

                Select Case SubTree.Name
                    Case "Names"
                        Dim NR As System.Collections.ArrayList = LoadNamedRange(SubTree.ReadSubtree())
                        X.NamedRanges = NR

                    Case "Table"
                        Dim RowPtr As Integer = 0
                        Dim ColPtr As Integer = 0

                        ' This loop runs to the end of the worksheet subtree, not just the Table.
                        ' Once a Table is found, the outer loop ends along with it, and later
                        ' elements are checked only against Column and Row.
                        While Not SubTree.EOF
                            SubTree.Read()
                            If SubTree.NodeType = XmlNodeType.Element Then

                                Select Case SubTree.Name
                                    Case "Column"
                                        Dim Col As New XMLColumn
                                        Col.AutoFitWidth = SubTree.GetAttribute("ss:AutoFitWidth")
                                        Col.Width = SubTree.GetAttribute("ss:Width")
                                        Col.StyleID = SubTree.GetAttribute("ss:StyleID")
                                        Col.Span = SubTree.GetAttribute("ss:Span")
                                        Col.Hidden = SubTree.GetAttribute("ss:Hidden")
                                        Dim NewColIndex As String = SubTree.GetAttribute("ss:Index")
                                        If NewColIndex Is Nothing Then
                                            ColPtr += 1
                                        Else
                                            ' The index text is converted to Integer. Text that is
                                            ' not a number throws and ends the sheet through the
                                            ' Catch.
                                            ColPtr = NewColIndex
                                        End If
                                        Col.ColIndex = ColPtr
                                        X.ColumnSettings.Add(Col)

                                    Case "Row"
                                        Dim NewRowIndex As String = SubTree.GetAttribute("ss:Index")
                                        ' This is passed to LoadRow's Double parameter, so the
                                        ' text is converted there; a missing height, which is
                                        ' Nothing, becomes 0.
                                        Dim RowHeight As String = SubTree.GetAttribute("ss:Height")

                                        If NewRowIndex Is Nothing Then
                                            RowPtr += 1
                                        Else
                                            RowPtr = NewRowIndex
                                        End If
                                        Dim NST As XmlReader = SubTree.ReadSubtree
                                        Dim R1 As System.Collections.ArrayList = LoadRow(NST, RowPtr, RowHeight, Name)
                                        For i = 0 To R1.Count - 1
                                            X.Cells.Add(R1(i))
                                        Next

                                End Select
                            End If
                        End While
                End Select
            End While
        Catch EX As Exception
            Dim E As New ErrorHandler(ErrorFile, "XMLReader.Worksheet", EX.Message, Name, True)
            HadErrors = True
        End Try
        Return X
    End Function

    ''' <summary>
    ''' Turns one Row subtree into XMLCell objects, each carrying the row's index and height.
    ''' CellPtr numbers cells the same way ColPtr numbers columns: one more than the last cell, or
    ''' ss:Index when present. So a cell with no index, then ss:Index 4, then no index sit in
    ''' columns 1, 4 and 5. An exception is reported with the row and cell position, and the cells
    ''' read so far are returned.
    ''' </summary>
    Private Function LoadRow(ByVal SubTree As XmlReader, ByVal RowIndex As Integer, ByVal RowHeight As Double, ByVal SheetName As String) As System.Collections.ArrayList
        Dim RetValue As New System.Collections.ArrayList
        Dim CellPtr As Integer = 0
        Dim FoundEndRow As Boolean = False
        Try
            While Not FoundEndRow
                SubTree.Read()
                If SubTree.NodeType = XmlNodeType.Element AndAlso SubTree.Name = "Cell" Then
                    Dim C As New XMLCell
                    C.StyleID = SubTree.GetAttribute("ss:StyleID")
                    C.Formula = SubTree.GetAttribute("ss:Formula")
                    C.Height = RowHeight
                    C.RowIndex = RowIndex
                    Dim NewIndex As String = SubTree.GetAttribute("ss:Index")
                    If NewIndex Is Nothing Then
                        CellPtr += 1
                    Else
                        CellPtr = NewIndex
                    End If
                    C.ColIndex = CellPtr
                    ' Moves to the Cell's first child, passing over an optional NamedCell. The
                    ' Data element carries ss:Type, and its text node supplies Value. A
                    ' self-closing Cell has no child, so nothing more is read for it.
                    If Not SubTree.IsEmptyElement Then
                        SubTree.Read()
                        If SubTree.Name = "NamedCell" Then SubTree.Read()
                        C.DataType = SubTree.GetAttribute("ss:Type")
                        ' The reader steps on to the text only when the node has a type. For a
                        ' Data element with ss:Type Number and text 3, DataType is Number and
                        ' Value is 3. When ss:Type is missing, Nothing compares equal to an empty
                        ' string in VB, so the reader stays where it is and takes that node's
                        ' Value.
                        If C.DataType <> "" Then SubTree.Read()
                        C.Value = SubTree.Value
                    End If
                    RetValue.Add(C)
                Else

                    If SubTree.NodeType = XmlNodeType.Whitespace Then
                        Continue While
                    End If
                    ' The row ends at its own end element, or at the EOF of the subtree if that
                    ' comes first.
                    If SubTree.Name = "Row" And SubTree.NodeType = XmlNodeType.EndElement Then FoundEndRow = True
                    If SubTree.EOF Then
                        FoundEndRow = True
                    End If

                End If

            End While
        Catch ex As Exception
            ' The context names the failing position; for example, row 4 and cell pointer 2 give
            ' XMLReader.Worksheet.Cell 4,2.
            Dim E As New ErrorHandler(ErrorFile, "XMLReader.Worksheet.Cell " & RowIndex & "," & CellPtr, ex.Message, SheetName, True)
            HadErrors = True
        End Try

        Return RetValue
    End Function

    ''' <summary>
    ''' Collects ss:Name, ss:RefersTo and ss:Hidden from each node named NamedRange. It serves both
    ''' the workbook-level and the sheet-level Names elements.
    ''' </summary>
    Private Function LoadNamedRange(ByVal SubTree As XmlReader) As System.Collections.ArrayList
        Dim RetValue As New System.Collections.ArrayList

        Try
            While Not SubTree.EOF
                SubTree.Read()
                If SubTree.Name = "NamedRange" Then
                    Dim N As New XMLRangeName
                    N.RangeName = SubTree.GetAttribute("ss:Name")
                    N.RefersTo = SubTree.GetAttribute("ss:RefersTo")
                    N.Hidden = SubTree.GetAttribute("ss:Hidden")
                    RetValue.Add(N)
                End If
            End While
        Catch ex As Exception
            ' The context passed is FileName rather than a sheet name, whichever Names element is
            ' being read.
            Dim E As New ErrorHandler(ErrorFile, "XMLReader.Worksheet.RangeNames", ex.Message, FileName, True)
            HadErrors = True
        End Try

        Return RetValue
    End Function

    Private Function LoadStyles(ByVal SubTree As XmlReader) As System.Collections.ArrayList
        Dim RetValue As New System.Collections.ArrayList

        Return RetValue
    End Function


    '============ Remaining Properties and code ===========
    Public Property FileName() As String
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
    Public Property HadErrors As Boolean
        Get
            Return lclErrorsOccured
        End Get
        Set(value As Boolean)
            lclErrorsOccured = value
        End Set
    End Property

    Private Sub DebugPrint(ByVal S As String)
    End Sub

    Private Sub ALTERNATEREADER(ByVal SubTree As XmlReader)
        Dim ct As Integer = 0
        While Not (SubTree.EOF Or ct > 10)
            SubTree.Read()
            ct += 1
            DebugPrint(SubTree.NodeType.ToString & ": " & SubTree.Name & ", " & SubTree.Value)
        End While
        Stop
    End Sub
End Class

''' <summary>
''' Plain container filled by Load. Sheets holds XMLWorksheet objects in file order, NamedRanges is
''' replaced whole when a workbook-level Names element is read, and Created and LastSaved hold their
''' dates as text.
''' </summary>
Public Class XMLWorkbook
    Public FileName As String
    Public Author As String
    Public LastAuthor As String
    Public Created As String
    Public LastSaved As String
    Public Company As String
    Public Version As String


    Public Sheets As New System.Collections.ArrayList
    Public NamedRanges As New System.Collections.ArrayList
    Public SupBook As New System.Collections.ArrayList
    Public Styles As New System.Collections.ArrayList
End Class
