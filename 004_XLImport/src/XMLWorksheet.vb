''' <summary>
''' Plain holders for parsed spreadsheet XML. Each worksheet keeps its name and untyped ArrayLists
''' of named ranges, column settings and cells, and every attribute in these classes is kept as an
''' unconverted string.
''' </summary>
Public Class XMLWorksheet

  Public SheetName As String
  Public NamedRanges As New ArrayList
  Public ColumnSettings As New ArrayList
  Public Cells As New ArrayList

End Class


Public Class XMLColumn

  Public ColIndex As String
  Public StyleID As String
  Public AutoFitWidth As String
  Public Span As String
  Public Width As String
  Public Hidden As String

End Class

Public Class XMLCell

  Public RowIndex As String
  Public ColIndex As String
  Public StyleID As String
  Public Formula As String
  Public Value As String
  Public Height As String
  Public Hidden As String
  Public MergeAcross As String
  Public DataType As String

End Class

Public Class XMLRangeName

  Public RangeName As String
  Public RefersTo As String
  Public Hidden As String

End Class
