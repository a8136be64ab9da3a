''' <summary>
''' Holds the default look for table cells and hands it out as style objects. The constructor fills
''' eleven default fields, and the properties read and replace them. The GetDefault…Style functions
''' copy the current values into a new CellStyle on each call, so a change made through a property
''' shows only in styles built afterwards. GetDefaultColumnStyle joins one header, one body and one
''' footer style under the name "&lt;Default&gt;".
''' </summary>
Public Class SGConstants
    Dim defaultHeaderColor As System.Drawing.Color
    Dim defaultFooterColor As System.Drawing.Color
    Dim defaultBodyColor As System.Drawing.Color
    Dim defaultForeColor As System.Drawing.Color
    Dim defaultFont As System.Drawing.Font
    Dim defaultNumberFormat As String
    Dim defaultDateFormat As String
    Dim defaultHeaderAlignment As String
    Dim defaultTextAlignment As String
    Dim defaultTextIndent As Integer
    Dim defaultDecimal As Integer

    Sub New()
        ' The header colour is looked up by the known system colour name Control, so it follows
        ' the system palette rather than a fixed colour value.
        defaultHeaderColor = Drawing.Color.FromName("Control")
        defaultFooterColor = Drawing.Color.LightGray
        defaultBodyColor = Drawing.Color.White
        defaultForeColor = Drawing.Color.Black
        defaultFont = New Drawing.Font("Microsoft Sans Serif", 8.5F)
        ' NumberFormat and DateFormat are .NET format strings: "0" shows a number rounded to a
        ' whole value with no separators, and the date pattern puts month, day and four-digit year
        ' in that order.
        defaultNumberFormat = "0"
        defaultDateFormat = "MM/dd/yyyy"
        ' Only header cells take the header alignment, so headers are centred while body and
        ' footer cells share the right alignment set on the next line.
        defaultHeaderAlignment = "Center"
        defaultTextAlignment = "Right"
        defaultTextIndent = 0
        defaultDecimal = 2
    End Sub


    Property HeaderColor() As System.Drawing.Color
        Get
            Return defaultHeaderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            defaultHeaderColor = Value
        End Set
    End Property

    Property FooterColor() As System.Drawing.Color
        Get
            Return defaultFooterColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            defaultFooterColor = Value
        End Set
    End Property

    Property BodyColor() As System.Drawing.Color
        Get
            Return defaultBodyColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            defaultBodyColor = Value
        End Set
    End Property

    Property ForeColor() As System.Drawing.Color
        Get
            Return defaultForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            defaultForeColor = Value
        End Set
    End Property

    Property Font() As System.Drawing.Font
        Get
            Return defaultFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            defaultFont = Value
        End Set
    End Property

    Property NumberFormat() As String
        Get
            Return defaultNumberFormat
        End Get
        Set(ByVal Value As String)
            defaultNumberFormat = Value
        End Set
    End Property

    Property DateFormat() As String
        Get
            Return defaultDateFormat
        End Get
        Set(ByVal Value As String)
            defaultDateFormat = Value
        End Set
    End Property

    Property HeaderAlignment() As String
        Get
            Return defaultHeaderAlignment
        End Get
        Set(ByVal Value As String)
            defaultHeaderAlignment = Value
        End Set
    End Property

    Property TextAlignment() As String
        Get
            Return defaultTextAlignment
        End Get
        Set(ByVal Value As String)
            defaultTextAlignment = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is typed String over an Integer field, so a value set here is converted to a
    ''' number when stored and has to be numeric text, while the getter hands the number back as
    ''' text.
    ''' </summary>
    Property TextIndent() As String
        Get
            Return defaultTextIndent
        End Get
        Set(ByVal Value As String)
            defaultTextIndent = Value
        End Set
    End Property

    Property DecimalPlaces() As Integer
        Get
            Return defaultDecimal
        End Get
        Set(ByVal Value As Integer)
            defaultDecimal = Value
        End Set
    End Property

    ''' <summary>
    ''' A header style differs from a body style only in back colour and alignment; the foreground,
    ''' font, formats and decimal places all come from the same shared defaults.
    ''' </summary>
    Function GetDefaultHeaderStyle() As CellStyle
        Dim cs = New CellStyle
        cs.BackColor = defaultHeaderColor
        cs.ForeColor = defaultForeColor
        cs.Font = defaultFont
        cs.NumberFormat = defaultNumberFormat
        cs.DateFormat = defaultDateFormat
        cs.TextAlignment = defaultHeaderAlignment
        cs.DecimalPlaces = defaultDecimal
        GetDefaultHeaderStyle = cs
    End Function

    Function GetDefaultBodyStyle() As CellStyle
        Dim cs = New CellStyle
        cs.BackColor = defaultBodyColor
        cs.ForeColor = defaultForeColor
        cs.Font = defaultFont
        cs.NumberFormat = defaultNumberFormat
        cs.DateFormat = defaultDateFormat
        cs.TextAlignment = defaultTextAlignment
        cs.DecimalPlaces = defaultDecimal
        GetDefaultBodyStyle = cs
    End Function

    ''' <summary>
    ''' Footer cells take their own colour but reuse the body's text alignment rather than the
    ''' header's.
    ''' </summary>
    Function GetDefaultFooterStyle() As CellStyle
        Dim cs = New CellStyle
        cs.BackColor = defaultFooterColor
        cs.ForeColor = defaultForeColor
        cs.Font = defaultFont
        cs.NumberFormat = defaultNumberFormat
        cs.DateFormat = defaultDateFormat
        cs.TextAlignment = defaultTextAlignment
        cs.DecimalPlaces = defaultDecimal
        GetDefaultFooterStyle = cs
    End Function

    ''' <summary>
    ''' Each part calls its builder afresh, so the column receives three separate CellStyle objects,
    ''' each holding the defaults as they stand at this moment.
    ''' </summary>
    Function GetDefaultColumnStyle() As ColumnStyle
        Dim cls = New ColumnStyle
        cls.HeaderStyle = GetDefaultHeaderStyle()
        cls.BodyStyle = GetDefaultBodyStyle()
        cls.FooterStyle = GetDefaultFooterStyle()
        cls.StyleName = "<Default>"
        GetDefaultColumnStyle = cls
    End Function

End Class
