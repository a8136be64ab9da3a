' A stand-in for Microsoft Excel, which can't be had here: only the members the project calls, doing
' the work through the ClosedXML package. See the README.
Imports ClosedXML.Excel

Public Class Worksheet
    Friend ReadOnly XLSheet As IXLWorksheet
    Private lclParent As Workbook

    Friend Sub New(ByVal Parent As Workbook, ByVal Sheet As IXLWorksheet)
        lclParent = Parent
        XLSheet = Sheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return XLSheet.Name
        End Get
    End Property

    Public Sub Activate()
        lclParent.Activate()
        lclParent.ActiveSheet = Me
    End Sub

    Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
        Get
            Return New Range(XLSheet.Range(Row, Column, Row, Column), False)
        End Get
    End Property

    ''' <summary>
    ''' An A1 address such as "A1:A3".
    ''' </summary>
    Public ReadOnly Property Range(ByVal Address As String) As Range
        Get
            Return New Range(XLSheet.Range(Address), False)
        End Get
    End Property
End Class

''' <summary>
''' A block of cells. Rows gives the same block counted by rows.
''' </summary>
Public Class Range
    Private lclRange As IXLRange
    Private lclByRows As Boolean

    Friend Sub New(ByVal R As IXLRange, ByVal ByRows As Boolean)
        lclRange = R
        lclByRows = ByRows
    End Sub

    Public ReadOnly Property Row As Integer
        Get
            Return lclRange.RangeAddress.FirstAddress.RowNumber
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return lclRange.RangeAddress.FirstAddress.ColumnNumber
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(lclRange, True)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If lclByRows Then Return lclRange.RowCount
            Return lclRange.RowCount * lclRange.ColumnCount
        End Get
    End Property

    ''' <summary>
    ''' 1-based within this range.
    ''' </summary>
    Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
        Get
            Return Offset(Row - 1, Column - 1)
        End Get
    End Property

    ''' <summary>
    ''' The cell as many rows down and columns right of this range's first cell.
    ''' </summary>
    Public ReadOnly Property Offset(ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As Range
        Get
            Dim R As Integer = Row + RowOffset, C As Integer = Column + ColumnOffset
            Return New Range(lclRange.Worksheet.Range(R, C, R, C), False)
        End Get
    End Property

    ''' <summary>
    ''' The first cell's value: Double, String, Boolean, Date, an error's text, or Nothing when
    ''' blank. A formula cell gives its computed value.
    ''' </summary>
    Public ReadOnly Property Value As Object
        Get
            Return CellValue(lclRange.FirstCell)
        End Get
    End Property

    Friend Shared Function CellValue(ByVal C As IXLCell) As Object
        Dim V As XLCellValue
        Try
            V = C.Value
        Catch ex As Exception
            V = C.CachedValue
        End Try
        Select Case V.Type
            Case XLDataType.Blank : Return Nothing
            Case XLDataType.Number : Return V.GetNumber
            Case XLDataType.Text : Return V.GetText
            Case XLDataType.Boolean : Return V.GetBoolean
            Case XLDataType.DateTime : Return V.GetDateTime
            Case XLDataType.TimeSpan : Return V.GetTimeSpan.TotalDays
            Case Else : Return V.ToString
        End Select
    End Function
End Class
