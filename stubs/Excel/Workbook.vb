' A stand-in for Microsoft Excel, which can't be had here: only the members the project calls, doing
' the work through the ClosedXML package. See the README.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ClosedXML.Excel

''' <summary>
''' Loads the workbook at FullName through ClosedXML, recalculating its formulas, and wraps each of
''' its sheets in order as a Worksheet, making the first one active. Activate and Close keep the
''' Application's active workbook up to date, and SaveAs writes the loaded content out as XML
''' Spreadsheet 2003.
''' </summary>
Public Class Workbook
    Private Const SS As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Private lclApplication As Application
    Private lclFullName As String
    Private lclBook As XLWorkbook
    Private lclSheets As New Sheets
    Friend ActiveSheet As Worksheet

    Friend Sub New(ByVal App As Application, ByVal FullName As String)
        lclApplication = App
        lclFullName = FullName
        ' Excel computes, on open, the formulas of a workbook saved without their results.
        lclBook = New XLWorkbook(FullName, New LoadOptions With {.RecalculateAllFormulas = True})
        For Each S As IXLWorksheet In lclBook.Worksheets
            lclSheets.Add(New Worksheet(Me, S))
        Next
        If lclSheets.Count > 0 Then ActiveSheet = lclSheets(1)
    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return lclFullName
        End Get
    End Property

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return lclSheets
        End Get
    End Property

    Public Sub Activate()
        lclApplication.ActiveWorkbookValue = Me
    End Sub

    ''' <summary>
    ''' Nothing is ever written back to the opened file, so SaveChanges has nothing to do.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        lclApplication.Workbooks.Remove(Me)
        If lclApplication.ActiveWorkbook Is Me Then
            lclApplication.ActiveWorkbookValue = If(lclApplication.Workbooks.Count > 0, lclApplication.Workbooks(lclApplication.Workbooks.Count), Nothing)
        End If
        lclBook.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the workbook as XML Spreadsheet 2003: its properties, names, and each sheet's rows and
    ''' cells with R1C1 formulas and their values. Whitespace stands between the elements down to
    ''' each Cell, and none inside a Cell.
    ''' </summary>
    Public Sub SaveAs(ByVal Filename As String, ByVal FileFormat As XlFileFormat)
        ' Any format other than XML Spreadsheet raises a COMException here, whereas Excel's SaveAs
        ' writes many formats.
        If FileFormat <> XlFileFormat.xlXMLSpreadsheet Then Throw New COMException("This file format is not supported.")
        ' An existing file is overwritten without a prompt, whatever DisplayAlerts says. FullName
        ' still holds the opened path afterwards, unlike Excel, where the workbook takes the saved
        ' file's name.
        Using X As XmlWriter = XmlWriter.Create(Filename, New XmlWriterSettings With {.Indent = False})
            X.WriteStartDocument()
            X.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            NewLine(X, 0)
            X.WriteStartElement("", "Workbook", SS)
            X.WriteAttributeString("xmlns", "o", Nothing, "urn:schemas-microsoft-com:office:office")
            X.WriteAttributeString("xmlns", "x", Nothing, "urn:schemas-microsoft-com:office:excel")
            X.WriteAttributeString("xmlns", "ss", Nothing, SS)

            NewLine(X, 1)
            X.WriteStartElement("", "DocumentProperties", "urn:schemas-microsoft-com:office:office")
            With lclBook.Properties
                WriteProperty(X, "Author", .Author)
                WriteProperty(X, "LastAuthor", .LastModifiedBy)
                If .Created > Date.MinValue Then WriteProperty(X, "Created", .Created.ToUniversalTime.ToString("yyyy-MM-dd\THH:mm:ss\Z"))
                If .Modified > Date.MinValue Then WriteProperty(X, "LastSaved", .Modified.ToUniversalTime.ToString("yyyy-MM-dd\THH:mm:ss\Z"))
            End With
            NewLine(X, 1)
            X.WriteEndElement()

            WriteNames(X, lclBook.DefinedNames, 1)
            For Each WS As Worksheet In lclSheets
                NewLine(X, 1)
                X.WriteStartElement("", "Worksheet", SS)
                X.WriteAttributeString("ss", "Name", SS, WS.Name)
                WriteNames(X, WS.XLSheet.DefinedNames, 2)
                NewLine(X, 2)
                X.WriteStartElement("", "Table", SS)
                For Each XRow As IXLRow In WS.XLSheet.RowsUsed()
                    NewLine(X, 3)
                    X.WriteStartElement("", "Row", SS)
                    X.WriteAttributeString("ss", "Index", SS, XRow.RowNumber.ToString)
                    For Each C As IXLCell In XRow.CellsUsed()
                        If C.HasFormula OrElse Not C.IsEmpty Then WriteCell(X, C)
                    Next
                    NewLine(X, 3)
                    X.WriteEndElement()
                Next
                NewLine(X, 2)
                X.WriteEndElement()
                NewLine(X, 1)
                X.WriteEndElement()
            Next
            NewLine(X, 0)
            X.WriteEndElement()
            X.WriteEndDocument()
        End Using
    End Sub

    Private Shared Sub NewLine(ByVal X As XmlWriter, ByVal Depth As Integer)
        X.WriteWhitespace(vbCrLf & New String(" "c, Depth))
    End Sub

    Private Shared Sub WriteProperty(ByVal X As XmlWriter, ByVal Name As String, ByVal Value As String)
        If String.IsNullOrEmpty(Value) Then Return
        NewLine(X, 2)
        X.WriteStartElement("", Name, "urn:schemas-microsoft-com:office:office")
        X.WriteString(Value)
        X.WriteEndElement()
    End Sub

    Private Shared Sub WriteNames(ByVal X As XmlWriter, ByVal Names As IXLDefinedNames, ByVal Depth As Integer)
        If Not Names.Any Then Return
        NewLine(X, Depth)
        X.WriteStartElement("", "Names", SS)
        For Each N As IXLDefinedName In Names
            NewLine(X, Depth + 1)
            X.WriteStartElement("", "NamedRange", SS)
            X.WriteAttributeString("ss", "Name", SS, N.Name)
            X.WriteAttributeString("ss", "RefersTo", SS, RefersToR1C1(N))
            If Not N.Visible Then X.WriteAttributeString("ss", "Hidden", SS, "1")
            X.WriteEndElement()
        Next
        NewLine(X, Depth)
        X.WriteEndElement()
    End Sub

    ''' <summary>
    ''' "=Sheet1!R3C1" for a name on cells, areas joined by commas; any other name keeps its formula.
    ''' </summary>
    Private Shared Function RefersToR1C1(ByVal N As IXLDefinedName) As String
        If N.Ranges.Count = 0 Then Return "=" & N.RefersTo
        Dim Areas As New List(Of String)
        For Each R As IXLRange In N.Ranges
            Dim A As IXLRangeAddress = R.RangeAddress
            Dim SheetName As String = A.Worksheet.Name
            If Not SheetName.All(Function(Ch) Char.IsLetterOrDigit(Ch) OrElse Ch = "_"c) Then SheetName = "'" & SheetName.Replace("'", "''") & "'"
            Dim Area As String = SheetName & "!R" & A.FirstAddress.RowNumber & "C" & A.FirstAddress.ColumnNumber
            If R.RowCount > 1 OrElse R.ColumnCount > 1 Then Area &= ":R" & A.LastAddress.RowNumber & "C" & A.LastAddress.ColumnNumber
            Areas.Add(Area)
        Next
        Return "=" & String.Join(",", Areas)
    End Function

    Private Shared Sub WriteCell(ByVal X As XmlWriter, ByVal C As IXLCell)
        NewLine(X, 4)
        X.WriteStartElement("", "Cell", SS)
        X.WriteAttributeString("ss", "Index", SS, C.Address.ColumnNumber.ToString)
        If C.HasFormula Then X.WriteAttributeString("ss", "Formula", SS, "=" & C.FormulaR1C1)
        Dim V As Object = Range.CellValue(C)
        Dim DataType As String, Text As String
        If TypeOf V Is Double Then
            DataType = "Number" : Text = CDbl(V).ToString("R", CultureInfo.InvariantCulture)
        ElseIf TypeOf V Is Boolean Then
            DataType = "Boolean" : Text = If(CBool(V), "1", "0")
        ElseIf TypeOf V Is Date Then
            DataType = "DateTime" : Text = CDate(V).ToString("yyyy-MM-dd\THH:mm:ss.fff", CultureInfo.InvariantCulture)
        ElseIf V IsNot Nothing AndAlso C.DataType = XLDataType.Error Then
            DataType = "Error" : Text = V.ToString
        Else
            DataType = "String" : Text = If(V Is Nothing, "", V.ToString)
        End If
        X.WriteStartElement("", "Data", SS)
        X.WriteAttributeString("ss", "Type", SS, DataType)
        X.WriteString(Text)
        X.WriteEndElement()
        X.WriteEndElement()
    End Sub
End Class

''' <summary>
''' A workbook's sheets, by name or 1-based number.
''' </summary>
Public Class Sheets
    Inherits List(Of Worksheet)

    Default Public Shadows ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            If TypeOf Index Is String Then
                For Each S As Worksheet In Me
                    If String.Compare(S.Name, Index, True) = 0 Then Return S
                Next
                Throw New COMException("There is no sheet named '" & Index & "'.")
            End If
            ' A number outside 1 to Count raises an ArgumentOutOfRangeException here, where Excel
            ' raises a COM error.
            Return MyBase.Item(CInt(Index) - 1)
        End Get
    End Property
End Class
