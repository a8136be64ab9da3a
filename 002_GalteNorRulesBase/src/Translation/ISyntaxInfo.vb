' Describes one classified span of input text: its kind, such as keyword, number or error, and its
' start and end indexes.
Namespace Translation
Public Interface ISyntaxInfo
    Enum SyntaxType
        Keyword
        Identifier
        [String]
        Number
        [Error]
    End Enum

    ReadOnly Property InputString() As String
    ReadOnly Property Type() As SyntaxType
    ReadOnly Property StartIndex() As Integer
    ReadOnly Property EndIndex() As Integer
End Interface
End Namespace
