' Declares a provider that returns completion strings for an input string.
Namespace Translation
Public Interface IGrammarCompletionProvider
    Function GetCompletionString(ByVal inputString As String) As String()
End Interface
End Namespace
