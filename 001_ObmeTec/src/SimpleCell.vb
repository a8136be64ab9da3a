' Represents one grid cell as a rectangle of pixels with a text value, a style and selection
' flags, and paints itself onto a Graphics. Draw asks toBitMap for a bitmap sized by Width, Height
' and Zoom. That bitmap is filled and bordered from the style, with the value drawn in the style's
' zoomed font, then copied to Left, Top and disposed. Numeric values pass through FormattedText
' with the style's NumberFormat first. Right and Bottom are derived from Left, Top, Width and
' Height, and isVisible defers to the parent grid, so Parent must be set before it is read.
Option Explicit On

Imports System.Drawing
Partial Public Class SimpleCell
    Implements iCell

#Region "Members"
    Dim lclValue As String = ""
    Dim lclTag As Object = Nothing
    ''' <summary>
    ''' Each new cell gets its own SimpleStyle; assigning Style stores the given reference, so cells
    ''' handed the same object share any later change to it.
    ''' </summary>
    Dim lclStyle As iStyle = New SimpleStyle
    Dim lclParent As GBGrid2 = Nothing
    Dim lclToolTip As String = ""
    Dim lclRow As Integer = 0
    Dim lclCol As Integer = 0
    Dim lclLeft As Integer = 0
    Dim lclTop As Integer = 0
    Dim lclWidth As Integer = 100
    Dim lclHeight As Integer = 20
    ''' <summary>
    ''' Zoom scales only the drawn size and the font; Left and Top are always used unscaled.
    ''' </summary>
    Dim lclZoom As Single = 1
    Dim lclSoftSelect As Boolean = False
    Dim lclisSelected As Boolean = False
#End Region

#Region "Properties"

    Public Property Parent As GBGrid2 Implements iCell.Parent
        Get
            Return lclParent
        End Get
        Set(ByVal value As GBGrid2)
            lclParent = value
        End Set
    End Property
    Public Property CellValue As String Implements iCell.CellValue
        Get
            Return lclValue
        End Get
        Set(ByVal value As String)
            lclValue = value
        End Set
    End Property
    Public Property Tag As Object Implements iCell.Tag
        Get
            Return lclTag
        End Get
        Set(ByVal value As Object)
            lclTag = value
        End Set
    End Property
    Public Property Style As iStyle Implements iCell.Style
        Get
            Return lclStyle
        End Get
        Set(ByVal value As iStyle)
            lclStyle = value
        End Set
    End Property
    Public Property ToolTipText As String
        Get
            ' An empty tooltip falls back to CellValue, so setting "" makes the tooltip follow the
            ' value again.
            If lclToolTip = "" Then
                Return CellValue
            Else
                Return lclToolTip
            End If
        End Get
        Set(ByVal value As String)
            lclToolTip = value
        End Set
    End Property
    Public Property Row As Integer Implements iCell.Row
        Get
            Return lclRow
        End Get
        Set(ByVal value As Integer)
            lclRow = value
        End Set
    End Property
    Public Property Column As Integer Implements iCell.Column
        Get
            Return lclCol
        End Get
        Set(ByVal value As Integer)
            lclCol = value
        End Set
    End Property
    Public Property Bottom As Integer Implements iCell.Bottom
        Get
            Return lclTop + lclHeight
        End Get
        Set(ByVal value As Integer)
            ' Setting Bottom moves the cell and keeps Height: with Height 20, Bottom = 100 sets
            ' Top to 80, so change Height first when both change.
            lclTop = value - lclHeight
        End Set
    End Property
    Public Property Height As Integer Implements iCell.Height
        Get
            Return lclHeight
        End Get
        Set(ByVal value As Integer)
            lclHeight = value
        End Set
    End Property
    Public Property Left As Integer Implements iCell.Left
        Get
            Return lclLeft
        End Get
        Set(ByVal value As Integer)
            lclLeft = value
        End Set
    End Property
    Public Property Right As Integer Implements iCell.Right
        Get
            Return lclLeft + lclWidth
        End Get
        Set(ByVal value As Integer)
            ' Setting Right moves the cell and keeps Width: with Width 100, Right = 250 sets Left
            ' to 150.
            lclLeft = value - lclWidth
        End Set
    End Property
    Public Property Top As Integer Implements iCell.Top
        Get
            Return lclTop
        End Get
        Set(ByVal value As Integer)
            lclTop = value
        End Set
    End Property
    Public Property Width As Integer Implements iCell.Width
        Get
            Return lclWidth
        End Get
        Set(ByVal value As Integer)
            lclWidth = value
        End Set
    End Property
    Public Property Zoom As Single Implements iCell.Zoom
        Get
            Return lclZoom
        End Get
        Set(ByVal value As Single)
            lclZoom = value
        End Set
    End Property
    Public ReadOnly Property toRectangle As System.Drawing.Rectangle Implements iCell.toRectangle
        Get
            ' Position is unscaled but size is scaled and rounded by CInt: Width 100, Height 20
            ' and Zoom 1.5 give a 150 by 30 rectangle at Left, Top.
            Return New System.Drawing.Rectangle(Left, Top, CInt(Width * Zoom), CInt(Height * Zoom))
        End Get
    End Property
    Public Overridable ReadOnly Property Clone() As iCell Implements iCell.Clone
        Get
            ' The copy takes position, size and both selection flags; value, tag, style, parent,
            ' row, column, zoom and tooltip are those of a new cell.
            Dim OTmp As New SimpleCell
            With OTmp
                .Left = Left
                .Top = Top
                .Width = Width
                .Height = Height
                .SoftSelect = SoftSelect
                .isSelected = isSelected
            End With
            Return OTmp
        End Get
    End Property
    Public Property SoftSelect() As Boolean Implements iCell.SoftSelect
        Get
            Return lclSoftSelect
        End Get
        Set(ByVal value As Boolean)
            lclSoftSelect = value
        End Set
    End Property
    Public Property isSelected() As Boolean Implements iCell.isSelected
        Get
            Return lclisSelected
        End Get
        Set(ByVal value As Boolean)
            lclisSelected = value
        End Set
    End Property
    Public Overridable ReadOnly Property [Equals](ByVal Other As iCell) As Boolean Implements iCell.Equals
        Get
            ' The same place in the same grid with the same text.
            Return Other IsNot Nothing AndAlso Parent Is Other.Parent AndAlso Row = Other.Row AndAlso _
                   Column = Other.Column AndAlso CellValue = Other.CellValue
        End Get
    End Property
    Public ReadOnly Property isVisible As Boolean Implements iCell.isVisible
        Get
            ' Reading this with Parent still Nothing throws a NullReferenceException.
            Return Parent.isVisibleCell(Row, Column)
        End Get
    End Property
#End Region


#Region "Methods"
    Public Overridable ReadOnly Property toBitMap(ByVal G As Graphics) As Bitmap
        Get
            ' Bitmap rejects a zero width or height. Cells scaled to one pixel high or less take
            ' the strip branch below; a width below one pixel is raised to 1.
            If (Me.Height * Me.Zoom) > 1.0# Then
                Dim BM As New Bitmap(Math.Max(CInt(Me.Width * Me.Zoom), 1), CInt(Me.Height * Me.Zoom), G)
                Dim G1 As Graphics = Graphics.FromImage(BM)
                Dim BR As New Rectangle(0, 0, CInt(Me.Width * Me.Zoom), CInt(Me.Height * Me.Zoom))
                ' Fill precedence: a hard selection wins over a soft one, which wins over the
                ' style's back colour.
                If Me.isSelected = True Then
                    G1.FillRectangle(Me.Style.SelectedColor, BR)
                ElseIf Me.SoftSelect = True Then
                    G1.FillRectangle(Brushes.LightBlue, BR)
                Else
                    G1.FillRectangle(Me.Style.BackColor, BR)
                End If
                If Me.Style.BorderWidth > 0 Then
                    ' BorderPen builds a new pen on each read, so it is disposed here; its inset
                    ' alignment keeps the stroke inside BR.
                    Using P As Pen = Me.Style.BorderPen
                        G1.DrawRectangle(P, BR)
                    End Using
                End If
                ' ZoomFont returns a new font scaled by Zoom, owned and disposed here.
                Using F As Font = Me.Style.ZoomFont(Me.Zoom)
                    G1.DrawString(Me.FormattedText(Me.lclValue), F, Me.Style.ForeColor, BR, Me.Style.StringFormat)
                End Using
                G1.Dispose()
                ' The caller owns the returned bitmap and must dispose it, as Draw does.
                Return BM
            Else
                ' Strip branch draws fill and border only, no text. With Height 20 and Zoom 0.05,
                ' 20 × 0.05 = 1.0, which is not above 1, so a Width of 100 gives a 5 by 1 bitmap;
                ' widths below one pixel give 1 by 1.
                Dim BM As Bitmap = Nothing
                If (Me.Width * Me.Zoom) < 1 Then
                    BM = New Bitmap(1, 1, G)
                Else
                    BM = New Bitmap(CInt(Me.Width * Me.Zoom), 1, G)
                End If

                Dim G1 As Graphics = Graphics.FromImage(BM)

                Dim BR As New Rectangle(0, 0, BM.Width, BM.Height)
                If Me.isSelected = True Then
                    G1.FillRectangle(Me.Style.SelectedColor, BR)
                ElseIf Me.SoftSelect = True Then
                    G1.FillRectangle(Brushes.LightBlue, BR)
                Else
                    G1.FillRectangle(Me.Style.BackColor, BR)
                End If
                If Me.Style.BorderWidth > 0 Then
                    Using P As Pen = Me.Style.BorderPen
                        G1.DrawRectangle(P, BR)
                    End Using
                End If
                G1.Dispose()
                Return BM
            End If
        End Get
    End Property


    Public Overridable Sub Draw(ByVal G As Graphics) Implements iCell.Draw
        ' A new bitmap is built on every Draw, placed at the unscaled Left and Top, and released
        ' straight after.
        Dim BM As Bitmap = Me.toBitMap(G)
        G.DrawImage(BM, Left, Top)
        BM.Dispose()
    End Sub
#End Region

#Region "Inherited Methods"
    Private Function FormattedText(ByVal V As String) As String
        ' Numeric strings are reformatted with the style's NumberFormat: "1234.5" with "#,##0.00"
        ' becomes "1,234.50" under an English culture, since IsNumeric, CDbl and Format follow the
        ' current culture. Any other text is returned unchanged.
        If IsNumeric(V) Then
            Return Format(CDbl(V), lclStyle.NumberFormat)
        End If
        Return V
    End Function
#End Region

End Class
