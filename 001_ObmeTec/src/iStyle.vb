' Contract for the drawing settings a cell reads: font parts, fill and text brushes, border
' colour, width and pen, text layout, number format, a zoomed font and a copy. SimpleStyle
' implements it.
Option Explicit On
Imports System.Drawing

Public Interface iStyle
    Property Font() As Font
    Property Bold() As Boolean
    Property Italics() As Boolean
    Property Underline() As Boolean
    Property FontSize() As Single
    Property FontFamily() As String
    Property BackColor() As Brush
    Property ForeColor() As Brush
    Property BorderColor() As Color
    Property BorderWidth() As Integer
    ReadOnly Property BorderPen() As Pen
    Property SelectedColor() As Brush
    Property StringFormat() As StringFormat
    ReadOnly Property Clone() As iStyle
    ReadOnly Property ZoomFont(ByVal Zoom As Single) As Font
    Property NumberFormat As String
End Interface
