''' <summary>
''' Shared helpers of the rules base: operator numbers for Expression and the deep comparison of
''' values.
''' </summary>
Public Class AssortedRoutines

    ''' <summary>
    ''' The operator number that every switch in Expression and Rule tests, without regard to case;
    ''' 0 for anything that is written in the call form NAME(a, b).
    ''' </summary>
    Public Shared Function FnStringtoInt(ByVal Op As String) As Int32
        If Op Is Nothing Then Return 0
        Select Case Op.ToLower
            Case "+" : Return 1
            Case "-" : Return 2
            Case "*" : Return 3
            Case "/" : Return 4
            Case "^" : Return 5
            Case "and" : Return 6
            Case ">=" : Return 10
            Case "<" : Return 11
            Case "<=" : Return 12
            Case "<>" : Return 13
            Case ">" : Return 14
            Case "or" : Return 15
            Case "xor" : Return 16
            Case "&" : Return 114
            Case "=" : Return 320
            Case "if" : Return 300
            Case "|", "union" : Return 416
            Case "by", "repeat" : Return 419
            Case "between" : Return 427
            Case "thru" : Return 433
            Case "excel" : Return 453
            Case "sql" : Return 454
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Deep comparison: two Nothings match; ParameterArrays match item by item; numbers match by
    ''' value whatever their numeric type; anything else by Object.Equals.
    ''' </summary>
    Public Shared Function SGMatch2(ByVal A As Object, ByVal B As Object) As Boolean
        If A Is Nothing OrElse B Is Nothing Then Return A Is Nothing AndAlso B Is Nothing
        If TypeOf A Is ParameterArray AndAlso TypeOf B Is ParameterArray Then
            Dim PA As ParameterArray = A, PB As ParameterArray = B
            If PA.Count <> PB.Count Then Return False
            For i As Integer = 0 To PA.Count - 1
                If Not SGMatch2(PA.Item(i), PB.Item(i)) Then Return False
            Next
            Return True
        End If
        If isNumber(A) AndAlso isNumber(B) Then Return CDbl(A) = CDbl(B)
        Return Object.Equals(A, B)
    End Function

    Private Shared Function isNumber(ByVal O As Object) As Boolean
        Dim T As TypeCode = Type.GetTypeCode(O.GetType)
        Return T >= TypeCode.SByte AndAlso T <= TypeCode.Decimal
    End Function

End Class
