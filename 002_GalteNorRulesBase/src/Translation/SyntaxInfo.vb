' Describes a span of an input string: the full string, a syntax type and start and end indexes,
' all set once by the constructor and exposed only through read-only ISyntaxInfo properties.
Namespace Translation
Public Class SyntaxInfo
    Implements ISyntaxInfo

    ''' <summary>
    ''' Values are stored as given; nothing checks that the indexes fall inside inputString or that
    ''' startIndex is not past endIndex.
    ''' </summary>
    Public Sub New(ByVal inputString As String, ByVal type As ISyntaxInfo.SyntaxType, ByVal startIndex As Integer, ByVal endIndex As Integer)
        input = inputString
        synType = type
        startPos = startIndex
        endPos = endIndex
    End Sub

    Public ReadOnly Property EndIndex() As Integer Implements ISyntaxInfo.EndIndex
        Get
            Return endPos
        End Get
    End Property
    Public ReadOnly Property InputString() As String Implements ISyntaxInfo.InputString
        Get
            Return input
        End Get
    End Property

    Public ReadOnly Property StartIndex() As Integer Implements ISyntaxInfo.StartIndex
        Get
            Return startPos
        End Get
    End Property

    Public ReadOnly Property Type() As ISyntaxInfo.SyntaxType Implements ISyntaxInfo.Type
        Get
            Return synType
        End Get
    End Property

    Private input As String
    Private synType As ISyntaxInfo.SyntaxType
    Private startPos As Integer
    Private endPos As Integer

End Class
End Namespace
