' Implements a rule function named "sql" that takes two string arguments. ProcessRawParameters
' checks those arguments and wraps them, and SQLReader then uses them both to build a cache key
' and to produce the result array.
Namespace Functions

Public Class SqlFunction
    Implements IRuleFunction

        Public ReadOnly Property Cache() As Boolean Implements IRuleFunction.Cache
        Get
            Return True
        End Get
    End Property

    Public Function Execute(ByVal param As IRuleFunctionParameterInfo, ByVal ParamArray additionalParams() As Object) As Object Implements IRuleFunction.Execute
        Dim sql As New SQLReader(CStr(param(0)), CStr(param(1)))
        Return sql.asParameterArray
    End Function

    ''' <summary>
    ''' Builds its own SQLReader from the same two strings Execute reads, so the key comes from the
    ''' same inputs as the result.
    ''' </summary>
    Public Function GenerateCacheKey(ByVal param As IRuleFunctionParameterInfo) As String Implements IRuleFunction.GenerateCacheKey
        Dim sql As New SQLReader(CStr(param(0)), CStr(param(1)))
        Return sql.CacheKey
    End Function

    Public ReadOnly Property Name() As String Implements IRuleFunction.Name
        Get
            Return "sql"
        End Get
    End Property


    Public Function ProcessRawParameters(ByVal params() As Object) As IRuleFunctionParameterInfo Implements IRuleFunction.ProcessRawParameters
        ' A Nothing element fails the TypeOf test too, so it also yields Nothing; an array with
        ' fewer than two elements throws on indexing instead.
        If Not TypeOf params(0) Is String OrElse Not TypeOf params(1) Is String Then Return Nothing
        Dim stringParams As New List(Of Object)
        stringParams.Add(CStr(params(0)))
        stringParams.Add(CStr(params(1)))
        Return New DefaultRuleFunctionParameterInfo(stringParams.ToArray)
    End Function
End Class
End Namespace
