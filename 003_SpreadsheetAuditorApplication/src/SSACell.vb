' Adapts an XLCell for display as a SimpleCell. The cell's flags and change state are forwarded
' from the XLCell, with defaults when none is attached. toBitMap picks a background by selection
' and similarity, draws the base image, then overlays alternate-cell and change indicators.
Imports ObmeTec
Imports XLImport
Partial Public Class SSACell
    Inherits SimpleCell

    Private lclXLCell As XLCell = Nothing

    Property XLCell As XLCell
        Set(value As XLCell)
            ' The value's Data is read at once, so the value must not be Nothing; the XLCell is
            ' also kept in Tag.
            lclXLCell = value
            CellValue = lclXLCell.Data
            Tag = lclXLCell
        End Set
        Get
            Return lclXLCell
        End Get
    End Property

    Public ReadOnly Property hasConstant As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.hasConstant
        End Get
    End Property

    Public ReadOnly Property hasError As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.hasError
        End Get
    End Property

    Public ReadOnly Property wasInserted As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.wasInserted
        End Get
    End Property

    Public ReadOnly Property wasDeleted As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.wasDeleted
        End Get
    End Property

    Public ReadOnly Property hasExternalFileReference As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.hasExternalFileRef
        End Get
    End Property


    Public ReadOnly Property hasExternalSheetReference As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.hasExternalSheetRef
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other flags, this one treats a missing XLCell as True, so a cell with no data
    ''' counts as blank.
    ''' </summary>
    Public ReadOnly Property isBlank As Boolean
        Get
            If XLCell Is Nothing OrElse XLCell.isBlank Then Return True
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property toBitMap(ByVal G As Graphics) As Bitmap
        Get
            ' Selection wins over similarity: a cell that is both is drawn SlateBlue, and a cell
            ' that is neither falls back to the parent's default background.
            If isSelected Then
                Style.BackColor = Brushes.SlateBlue
            ElseIf isSimilar Then
                Style.BackColor = Brushes.SkyBlue
            Else
                Style.BackColor = Parent.DfltCellStyle.BackColor
            End If

            Dim B As Bitmap = MyBase.toBitMap(G)
            Dim A As Graphics = Graphics.FromImage(B)

            ' Indicators are drawn only when the bitmap is taller than one pixel. The overlay
            ' rectangle is scaled by Zoom, so a 64-by-20 cell at Zoom 2 gets a 128-by-40 area.
            If B.Height > 1 Then
                Dim R As Rectangle = New Rectangle(0, 0, Width * Zoom, Height * Zoom)
                DrawAlternateCellIndicator(R, A)
                DrawChangeIndicators(R, A)
            End If
            ' Only the drawing surface is released here; the bitmap goes to the caller.
            A.Dispose()
            Return B
        End Get
    End Property

    ''' <summary>
    ''' Like the other settable flags, writes are dropped silently when no XLCell is attached.
    ''' </summary>
    Property isSimilar As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.isSimilar
        End Get
        Set(value As Boolean)
            If XLCell IsNot Nothing Then XLCell.isSimilar = value
        End Set
    End Property

    Property FormulaChanged As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.FormulaChanged
        End Get
        Set(value As Boolean)
            If XLCell IsNot Nothing Then XLCell.FormulaChanged = value
        End Set
    End Property

    Property ConstantChanged As Boolean
        Get
            If XLCell Is Nothing Then Return False
            Return XLCell.ConstantChanged
        End Get
        Set(value As Boolean)
            If XLCell IsNot Nothing Then XLCell.ConstantChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Maps onto the XLCell's OldFormula and reads as an empty string without an XLCell.
    ''' </summary>
    Property OldValue As String
        Get
            If XLCell Is Nothing Then Return ""
            Return XLCell.OldFormula
        End Get
        Set(value As String)
            If XLCell IsNot Nothing Then XLCell.OldFormula = value
        End Set
    End Property
End Class

''' <summary>
''' Adds no members; it only gives the auditor its own SimpleStyle type.
''' </summary>
Public Class SSACellStyle
    Inherits SimpleStyle

End Class
