' Declares a provider that splits plain text into syntax information spans.
Namespace Translation
Public Interface ISyntaxInfoProvider
    Function GetSyntaxInformation(ByVal plainText As String) As ISyntaxInfo()
End Interface
End Namespace
