' Declares translation of expression and assignment text into objects, plus operator rewriting.
Namespace Translation

Public Interface iTranslator
    Function TranslateExpression(ByVal T As String) As Object
    Function TranslateAssignment(ByVal T As String) As Object
    Function ReplaceOperators(ByVal T As String) As String
End Interface

End Namespace
