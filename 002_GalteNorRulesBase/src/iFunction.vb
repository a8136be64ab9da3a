''' <summary>
''' Declares a rule function and its parameter bundle: ProcessRawParameters turns raw arguments into
''' an IRuleFunctionParameterInfo, which Execute and GenerateCacheKey both take, and which exposes
''' its values as an array or by index.
''' </summary>
Public Interface IRuleFunction
    ReadOnly Property Name() As String
    ReadOnly Property Cache() As Boolean
    Function ProcessRawParameters(ByVal params() As Object) As IRuleFunctionParameterInfo
    Function Execute(ByVal param As IRuleFunctionParameterInfo, ByVal ParamArray additionalParams() As Object) As Object
    Function GenerateCacheKey(ByVal param As IRuleFunctionParameterInfo) As String
End Interface


Public Interface IRuleFunctionParameterInfo
    ReadOnly Property Parameters() As Object()
    Default ReadOnly Property Item(ByVal index As Integer) As Object
End Interface
