' Holds the drawing settings a cell reads: font parts, fill, text and selection brushes, border
' colour and width, text layout and a number format. Font settings are kept as separate fields, so
' Font, ZoomFont and BorderPen build a new object on every read that the caller must dispose. The
' brushes and StringFormat, by contrast, are handed out as the stored references. Clone and Equals
' each work over only a subset of these settings.
Option Explicit On

Imports System.Drawing

Public Class SimpleStyle
    Implements iStyle
#Region "Members"
    Dim lclFontFamily As String = "Times New Roman"
    ''' <summary>
    ''' Defaults are the shared System.Drawing brushes; the setters store whatever reference they
    ''' are given.
    ''' </summary>
    Dim lclBackColor As Brush = System.Drawing.Brushes.White
    Dim lclForeColor As Brush = System.Drawing.Brushes.Black
    Dim lclSelectColor As Brush = System.Drawing.Brushes.CadetBlue
    Dim lclBorderColor As System.Drawing.Color = System.Drawing.Color.LightGray
    Dim lclBorderWidth As Integer = 1
    Dim lclItalic As Boolean = False
    Dim lclBold As Boolean = False
    Dim lclUnderline As Boolean = False
    Dim lclSize As Single = 8
    ''' <summary>
    ''' One StringFormat per style, returned by reference from StringFormat, so changing it through
    ''' the getter changes this style for every cell using it.
    ''' </summary>
    Dim lclStringFormat As New StringFormat
    ''' <summary>
    ''' SimpleCell applies this to values that IsNumeric accepts.
    ''' </summary>
    Dim lclNumberFormat As String = "#,##0.00"
#End Region


#Region "Constructors"

    Public Sub New()
        ' Field initialisers run before this body, so lclStringFormat already exists. The defaults
        ' are vertically centred, left-aligned and untrimmed text.
        StringFormat.LineAlignment = StringAlignment.Center
        StringFormat.Alignment = StringAlignment.Near
        StringFormat.Trimming = StringTrimming.None
    End Sub

#End Region

#Region "Properties"

    Public Property SelectedColor() As System.Drawing.Brush Implements iStyle.SelectedColor
        Get
            Return lclSelectColor
        End Get
        Set(ByVal value As System.Drawing.Brush)
            lclSelectColor = value
        End Set
    End Property
    Public Property BorderColor() As System.Drawing.Color Implements iStyle.BorderColor
        Get
            Return lclBorderColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            lclBorderColor = value
        End Set
    End Property
    Public Property BorderWidth() As Integer Implements iStyle.BorderWidth
        Get
            Return lclBorderWidth
        End Get
        Set(ByVal value As Integer)
            lclBorderWidth = value
        End Set
    End Property
    Public ReadOnly Property BorderPen() As System.Drawing.Pen Implements iStyle.BorderPen
        Get
            ' Each read creates a new Pen for the caller to dispose; inset alignment draws the
            ' stroke inside the rectangle so wide borders stay within the cell.
            Dim P As New System.Drawing.Pen(Me.BorderColor, Me.BorderWidth)
            P.Alignment = System.Drawing.Drawing2D.PenAlignment.Inset
            Return P
        End Get
    End Property
    Public Property BackColor() As System.Drawing.Brush Implements iStyle.BackColor
        Get
            Return lclBackColor
        End Get
        Set(ByVal value As System.Drawing.Brush)
            lclBackColor = value
        End Set
    End Property
    Public Property ForeColor() As System.Drawing.Brush Implements iStyle.ForeColor
        Get
            Return lclForeColor
        End Get
        Set(ByVal value As System.Drawing.Brush)
            lclForeColor = value
        End Set
    End Property
    Public Property StringFormat() As System.Drawing.StringFormat Implements iStyle.StringFormat
        Get
            Return lclStringFormat
        End Get
        Set(ByVal value As System.Drawing.StringFormat)
            lclStringFormat = value
        End Set
    End Property
    Public Property NumberFormat() As String Implements iStyle.NumberFormat
        Get
            Return lclNumberFormat
        End Get
        Set(ByVal value As String)
            lclNumberFormat = value
        End Set
    End Property
    Public Property Font() As System.Drawing.Font Implements iStyle.Font
        Get
            ' Each read returns a new Font at zoom 1, which the caller must dispose.
            Return GetFontObject(1)
        End Get
        Set(ByVal value As System.Drawing.Font)
            ' Only name, size and style flags are copied out and the Font itself is not kept, so
            ' the caller may dispose it after setting; a Nothing value throws here.
            lclFontFamily = value.Name
            lclSize = value.Size
            lclBold = value.Bold
            lclItalic = value.Italic
            lclUnderline = value.Underline
        End Set
    End Property
    Public Property FontFamily() As String Implements iStyle.FontFamily
        Get
            Return lclFontFamily
        End Get
        Set(ByVal value As String)
            lclFontFamily = value
        End Set
    End Property
    Public Property FontSize() As Single Implements iStyle.FontSize
        Get
            Return lclSize
        End Get
        Set(ByVal value As Single)
            lclSize = value
        End Set
    End Property
    Public Property Bold() As Boolean Implements iStyle.Bold
        Get
            Return lclBold
        End Get
        Set(ByVal value As Boolean)
            lclBold = value

        End Set
    End Property

    Public Property Italics() As Boolean Implements iStyle.Italics
        Get
            Return lclItalic
        End Get
        Set(ByVal value As Boolean)
            lclItalic = value
        End Set
    End Property

    Public Property Underline() As Boolean Implements iStyle.Underline
        Get
            Return lclUnderline
        End Get
        Set(ByVal value As Boolean)
            lclUnderline = value
        End Set
    End Property
#End Region

#Region "Methods"

    Private Function GetFontObject(ByVal ZoomLevel As Single) As Font
        ' Flags combine with Or: bold and underline give Bold Or Underline. Size is scaled, so 8
        ' pt at zoom 1.5 gives 12 pt; a zoom of 0 or less yields a size the Font constructor
        ' rejects with an exception.
        Dim F As FontStyle = FontStyle.Regular
        If lclBold = True Then F = FontStyle.Bold
        If lclItalic = True Then F = F Or FontStyle.Italic
        If lclUnderline = True Then F = F Or FontStyle.Underline
        Return New Font(lclFontFamily, lclSize * ZoomLevel, F)

    End Function

#End Region

#Region "Inherited Methods"

    Public Overridable ReadOnly Property [Equals](ByVal S As iStyle) As Boolean
        Get
            ' And does not short-circuit, so every comparison runs and S must not be Nothing.
            ' Border colour, border width and selected colour are not compared, and the brushes
            ' and StringFormat are compared with their own Equals.
            Return Me.FontFamily = S.FontFamily And _
                   Me.FontSize = S.FontSize And _
                   Me.Bold = S.Bold And _
                   Me.Italics = S.Italics And _
                   Me.Underline = S.Underline And _
                   Me.BackColor.Equals(S.BackColor) And _
                   Me.ForeColor.Equals(S.ForeColor) And _
                   Me.NumberFormat = S.NumberFormat And _
                   Me.StringFormat.Equals(S.StringFormat)
        End Get
    End Property
    Public Overridable ReadOnly Property Clone() As iStyle Implements iStyle.Clone
        Get
            ' The copy takes the font settings and the same back and fore brush references; border
            ' colour and width, selected colour, number format and string format are those of a
            ' new SimpleStyle.
            Dim STmp As New SimpleStyle
            With STmp
                .FontFamily = Me.FontFamily
                .FontSize = Me.FontSize
                .Bold = Me.Bold
                .Italics = Me.Italics
                .Underline = Me.Underline
                .BackColor = Me.BackColor
                .ForeColor = Me.ForeColor
            End With
            Return STmp
        End Get
    End Property
    Public ReadOnly Property ZoomFont(ByVal ZoomLevel As Single) As Font Implements iStyle.ZoomFont
        Get
            Return GetFontObject(ZoomLevel)
        End Get
    End Property


#End Region

End Class
