' Defines cell and column formatting for report output in two generations: CellStyle, with four
' fixed border widths and an axis-rotation switch, and CellStyle2, with a list of RBBorder entries
' that each pair a side with an RBLineStyle. ColumnStyle and ColumnStyle2 group a header, body and
' footer style of the matching generation, and the shared toLatest functions turn the older forms
' into the newer ones. Display format strings with decimal places are derived whenever
' NumberFormat or DecimalPlaces is set. ToFormat rebuilds them on demand, because they are not
' serialized. Equals compares member values in every class here, and Clone builds a new object
' through the public setters.
Imports System.Drawing

''' <summary>
''' Only the input values are serialized, because the derived format strings and the flag that marks
''' them as built are NonSerialized. A deserialized instance therefore rebuilds those strings the
''' first time ToFormat is read.
''' </summary>
<Serializable()> _
Public Class CellStyle
    Implements ICloneable

    ''' <summary>
    ''' Stores the four widths as raw fields. Each public side is mapped onto one of those fields,
    ''' and the mapping depends on AxisRotate. With the flag off, each side uses its own field.
    ''' </summary>
    <Serializable()> _
    Private Class BorderStyle
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing OrElse Not (TypeOf obj Is BorderStyle) Then
                Return False
            End If
            Dim lOther As BorderStyle = DirectCast(obj, BorderStyle)
            ' Compares the raw fields and the flag, not the sides as seen through the rotation.
            ' Two instances that report the same four sides but differ in AxisRotate are therefore
            ' unequal.
            If Me.lAxisRotate <> lOther.lAxisRotate OrElse _
                Me.lLeftWidth <> lOther.lLeftWidth OrElse _
                Me.lRightWidth <> lOther.lRightWidth OrElse _
                Me.lTopWidth <> lOther.lTopWidth OrElse _
                Me.lBottomWidth <> lOther.lBottomWidth Then
                Return False
            Else
                Return True
            End If
        End Function

        ' Left Border
        Public Property LeftBorder() As Integer
            Get
                ' When rotated, Left uses the top field, Right the bottom field, Top the right
                ' field and Bottom the left field. For example, with rotation on, setting
                ' LeftBorder to 2 writes lTopWidth. After rotation is turned off, TopBorder reads
                ' that 2.
                If lAxisRotate Then
                    Return lTopWidth
                End If
                Return lLeftWidth
            End Get
            Set(ByVal Value As Integer)
                ' The setter applies the same mapping as the getter, so a value reads back from
                ' the side it was written to as long as the flag does not change.
                If lAxisRotate Then
                    lTopWidth = Value
                Else
                    lLeftWidth = Value
                End If
            End Set
        End Property

        ' Right Border
        Public Property RightBorder() As Integer
            Get
                If lAxisRotate Then
                    Return lBottomWidth
                End If
                Return lRightWidth
            End Get
            Set(ByVal Value As Integer)
                If lAxisRotate Then
                    lBottomWidth = Value
                Else
                    lRightWidth = Value
                End If
            End Set
        End Property

        ' Top Border
        Public Property TopBorder() As Integer
            Get
                If lAxisRotate Then
                    Return lRightWidth
                End If
                Return lTopWidth
            End Get
            Set(ByVal Value As Integer)
                If lAxisRotate Then
                    lRightWidth = Value
                Else
                    lTopWidth = Value
                End If
            End Set
        End Property

        ' Bottom Border
        Public Property BottomBorder() As Integer
            Get
                If lAxisRotate Then
                    Return lLeftWidth
                End If
                Return lBottomWidth
            End Get
            Set(ByVal Value As Integer)
                If lAxisRotate Then
                    lLeftWidth = Value
                Else
                    lBottomWidth = Value
                End If
            End Set
        End Property

        ' Axis Rotate
        Public Property AxisRotate() As Boolean
            Get
                Return lAxisRotate
            End Get
            Set(ByVal Value As Boolean)
                ' Changing the flag moves no values. It only changes which field each side reads
                ' and writes, so existing widths appear on different sides afterwards.
                lAxisRotate = Value
            End Set
        End Property

        Sub New()
        End Sub

        ''' <summary>
        ''' The widths are held as if unrotated and start at zero, so a new style has no visible
        ''' border width.
        ''' </summary>
        Private lLeftWidth As Integer = 0
        Private lRightWidth As Integer = 0
        Private lTopWidth As Integer = 0
        Private lBottomWidth As Integer = 0
        Private lAxisRotate As Boolean = False
    End Class

#Region "Fields & Properties"
    ' Constructor
    Sub New()
    End Sub
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        ' Anything that is not a CellStyle, including Nothing, is unequal before any field is
        ' read.
        Dim target As CellStyle
        If obj Is Nothing OrElse Not (TypeOf obj Is CellStyle) Then
            Return False
        Else
            target = DirectCast(obj, CellStyle)
        End If
        ' The derived format strings and lInitialized are left out, since they are rebuilt
        ' from NumberFormat and DecimalPlaces. Color.Equals also compares how a colour was
        ' made, so Color.Black and Color.FromArgb(0, 0, 0) are not equal though they look the
        ' same. Font.Equals compares attributes such as family, size and style, so separately
        ' created fonts with the same attributes match. Shared String.Equals and Object.Equals
        ' accept Nothing on either side, so unset strings and fonts match.
        If Not (String.Equals(Me.lNumberFormat, target.lNumberFormat) AndAlso _
            String.Equals(Me.lDateFormat, target.lDateFormat) AndAlso _
            String.Equals(Me.lTextAlignment, target.lTextAlignment) AndAlso _
            Me.lTextIndent = target.lTextIndent AndAlso _
            Me.lDecimal = target.lDecimal AndAlso _
            Me.lBorders.Equals(target.lBorders) AndAlso _
            Me.lBackColor.Equals(target.lBackColor) AndAlso _
            Me.lForeColor.Equals(target.lForeColor) AndAlso _
            Object.Equals(Me.lFont, target.lFont)) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Builds both display strings from the current pair of values. For example, NumberFormat "0%"
    ''' with DecimalPlaces 2 gives "0%.00" for the plain form and "0.00%" for the percent form. When
    ''' NumberFormat is Nothing, nothing is rebuilt, and the previous strings and lInitialized keep
    ''' their values.
    ''' </summary>
    Private Sub ConfigureDerivedFormats()
        If Not (lNumberFormat Is Nothing) Then
            ' StrDup repeats the zero character lDecimal times, so 3 decimal places add "000"
            ' after the point.
            lNumberFormatPlusDecimal = Me.lNumberFormat & "." & StrDup(Me.lDecimal, "0"c)
            ' Drops the last character of the format before appending the decimals and a percent
            ' sign. This removes the "%" from a format such as "0%", so the sign is not doubled.
            lPercentageNumberFormatPlusDecimal = Me.lNumberFormat.Substring(0, Me.lNumberFormat.Length - 1) & "." & StrDup(Me.lDecimal, "0"c) & "%"
            lInitialized = True
        End If
    End Sub

    ''' <summary>
    ''' The Font is the same object in both styles, while the colours are structures and are copied
    ''' as values. TextIndent and the derived strings are not assigned here. The copy rebuilds its
    ''' strings through its own setters.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Dim CS As New CellStyle

        ' The flag is set first, so each side below is written through the same rotation it was
        ' read through.
        CS.AxisRotate = Me.lBorders.AxisRotate
        CS.BackColor = Me.lBackColor
        CS.BottomBorder = Me.lBorders.BottomBorder
        CS.DateFormat = Me.lDateFormat
        ' DecimalPlaces is set before NumberFormat. Its setter runs while the copy's NumberFormat
        ' is still Nothing and builds nothing. The NumberFormat setter then builds the strings
        ' using the decimal count already copied.
        CS.DecimalPlaces = Me.lDecimal
        CS.Font = Me.lFont
        CS.ForeColor = Me.lForeColor
        CS.LeftBorder = Me.lBorders.LeftBorder
        CS.NumberFormat = Me.lNumberFormat
        CS.RightBorder = Me.lBorders.RightBorder
        CS.TextAlignment = Me.lTextAlignment
        CS.TopBorder = Me.lBorders.TopBorder
        Return CS
    End Function

    ' Back Color
    Public Property BackColor() As System.Drawing.Color
        Get
            Return Me.lBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            lBackColor = Value
        End Set
    End Property

    ' Fore Color
    Public Property ForeColor() As System.Drawing.Color
        Get
            Return Me.lForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            lForeColor = Value
        End Set
    End Property

    ' Font
    Public Property Font() As Font
        Get
            Return Me.lFont
        End Get
        Set(ByVal Value As Font)
            lFont = Value
        End Set
    End Property

    ' Number Format
    Public Property NumberFormat() As String
        Get
            Return Me.lNumberFormat
        End Get
        Set(ByVal Value As String)
            lNumberFormat = Value
            ' Every change to the format rebuilds the derived strings, so they always match the
            ' latest pair of values.
            ConfigureDerivedFormats()
        End Set
    End Property

    ' Decimal Places
    Public Property DecimalPlaces() As Integer
        Get
            Return Me.lDecimal
        End Get
        Set(ByVal Value As Integer)
            lDecimal = Value
            ' Rebuilds with the new count. Nothing is built until NumberFormat has a value.
            ConfigureDerivedFormats()
        End Set
    End Property

    ' Date Format
    Public Property DateFormat() As String
        Get
            Return Me.lDateFormat
        End Get
        Set(ByVal Value As String)
            lDateFormat = Value
        End Set
    End Property

    ' Text Alignment
    Public Property TextAlignment() As String
        Get
            Return Me.lTextAlignment
        End Get
        Set(ByVal Value As String)
            lTextAlignment = Value
        End Set
    End Property

    ' Left Border
    Public Property LeftBorder() As Integer
        Get
            Return Me.lBorders.LeftBorder
        End Get
        Set(ByVal Value As Integer)
            lBorders.LeftBorder = Value
        End Set
    End Property

    ' Right Border
    Public Property RightBorder() As Integer
        Get
            Return Me.lBorders.RightBorder
        End Get
        Set(ByVal Value As Integer)
            Me.lBorders.RightBorder = Value
        End Set
    End Property

    ' Top Border
    Public Property TopBorder() As Integer
        Get
            Return Me.lBorders.TopBorder
        End Get
        Set(ByVal Value As Integer)
            Me.lBorders.TopBorder = Value
        End Set
    End Property

    ' Bottom Border
    Public Property BottomBorder() As Integer
        Get
            Return Me.lBorders.BottomBorder
        End Get
        Set(ByVal Value As Integer)
            Me.lBorders.BottomBorder = Value
        End Set
    End Property

    ' Axis Rotate
    Public Property AxisRotate() As Boolean
        Get
            Return Me.lBorders.AxisRotate
        End Get
        Set(ByVal Value As Boolean)
            Me.lBorders.AxisRotate = Value
        End Set
    End Property

    ' Format string for numbers
    Public ReadOnly Property ToFormat() As String
        Get
            ' After deserialization, or before any format was set, the flag is False and the
            ' derived strings are Nothing. This step builds them before one of them is returned.
            If Not Me.lInitialized Then
                ConfigureDerivedFormats()
            End If
            ' The trailing character decides: % selects the percent form, and anything else
            ' the plain one. For example, NumberFormat "0" with DecimalPlaces 3 returns
            ' "0.000". With no NumberFormat there is nothing to build and Nothing is returned.
            If Me.lNumberFormat IsNot Nothing AndAlso Me.lNumberFormat.Chars(Me.lNumberFormat.Length - 1) = "%" Then
                Return lPercentageNumberFormatPlusDecimal
            Else
                Return lNumberFormatPlusDecimal
            End If
        End Get
    End Property
#End Region

#Region "Private variables"
    Private lBackColor As Color
    Private lForeColor As Color
    Private lFont As Font
    Private lNumberFormat As String
    Private lDateFormat As String
    Private lTextAlignment As String
    Private lTextIndent As Integer
    ''' <summary>
    ''' Each CellStyle owns its own BorderStyle, created unrotated with all widths at zero.
    ''' </summary>
    Private lBorders As New BorderStyle
    Private lDecimal As Integer
    ''' <summary>
    ''' Marks whether the derived strings have been built. Because it is not serialized, it starts
    ''' False again after deserialization.
    ''' </summary>
    <NonSerialized()> Private lInitialized As Boolean = False
    <NonSerialized()> Private lNumberFormatPlusDecimal As String
    <NonSerialized()> Private lPercentageNumberFormatPlusDecimal As String
#End Region

End Class

<Serializable()> _
Public Class CellStyle2
    Implements ICloneable

#Region "Constructors"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Default constructor sets regular data cell style settings
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Sub New()
        ' Color.Empty means no background colour is set, unlike an explicit white. The text colour
        ' defaults to black.
        lBackColor = Color.Empty
        lForeColor = Color.Black
        lFont = New Font("Arial", 8, FontStyle.Regular)
        ' The plain "0" format with zero decimal places. The derived strings are not built here,
        ' because the fields are assigned directly rather than through the setters.
        lNumberFormat = "0"
        lTextAlignment = "left"
        lTextIndent = 0
        lDecimal = 0
        ' Starts with an empty border list, so lookups by direction return Nothing until a border
        ' is added.
        lBorders = New ArrayList
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' This constructor sets the basic fields to reasonable values for
    ''' the Header and Footer case.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Sub New(ByVal Header As Boolean, ByVal Footer As Boolean)
        ' Repeats the defaults of the parameterless constructor, then applies the header, footer
        ' or body variation below.
        lBackColor = Color.Empty
        lForeColor = Color.Black
        lFont = New Font("Arial", 8, FontStyle.Regular)
        lNumberFormat = "0"
        lTextAlignment = "left"
        lTextIndent = 0
        lDecimal = 0
        lBorders = New ArrayList
        ' Header is tested first, so passing True for both arguments gives the header look and
        ' Footer is ignored.
        If Header Then
            lBackColor = Color.LightGray
            ' Assigning through the property replaces the regular font created a few lines above.
            Me.Font = New Font("Arial", 8, FontStyle.Italic)
            lTextAlignment = "center"
        ElseIf Footer Then
            lBackColor = Color.LightBlue
            Me.Font = New Font("Arial", 8, FontStyle.Bold)
            lTextAlignment = "right"
        Else
            ' With both flags False the result is a body cell. Unlike the parameterless
            ' constructor, this gives right-aligned text.
            Me.Font = New Font("Arial", 8, FontStyle.Regular)
            lTextAlignment = "right"
        End If
    End Sub
#End Region

#Region "Object Overrides"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Equality override based on member values, not references
    ''' </summary>
    ''' <param name="obj">object to compare to</param>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Anything that is not a CellStyle2, including Nothing, is unequal before any field is
        ' read.
        Dim lOther As CellStyle2
        If obj Is Nothing OrElse Not (TypeOf obj Is CellStyle2) Then
            Return False
        Else
            lOther = DirectCast(obj, CellStyle2)
        End If
        ' Shared String.Equals accepts Nothing on either side, so two null formats or
        ' alignments match. The Color and Font comparisons behave as in CellStyle.Equals.
        ' Borders are compared item by item, in order.
        If Not (String.Equals(Me.lNumberFormat, lOther.lNumberFormat) AndAlso _
            String.Equals(Me.lTextAlignment, lOther.lTextAlignment) AndAlso _
            Me.lTextIndent = lOther.lTextIndent AndAlso _
            Me.lDecimal = lOther.lDecimal AndAlso _
            Me.lBorders.ToArray.SequenceEqual(lOther.lBorders.ToArray) AndAlso _
            Me.lBackColor.Equals(lOther.lBackColor) AndAlso _
            Me.lForeColor.Equals(lOther.lForeColor) AndAlso _
            Me.lFont.Equals(lOther.lFont)) Then
            Return False
        End If

        Return True
    End Function
#End Region

#Region "Interface implementations"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Establish formats for double and percent style cells
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Private Sub ConfigureDerivedFormats()
        ' Works the same way as in CellStyle. For example, NumberFormat "0" with DecimalPlaces 3
        ' gives "0.000" for the plain form and ".000%" for the percent form, because removing the
        ' last character of "0" leaves nothing before the point.
        If Not (lNumberFormat Is Nothing) Then
            lNumberFormatPlusDecimal = Me.lNumberFormat & "." & StrDup(Me.lDecimal, "0"c)
            lPercentageNumberFormatPlusDecimal = Me.lNumberFormat.Substring(0, Me.lNumberFormat.Length - 1) & "." & StrDup(Me.lDecimal, "0"c) & "%"
            lInitialized = True
        End If
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Clone a copy of the CellStyle to a new object
    ''' </summary>
    ''' <remarks>Non-deep copy</remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' The new instance starts from the default constructor. DecimalPlaces is therefore applied
        ' to the default "0" format first, and the derived strings are rebuilt again once
        ' NumberFormat is copied.
        Dim CS As New CellStyle2
        CS.BackColor = Me.lBackColor
        CS.DecimalPlaces = Me.lDecimal
        ' The Font object is shared with the original, not duplicated.
        CS.Font = Me.lFont
        CS.ForeColor = Me.lForeColor
        CS.NumberFormat = Me.lNumberFormat
        CS.TextAlignment = Me.lTextAlignment
        ' Both styles hold the same list object. BorderAdd or BorderReplace on either style is
        ' seen by both. BorderClear gives only the calling instance a fresh list, so the other
        ' style keeps its borders.
        CS.Borders = Me.Borders
        Return CS
    End Function
#End Region

#Region "Properties"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Background Color
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property BackColor() As System.Drawing.Color
        Get
            Return Me.lBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            lBackColor = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Foreground color
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property ForeColor() As System.Drawing.Color
        Get
            Return Me.lForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            lForeColor = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Cell font
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property Font() As Font
        Get
            Return Me.lFont
        End Get
        Set(ByVal Value As Font)
            lFont = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Number formatting
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property NumberFormat() As String
        Get
            Return Me.lNumberFormat
        End Get
        Set(ByVal Value As String)
            lNumberFormat = Value
            ConfigureDerivedFormats()
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Decimal point placement for numeric formats
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property DecimalPlaces() As Integer
        Get
            Return Me.lDecimal
        End Get
        Set(ByVal Value As Integer)
            lDecimal = Value
            ConfigureDerivedFormats()
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Horizontal alignment of text
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property TextAlignment() As String
        Get
            Return Me.lTextAlignment
        End Get
        Set(ByVal Value As String)
            lTextAlignment = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Collection of RBBorder objects describing lines and spacing
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property Borders() As ArrayList
        Get
            Return Me.lBorders
        End Get
        Set(ByVal Value As ArrayList)
            ' Stores the caller's list itself. Later changes made through that list reference show
            ' up in this style.
            lBorders = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Return format properly for numbers
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public ReadOnly Property ToFormat() As String
        Get
            ' Rebuilds the strings after deserialization, when the non-serialized fields come back
            ' empty.
            If Not Me.lInitialized Then
                ConfigureDerivedFormats()
            End If
            ' Only the final character decides. A format ending in "%" returns the percent form
            ' and any other ending returns the plain form.
            If Me.lNumberFormat.Chars(Me.lNumberFormat.Length - 1) = "%" Then
                Return lPercentageNumberFormatPlusDecimal
            Else
                Return lNumberFormatPlusDecimal
            End If
        End Get
    End Property
#End Region

#Region "Casting"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Upgrade a CellStyle object to a CellStyle2 object
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Overloads Shared Function toLatest(ByVal obj As CellStyle) As CellStyle2
        ' Copies colours, decimal places, number format and alignment. The font, borders and
        ' indent come from the default constructor instead. DecimalPlaces is set before
        ' NumberFormat, so the derived strings use the copied decimal count.
        Dim lNew As New CellStyle2
        lNew.BackColor = obj.BackColor
        lNew.DecimalPlaces = obj.DecimalPlaces
        lNew.ForeColor = obj.ForeColor
        lNew.NumberFormat = obj.NumberFormat
        lNew.TextAlignment = obj.TextAlignment
        Return lNew
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Upgrade shortcut - do nothing if already a CellStyle2
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Overloads Shared Function toLatest(ByVal CS As CellStyle2) As CellStyle2
        ' Returns the same instance, so callers can pass either generation to toLatest and always
        ' get a CellStyle2.
        Return CS
    End Function

#End Region

#Region "Private Fields"
    ' Represents the control over each border
    Private lBorders As ArrayList
    ' Set while configuring the derived formats
    <NonSerialized()> Private lInitialized As Boolean
    Private lBackColor As Color
    Private lForeColor As Color
    Private lFont As Font
    Private lNumberFormat As String
    Private lTextAlignment As String
    Private lTextIndent As Integer
    Private lDecimal As Integer
    <NonSerialized()> Private lNumberFormatPlusDecimal As String
    ' Represents the percentage number format with decimal places
    <NonSerialized()> Private lPercentageNumberFormatPlusDecimal As String
#End Region

#Region "Object Navigation"

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Querying interface for borders by index or direction
    ''' </summary>
    ''' <value>The index.</value>
    ''' ---------------------------------------------------------------------------------------
    Default Public ReadOnly Property Border(ByVal Index As Integer) As RBBorder
        Get
            ' Indexes the list in insertion order. An index outside 0 to Count - 1 makes the
            ' ArrayList throw ArgumentOutOfRangeException.
            Return lBorders.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Scans in insertion order and returns the first entry with the matching direction. It returns
    ''' Nothing when the list is empty or no entry matches.
    ''' </summary>
    Default Public ReadOnly Property Border(ByVal Direction As RBBorder.DirectionEnum) As RBBorder
        Get
            Dim rb As RBBorder
            If lBorders.Count > 0 Then
                For ndx As Integer = 0 To lBorders.Count - 1
                    rb = lBorders.Item(ndx)
                    If rb.Direction = Direction Then
                        Return rb
                    End If
                Next
                Return Nothing
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Border manipulation"

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Append a border to the collection of borders, allowing for as many
    ''' borders as desired
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub BorderAdd(ByVal _Direction As RBBorder.DirectionEnum, ByVal _Line As RBLineStyle)
        ' Appends without checking for an existing entry on the same side. A later lookup by
        ' direction still finds the earlier entry first.
        Dim rb As New RBBorder(_Direction, _Line)
        Me.Borders.Add(rb)
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Replace current border line style with a new one, or ADD a new
    ''' one if the existing one is not found.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub BorderReplace(ByVal _Direction As RBBorder.DirectionEnum, ByVal _Line As RBLineStyle)
        ' Replaces only the first entry for the given direction. If there is no such entry, or the
        ' list is empty, it appends a new one instead.
        If lBorders.Count > 0 Then
            Dim i As Integer = 0
            Dim rb As RBBorder = lBorders.Item(i)
            ' Stops at the first match or at the last index. When it stops, rb is either the match
            ' or the last entry.
            While i < lBorders.Count - 1 AndAlso rb.Direction <> _Direction
                i += 1
                rb = lBorders.Item(i)
            End While
            ' For example, with the borders [Left, Top], replacing Top stops at index 1 and
            ' overwrites that entry. Replacing Right reaches index 1, finds Top and appends a new
            ' entry instead.
            If rb.Direction = _Direction Then
                lBorders.Item(i) = New RBBorder(_Direction, _Line)
            Else
                BorderAdd(_Direction, _Line)
            End If
        Else
            BorderAdd(_Direction, _Line)
        End If
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Clear all borders
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub BorderClear()
        ' Assigns a new list rather than emptying the current one. Another style that shares the
        ' old list, such as a clone, keeps its entries.
        lBorders = New ArrayList
    End Sub
#End Region

End Class

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Holds a descriptor for each border, by direction
''' </summary>
''' ---------------------------------------------------------------------------------------
<Serializable()> _
Public Class RBBorder

#Region "Constructors"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New()
        ' Without arguments, the line style has zero widths and indents and Color.Empty. Direction
        ' is Left, the enum's zero value.
        _LineStyle = New RBLineStyle
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="_Direction">Which side of the cell for this border</param>
    ''' <param name="_Line">Line attributes</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New(ByVal _Direction As DirectionEnum, ByVal _Line As RBLineStyle)
        ' This default line style is immediately replaced by _Line through the LineStyle setter.
        ' Passing Nothing therefore leaves LineStyle as Nothing.
        _LineStyle = New RBLineStyle
        Direction = _Direction
        LineStyle = _Line
    End Sub

#End Region

#Region "Object Overrides"
    ''' <summary>
    ''' Equality override based on member values, not references
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is RBBorder) Then Return False
        Dim lOther As RBBorder = DirectCast(obj, RBBorder)
        ' Object.Equals handles Nothing on either side and otherwise uses RBLineStyle.Equals. Two
        ' borders match when they share a side and have equal line attributes.
        Return Me._Dir = lOther._Dir AndAlso Object.Equals(Me._LineStyle, lOther._LineStyle)
    End Function
#End Region

#Region "Properties and Enumerations"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' List what square to put the border on
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Enum DirectionEnum
        ''' <summary>
        ''' The members take the values 0 through 5 in declaration order, starting with Left.
        ''' </summary>
        Left
        Top
        Right
        Bottom
        DiagLT
        DiagRB
    End Enum

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Which directional border
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property Direction() As DirectionEnum
        Get
            Return _Dir
        End Get
        Set(ByVal Value As DirectionEnum)
            _Dir = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Line attributes
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property LineStyle() As RBLineStyle
        Get
            Return _LineStyle
        End Get
        Set(ByVal Value As RBLineStyle)
            _LineStyle = Value
        End Set
    End Property

#End Region

#Region "Private fields"
    Private _Dir As DirectionEnum
    Private _LineStyle As RBLineStyle
#End Region

End Class

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Styling information for report borders
''' </summary>
''' ---------------------------------------------------------------------------------------
<Serializable()> _
Public Class RBLineStyle

#Region "Constructors"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New()
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="_Width">Line width in pixels</param>
    ''' <param name="_Color">Line color</param>
    ''' <param name="_StartIndent">Indentation from cell start</param>
    ''' <param name="_EndIndent">Indentation from cell end</param>
    ''' <param name="_Offset">Indentation from cell edge</param>
    ''' ---------------------------------------------------------------------------------------
    Public Sub New(ByVal _Width As Integer, ByVal _Color As Color, ByVal _StartIndent As Integer, ByVal _EndIndent As Integer, ByVal _Offset As Integer)
        ' Each argument goes through its property setter. The _Offset argument ends up in the top
        ' and bottom offset field.
        LineWidth = _Width
        LineColor = _Color
        StartIndent = _StartIndent
        EndIndent = _EndIndent
        Offset = _Offset
    End Sub
#End Region

#Region "Object Overrides"
    ''' <summary>
    ''' Equality override based on member values, not references
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is RBLineStyle) Then Return False
        Dim lOther As RBLineStyle = DirectCast(obj, RBLineStyle)
        ' All five values must match. The colours are compared with Color.Equals, so a named
        ' colour and the same ARGB value built with FromArgb do not match.
        Return Me._StartIndent = lOther._StartIndent AndAlso Me._EndIndent = lOther._EndIndent AndAlso _
            Me._TopBottomOffset = lOther._TopBottomOffset AndAlso Me._LineColor.Equals(lOther._LineColor) AndAlso _
            Me._LineWidth = lOther._LineWidth
    End Function
#End Region

#Region "Properties"
    Public Property StartIndent() As Integer
        Get
            Return _StartIndent
        End Get
        Set(ByVal Value As Integer)
            _StartIndent = Value
        End Set
    End Property

    Public Property EndIndent() As Integer
        Get
            Return _EndIndent
        End Get
        Set(ByVal Value As Integer)
            _EndIndent = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored in _TopBottomOffset. Equality compares that field.
    ''' </summary>
    Public Property Offset() As Integer
        Get
            Return _TopBottomOffset
        End Get
        Set(ByVal Value As Integer)
            _TopBottomOffset = Value
        End Set
    End Property

    Public Property LineColor() As Color
        Get
            Return _LineColor
        End Get
        Set(ByVal Value As Color)
            _LineColor = Value
        End Set
    End Property

    Public Property LineWidth() As Integer
        Get
            Return _LineWidth
        End Get
        Set(ByVal Value As Integer)
            _LineWidth = Value
        End Set
    End Property
#End Region

#Region "Private fields"
    Private _StartIndent As Integer = 0
    Private _EndIndent As Integer = 0
    Private _TopBottomOffset As Integer = 0
    ''' <summary>
    ''' Color.Empty marks that no line colour has been chosen yet.
    ''' </summary>
    Private _LineColor As Color = Color.Empty
    Private _LineWidth As Integer = 0
#End Region

End Class


#Region "Header/Body/Footer Class"
''' ---------------------------------------------------------------------------------------
''' <summary>
''' A ColumnStyle holds multiple CellStyle objects.
''' </summary>
''' ---------------------------------------------------------------------------------------
<Serializable()> _
Public Class ColumnStyle
    Implements ICloneable

    ''' <summary>
    ''' Each of the three cell styles is cloned separately, so the copy's styles can be changed
    ''' independently. Their Font objects are still shared.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Dim cs As New ColumnStyle

        cs.StyleName = Me.lStyleName
        cs.HeaderStyle = CType(Me.headStyle.Clone(), CellStyle)
        cs.FooterStyle = CType(Me.FootStyle.Clone(), CellStyle)
        cs.BodyStyle = CType(Me.bdyStyle.Clone(), CellStyle)
        ' Runs after the clones are assigned. The setter copies the header's flag into all three
        ' cloned styles, so all three end up with the header's rotation.
        cs.AxisRotate = Me.HeaderStyle.AxisRotate
        Return cs
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim cs As ColumnStyle

        ' Anything that is not a ColumnStyle, including Nothing, is unequal before any member is
        ' read.
        If obj Is Nothing OrElse Not (TypeOf obj Is ColumnStyle) Then
            Return False
        Else
            cs = DirectCast(obj, ColumnStyle)
        End If

        If Not String.Equals(Me.StyleName, cs.StyleName) Then Return False
        ' The AxisRotate property reads only the body style. The header and footer flags are
        ' compared through CellStyle.Equals below.
        If Me.AxisRotate <> cs.AxisRotate Then Return False

        If Not (Me.HeaderStyle.Equals(cs.HeaderStyle) _
        AndAlso Me.BodyStyle.Equals(cs.BodyStyle) _
        AndAlso Me.FooterStyle.Equals(cs.FooterStyle)) Then
            Return False
        End If

        Return True
    End Function

    ' Constructor
    Sub New()
        ' Initialize fields
        bdyStyle = New CellStyle
        ' Replaces the instances created by the field initializers, so each column starts with
        ' three separate default CellStyles.
        FootStyle = New CellStyle
        headStyle = New CellStyle
    End Sub

    ' Property(s)
    Public Property StyleName() As String
        Get
            Return lStyleName
        End Get
        Set(ByVal Value As String)
            lStyleName = Value
        End Set
    End Property

    Public Property HeaderStyle() As CellStyle
        Get
            Return headStyle
        End Get
        Set(ByVal Value As CellStyle)
            headStyle = Value
        End Set
    End Property

    Public Property FooterStyle() As CellStyle
        Get
            Return FootStyle
        End Get
        Set(ByVal Value As CellStyle)
            FootStyle = Value
        End Set
    End Property

    Public Property BodyStyle() As CellStyle
        Get
            Return bdyStyle
        End Get
        Set(ByVal Value As CellStyle)
            bdyStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports only the body's flag. The setter writes all three, which keeps them in
    ''' step when the flag is changed through this property.
    ''' </summary>
    Public Property AxisRotate() As Boolean
        Get
            Return Me.bdyStyle.AxisRotate
        End Get
        Set(ByVal Value As Boolean)
            Me.headStyle.AxisRotate = Value
            Me.bdyStyle.AxisRotate = Value
            Me.FootStyle.AxisRotate = Value
        End Set
    End Property


    Public Overrides Function ToString() As String
        ' Returns the style name, or Nothing if no name has been set.
        Return Me.lStyleName
    End Function

    ' Private Variables
    Private headStyle As New CellStyle
    ''' <summary>
    ''' Field initializers run before the constructor body, so these instances exist only until the
    ''' constructor replaces them.
    ''' </summary>
    Private bdyStyle As New CellStyle
    Private FootStyle As New CellStyle
    Private lStyleName As String

End Class
#End Region

<Serializable()> _
Public Class ColumnStyle2
    Implements ICloneable

    ''' <summary>
    ''' Each CellStyle2.Clone shares its Font and its border list with the original. Border edits
    ''' made through the copy therefore also affect this column's styles.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Dim cs As New ColumnStyle2

        cs.StyleName = Me.lStyleName
        cs.HeaderStyle = CType(Me.headStyle.Clone(), CellStyle2)
        cs.FooterStyle = CType(Me.FootStyle.Clone(), CellStyle2)
        cs.BodyStyle = CType(Me.bdyStyle.Clone(), CellStyle2)
        Return cs
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim cs As ColumnStyle2

        If obj Is Nothing OrElse Not (TypeOf obj Is ColumnStyle2) Then
            Return False
        Else
            cs = DirectCast(obj, ColumnStyle2)
        End If

        ' Compares the name, then the three cell styles. The newer cell styles have no rotation
        ' flag to compare.
        If Not String.Equals(Me.StyleName, cs.StyleName) Then Return False

        If Not (Me.HeaderStyle.Equals(cs.HeaderStyle) _
        AndAlso Me.BodyStyle.Equals(cs.BodyStyle) _
        AndAlso Me.FooterStyle.Equals(cs.FooterStyle)) Then
            Return False
        End If

        Return True
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Initialize basic fields
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Sub New()
        ' Gives the column the header, body and footer presets: a grey italic centred header, a
        ' right-aligned body and a light blue bold right-aligned footer.
        headStyle = New CellStyle2(True, False)
        bdyStyle = New CellStyle2(False, False)
        FootStyle = New CellStyle2(False, True)
    End Sub

    ' Property(s)
    Public Property StyleName() As String
        Get
            Return lStyleName
        End Get
        Set(ByVal Value As String)
            lStyleName = Value
        End Set
    End Property

    Public Property HeaderStyle() As CellStyle2
        Get
            Return headStyle
        End Get
        Set(ByVal Value As CellStyle2)
            headStyle = Value
        End Set
    End Property

    Public Property FooterStyle() As CellStyle2
        Get
            Return FootStyle
        End Get
        Set(ByVal Value As CellStyle2)
            FootStyle = Value
        End Set
    End Property

    Public Property BodyStyle() As CellStyle2
        Get
            Return bdyStyle
        End Get
        Set(ByVal Value As CellStyle2)
            bdyStyle = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.lStyleName
    End Function

#Region "Casting Methods"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Upgrade a ColumnStyle object to ColumnStyle2 format
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Overloads Shared Function toLatest(ByVal Obj As ColumnStyle) As ColumnStyle2
        ' Each part is converted separately. Because CellStyle2.toLatest starts from the
        ' parameterless constructor, the converted header and footer do not get the presets of the
        ' new column.
        Dim lNew As New ColumnStyle2
        lNew.BodyStyle = CellStyle2.toLatest(Obj.BodyStyle)
        lNew.FooterStyle = CellStyle2.toLatest(Obj.FooterStyle)
        lNew.HeaderStyle = CellStyle2.toLatest(Obj.HeaderStyle)
        lNew.StyleName = Obj.StyleName
        Return lNew
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Upgrade shortcut function - do nothing if already a ColumnStyle2
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Overloads Shared Function toLatest(ByVal Obj As ColumnStyle2) As ColumnStyle2
        ' Returns the same instance unchanged, so callers need not check which generation they
        ' hold.
        Return Obj
    End Function
#End Region

    ''' <summary>
    ''' These field initializers are replaced in the constructor by the header, body and footer
    ''' presets.
    ''' </summary>
    Private headStyle As New CellStyle2
    Private bdyStyle As New CellStyle2
    Private FootStyle As New CellStyle2
    Private lStyleName As String
End Class
