' Represents one worksheet cell reference as a row and a column, each flagged as absolute or as
' relative to a parent cell, or as a range name that overrides both. It can render the reference
' in R1C1 form, in A1 form resolved against a parent XLCell's address, or in a plain A1 form. It
' can also produce absolute, cloned or offset copies. A row or column of -1 that is not relative
' is left out of the output. Column numbers become letters through CommonFns.sharedCvtNumtoCol.
Imports CommonClasses

Public Class XLAddress

#Region "Variables"

  Private _Row As Integer = 0
  Private _Column As Integer = 0
  Private _RelativeRow As Boolean = False
  Private _RelativeColumn As Boolean = False
  Private _RngName As String = ""

#End Region

#Region "Constructors"

  Public Sub New()

  End Sub

  Public Sub New(ByVal InRow As Integer, ByVal RelativeRow As Boolean, _
                 ByVal InColumn As Integer, ByVal RelativeColumn As Boolean)
    _Row = InRow
    _RelativeRow = RelativeRow
    _Column = InColumn
    _RelativeColumn = RelativeColumn
  End Sub

#End Region

#Region "Properties"

  Public Property Row() As Integer
    Get
      Return _Row
    End Get
    Set(ByVal value As Integer)
      _Row = value
    End Set
  End Property
  Public Property Column() As Integer
    Get
      Return _Column
    End Get
    Set(ByVal value As Integer)
      _Column = value
    End Set
  End Property
  Public Property RelativeRow() As Boolean
    Get
      Return _RelativeRow
    End Get
    Set(ByVal value As Boolean)
      _RelativeRow = value
    End Set
  End Property
  Public Property RelativeColumn() As Boolean
    Get
      Return _RelativeColumn
    End Get
    Set(ByVal value As Boolean)
      _RelativeColumn = value
    End Set
  End Property

  Public Property RangeName() As String
    Get
      Return _RngName
    End Get
    Set(ByVal value As String)
      _RngName = value
    End Set
  End Property


  Public ReadOnly Property toString() As String
    Get
      Return AddressRC
    End Get
  End Property


  Public ReadOnly Property AddressRC() As String
    Get
      ' A non-empty range name takes precedence, so row and column are ignored.
      If RangeName <> "" Then
        Return RangeName
      End If
      Dim Addr As String = ""
      ' An absolute row is written as "R5". A relative row of 0 becomes just "R", and a relative
      ' row of -2 becomes "R[-2]". Columns follow the same rules, so absolute row 5 with relative
      ' column -2 gives "R5C[-2]".
      If Not (Row = -1 And Not RelativeRow) Then
        Addr = "R"
        If RelativeRow Then
          If Row <> 0 Then
            Addr &= "[" & CStr(Row) & "]"
          End If
        Else
          Addr &= CStr(Row)
        End If
      End If

      If Not (Column = -1 And Not RelativeColumn) Then
        If RelativeColumn Then
          If Column = 0 Then
            Addr &= "C"
          Else
            Addr &= "C[" & CStr(Column) & "]"
          End If
        Else
          Addr &= "C" & CStr(Column)
        End If
      End If

      Return Addr
    End Get
  End Property

  ''' <summary>
  ''' Relative parts are resolved by adding the parent cell's address. For example, relative column
  ''' 2 under parent column 3 becomes column 5 before it is turned into letters. An omitted column
  ''' leaves "$" before the row, and an omitted row puts "$" before the column letters.
  ''' </summary>
  Public ReadOnly Property AddressA1(ByVal ParentCell As XLCell) As String
    Get
      Dim Addr As String = ""
      If RangeName <> "" Then
        Return RangeName
      End If
      If Not (Column = -1 And Not RelativeColumn) Then
        If RelativeColumn Then
          Addr = CommonFns.sharedCvtNumtoCol(Column + ParentCell.Address.Column)
        Else
          Addr = CommonFns.sharedCvtNumtoCol(Column)
        End If
      Else
        Addr = "$"
      End If
      If Not (Row = -1 And Not RelativeRow) Then
        If RelativeRow Then
          Addr &= CStr(Row + ParentCell.Address.Row)
        Else
          Addr &= CStr(Row)
        End If
      Else
        Addr = "$" & Addr
      End If
      Return Addr
    End Get
  End Property

  ''' <summary>
  ''' This ignores the relative flags and uses the stored numbers as they are. The column -1 check
  ''' runs first, so an address with both parts at -1 gives "$-1".
  ''' </summary>
  Public ReadOnly Property AddressA1() As String
    Get
      Dim Addr As String = ""
      If RangeName <> "" Then
        Return RangeName
      End If
      If Column = -1 Then
        Addr = "$" & CStr(Row)
      ElseIf Row = -1 Then
        Addr = "$" & CommonFns.sharedCvtNumtoCol(Column)
      Else
        Addr = CommonFns.sharedCvtNumtoCol(Column) & Row
      End If

      Return Addr
    End Get
  End Property


  ''' <summary>
  ''' The result is flagged absolute in both parts and does not copy RangeName. For example,
  ''' relative row -1 under a parent at row 10 becomes absolute row 9.
  ''' </summary>
  Public ReadOnly Property toAbsoluteAddress(ByVal ParentCell As XLCell) As XLAddress
    Get
      Dim A As New XLAddress(Row, False, Column, False)
      If RelativeRow Then
        A.Row = Row + ParentCell.Address.Row
      End If
      If RelativeColumn Then
        A.Column = Column + ParentCell.Address.Column
      End If
      Return A
    End Get
  End Property

  ''' <summary>
  ''' Copies all five fields, including the range name, into a new instance.
  ''' </summary>
  Public ReadOnly Property Clone() As XLAddress
    Get
      Dim A As New XLAddress
      A.Row = Row
      A.RelativeRow = RelativeRow
      A.Column = Column
      A.RelativeColumn = RelativeColumn
      A.RangeName = RangeName
      Return A
    End Get
  End Property

#End Region

#Region "Subs and Functions"

  ''' <summary>
  ''' Shifts the stored numbers whatever the relative flags are. Because the clone keeps RangeName,
  ''' a named address still renders as its name after the offset.
  ''' </summary>
  Public ReadOnly Property Offset(ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As XLAddress
    Get
      Dim T As XLAddress = Clone
      With T
        .Row += RowOffset
        .Column += ColumnOffset
      End With
      Return T
    End Get
  End Property

  ''' <summary>
  ''' Compares row, column and both flags but not RangeName. Passing Nothing gives False.
  ''' </summary>
  Public ReadOnly Property Equals(ByVal Addr2 As XLAddress) As Boolean
    Get
      If Addr2 Is Nothing Then
        Return False
      End If
      If Row = Addr2.Row And Column = Addr2.Column And RelativeRow = Addr2.RelativeRow And RelativeColumn = Addr2.RelativeColumn Then
        Return True
      End If
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Ignores the relative flags and RangeName, so absolute row 3 and relative row 3 count as equal.
  ''' </summary>
  Public ReadOnly Property RelativeEquals(ByVal Addr2 As XLAddress) As Boolean
    Get
      If Addr2 Is Nothing Then
        Return False
      End If
      If Not Row = Addr2.Row Then Return False
      If Not Column = Addr2.Column Then Return False
      Return True
    End Get
  End Property

#End Region

End Class
