' Contract for a grid cell: pixel position and size with Right and Bottom, a zoom factor, its row
' and column in the parent GBGrid2, value, tag, style, selection flags, copying, comparison,
' visibility and drawing onto a Graphics.
Option Explicit On
Imports System.Drawing

Public Interface iCell
    Property Parent() As GBGrid2
    Property Left() As Integer
    Property Right() As Integer
    Property Top() As Integer
    Property Bottom() As Integer
    Property Width() As Integer
    Property Height() As Integer
    Property Style() As iStyle
    Property isSelected() As Boolean
    Property SoftSelect() As Boolean
    ReadOnly Property Clone() As iCell
    ReadOnly Property [Equals](ByVal Other As iCell) As Boolean
    Property CellValue As String
    Property Tag As Object
    Property Zoom As Single
    Property Row As Integer
    Property Column As Integer
    ReadOnly Property toRectangle As Rectangle
    Sub Draw(ByVal G As Graphics)
    ReadOnly Property isVisible As Boolean
End Interface
