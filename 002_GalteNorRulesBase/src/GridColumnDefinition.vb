' Describes a grid column in two serializable versions: GridColumnDefinition with formula,
' grouping, style and visibility, and a cloneable GridColumnDefinition2 that adds sort order,
' width, spanned header, subtotal and auto-width settings. The shared toLatest overloads turn
' either version into a GridColumnDefinition2, so callers need not check which version they hold.
' DefaultRuleFunctionParameterInfo is a read-only wrapper over a parameter array.
#Region " GridColumnDefinition.V1 "

<Serializable()> _
Public Class GridColumnDefinition
    <Serializable()> _
    Public Enum GroupingType
        None
        IncrementalTotal
        CumulativeTotal
    End Enum
    Public Formula As String
    Public Grouping As GroupingType
    Public Style As ColumnStyle
    Public Visible As Boolean

    ''' <summary>
    ''' Only Visible is set; Formula and Style start as Nothing and Grouping as None.
    ''' </summary>
    Public Sub New()
        'Added New as a explicit constructor
        Visible = True
    End Sub
    Public Sub New(ByVal formulaStr As String, ByVal groupType As GroupingType, ByVal styleDef As ColumnStyle, ByVal visibleFlag As Boolean)
        Formula = formulaStr
        Grouping = groupType
        Style = styleDef
        Visible = visibleFlag
    End Sub
End Class

#End Region

#Region " GridColumnDefinition.V2 "

<Serializable()> _
Public Class GridColumnDefinition2
    Implements ICloneable

    <Serializable()> _
    Public Enum GroupingType
        None
        IncrementalTotal
        CumulativeTotal
    End Enum
    ''' <summary>
    ''' These initialisers give a new GridColumnDefinition2 the same defaults that toLatest assigns
    ''' to fields the old version lacks.
    ''' </summary>
    Public Formula As String = ""
    Public Grouping As GroupingType = GroupingType.None
    Public Style As ColumnStyle2 = Nothing
    Public Visible As Boolean = True
    Public SortOrder As Integer = 0
    Public ColumnWidth As Integer = 90
    Public SpannedHeader As String = ""
    Public AllowSubTotal As Boolean = True
    Public AutoWidth As Boolean = True

    Public Sub New()
        'Added New as a explicit constructor
        Me.Visible = True
    End Sub
    Public Sub New(ByVal formulaStr As String, ByVal groupType As GroupingType, ByVal styleDef As ColumnStyle2, ByVal visibleFlag As Boolean, ByVal SortVal As Integer, ByVal ColWidth As Integer, ByVal SpanHdr As String, ByVal SubTotal As Boolean, ByVal _AutoWidth As Boolean)
        Formula = formulaStr
        Grouping = groupType
        Style = styleDef
        Visible = visibleFlag
        SortOrder = SortVal
        ColumnWidth = ColWidth
        SpannedHeader = SpanHdr
        AllowSubTotal = SubTotal
        AutoWidth = _AutoWidth
    End Sub

    ''' <summary>
    ''' Copies every field into a new instance; Style is assigned rather than cloned.
    ''' </summary>
    Private Function lclClone() As Object Implements ICloneable.Clone
        Dim GCD As New GridColumnDefinition2
        GCD.Formula = Me.Formula
        GCD.Grouping = Me.Grouping
        GCD.Style = Me.Style
        GCD.Visible = Me.Visible
        GCD.SortOrder = Me.SortOrder
        GCD.ColumnWidth = Me.ColumnWidth
        GCD.SpannedHeader = Me.SpannedHeader
        GCD.AllowSubTotal = Me.AllowSubTotal
        GCD.AutoWidth = Me.AutoWidth
        Return GCD
    End Function
    ''' <summary>
    ''' Typed wrapper so callers get a GridColumnDefinition2 without casting the Object that
    ''' ICloneable.Clone returns.
    ''' </summary>
    Public Function Clone() As GridColumnDefinition2
        Return DirectCast(lclClone(), GridColumnDefinition2)
    End Function

    ''' <summary>
    ''' Grouping is converted by numeric value, which lines up because both enums declare None,
    ''' IncrementalTotal and CumulativeTotal in the same order, so IncrementalTotal (1) stays
    ''' IncrementalTotal; the style goes through ColumnStyle2.toLatest.
    ''' </summary>
    Public Shared Function toLatest(ByVal GCD As GridColumnDefinition) As GridColumnDefinition2
        Dim GCD2 As New GridColumnDefinition2
        GCD2.Formula = GCD.Formula
        GCD2.Grouping = CType(GCD.Grouping, GroupingType)
        GCD2.Style = ColumnStyle2.toLatest(GCD.Style)
        GCD2.Visible = GCD.Visible
        GCD2.SortOrder = 0
        GCD2.ColumnWidth = 90
        GCD2.AutoWidth = True
        GCD2.SpannedHeader = ""
        GCD2.AllowSubTotal = True
        Return GCD2
    End Function
    ''' <summary>
    ''' Returns the same instance unchanged, letting callers pass either version to toLatest.
    ''' </summary>
    Public Shared Function toLatest(ByVal GCD2 As GridColumnDefinition2) As GridColumnDefinition2
        Return GCD2
    End Function
End Class

#End Region

#Region " RuleFunctionParameterInfo "

Public Class DefaultRuleFunctionParameterInfo
    Implements IRuleFunctionParameterInfo


    Private paramList As Object()


    ''' <summary>
    ''' Rejects Nothing and keeps the array itself, not a copy, so later changes by the caller show
    ''' through Parameters and Item.
    ''' </summary>
    Friend Sub New(ByVal parameters As Object())
        If parameters Is Nothing Then
            Throw New System.ArgumentNullException("parameters")
        End If
        paramList = parameters
    End Sub


    Public ReadOnly Property Parameters() As Object() Implements IRuleFunctionParameterInfo.Parameters
        Get
            Return paramList
        End Get
    End Property

    ''' <summary>
    ''' Indexes the stored array directly; an index outside 0 to Length - 1 raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Object Implements IRuleFunctionParameterInfo.Item
        Get
            Return paramList(index)
        End Get
    End Property

End Class

#End Region
