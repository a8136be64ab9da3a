''' <summary>
''' Declares the shape of a token: a writable Data value, flags for whether it is an array, item or
''' variable, and pattern tests that take an optional repeat pattern. Conversions to the concrete
''' TokenArray and Token types let callers move between the interface and those classes.
''' </summary>
Public Interface iToken
    Property Data As Object
    ReadOnly Property isArray As Boolean
    ReadOnly Property isItem As Boolean
    ReadOnly Property isVariable As Boolean
    Property Enclosure As String

    ''' <summary>
    ''' patternMatch is the default member, so indexing a token with (Pattern, RepeatPattern) reads
    ''' it without naming it.
    ''' </summary>
    Default ReadOnly Property patternMatch(ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean
    ReadOnly Property PartialMatch(ByVal Pattern As iToken) As Boolean
    ''' <summary>
    ''' Like patternMatch and PartialMatch, getVariable comes with and without a RepeatPattern, and
    ''' returns its results as an untyped ArrayList for the given Variable.
    ''' </summary>
    ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal RepeatPattern As iToken, ByVal Variable As Token) As System.Collections.ArrayList
    ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal Variable As Token) As System.Collections.ArrayList
    ReadOnly Property PartialMatch(ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean

    ReadOnly Property Contains(ByVal Obj As iToken) As Boolean

    ReadOnly Property Equals(ByVal T As iToken) As Boolean

    ReadOnly Property toString As String
    ReadOnly Property Clone As iToken

    ReadOnly Property toArray() As TokenArray
    ReadOnly Property toItem() As Token

End Interface
