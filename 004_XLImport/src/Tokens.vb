' Token and TokenArray implement iToken as a single text item and an ordered list of tokens, and a
' TokenArray can match itself, as input, against a pattern array. In a pattern, an item whose text
' starts with ~ is a variable that spans the input items up to the next pattern item, while any
' other item must equal the input item at that point. An optional repeat pattern is appended to
' the pattern as often as needed once the input runs past it. GetCorrespondingItem walks the
' pattern one position at a time, asking FindEndofItem where each position's span of input ends,
' and returns the span for one position; patternMatch tests these spans and getVariable collects
' them. Items compare by text, not by reference.
Imports CommonClasses
Public Class Token : Implements iToken

    Private lText As String = ""
    Private lclEncl As String = ""

    Public Sub New()

    End Sub
    Public Sub New(ByVal TextValue As String)
        lText = TextValue
    End Sub
#Region "iToken"
    Public Property Data() As Object Implements iToken.Data
        Get
            Return lText
        End Get
        Set(ByVal value As Object)
            lText = value
        End Set
    End Property

    Public ReadOnly Property Clone() As iToken Implements iToken.Clone
        Get
            ' Copies only the text; Enclosure is not carried over to the new token.
            Clone = New Token(lText)
        End Get
    End Property

    Public Property Enclosure() As String Implements iToken.Enclosure
        Get
            Return lclEncl
        End Get
        Set(ByVal value As String)
            lclEncl = value
        End Set
    End Property

    Public ReadOnly Property isArray() As Boolean Implements iToken.isArray
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isItem() As Boolean Implements iToken.isItem
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property isNumber() As Boolean
        Get
            ' Empty text counts as not a number; otherwise IsNumeric decides.
            If lText.Equals(String.Empty) Then Return False
            Return IsNumeric(lText)
        End Get
    End Property

    Public ReadOnly Property toNumber() As Double
        Get
            ' Converts the text implicitly. Text that is not numeric throws InvalidCastException,
            ' so check isNumber first.
            Return lText
        End Get
    End Property

    Public ReadOnly Property isVariable() As Boolean Implements iToken.isVariable
        Get
            If lText.Equals(String.Empty) Then Return False
            ' A variable is any token whose text begins with ~, such as ~name. Empty text is never
            ' a variable.
            Return lText.Substring(0, 1).Equals("~")
        End Get
    End Property

    Public ReadOnly Property [patternMatch](ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean Implements iToken.patternMatch
        Get
            Return Me.patternMatch(Pattern)
        End Get
    End Property

    ''' <summary>
    ''' Against a single item, this matches the same text or any variable. Against an array, it
    ''' matches only if every element is a variable, so an empty array matches.
    ''' </summary>
    Public ReadOnly Property [patternMatch](ByVal pattern As iToken) As Boolean
        Get
            If pattern.isItem Then
                Return Me.Equals(pattern) Or (pattern.isVariable)
            Else
                Dim T As TokenArray = DirectCast(pattern, TokenArray)
                For I As Integer = 0 To T.Count - 1
                    If Not T.Item(I).isVariable Then Return False
                Next
                Return True
            End If

        End Get
    End Property

    Public ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal RepeatPattern As iToken, ByVal Variable As Token) As System.Collections.ArrayList Implements iToken.getVariable
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal Variable As Token) As System.Collections.ArrayList Implements iToken.getVariable
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Compares with the first element of an array pattern and accepts at once if that element is a
    ''' variable. An empty array pattern throws from Item(0).
    ''' </summary>
    Public ReadOnly Property PartialMatch(ByVal Pattern As iToken) As Boolean Implements iToken.PartialMatch
        Get
            If Pattern.isArray Then
                Dim p As TokenArray = DirectCast(Pattern, TokenArray)
                If p.Item(0).isVariable Then Return True
                Return Me.Equals(p.Item(0))
            Else
                Return Me.Equals(Pattern)
            End If
        End Get
    End Property

    Public ReadOnly Property PartialMatch(ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean Implements iToken.PartialMatch
        Get
            If Pattern.isArray Then
                Dim p As TokenArray = DirectCast(Pattern, TokenArray)
                If p.Item(0).isVariable Then Return True
                Return Me.Equals(p.Item(0))
            Else
                Return Me.Equals(Pattern)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A single token never contains an array. It contains an item only when their texts are equal.
    ''' </summary>
    Public ReadOnly Property Contains(ByVal Obj As iToken) As Boolean Implements iToken.Contains
        Get
            If Obj.isArray Then Return False
            Return Me.Equals(Obj)
        End Get
    End Property

    Public ReadOnly Property Equals(ByVal T As iToken) As Boolean Implements iToken.Equals
        Get
            ' AndAlso stops an array's Data from being compared. Two items are equal when their
            ' texts are, so a variable equals a token with the same ~ text.
            Return T.isItem AndAlso (lText = T.Data)
        End Get
    End Property

    Public ReadOnly Property toString() As String Implements iToken.toString
        Get
            Return lText
        End Get
    End Property

    Public ReadOnly Property toArray() As TokenArray Implements iToken.toArray
        Get
            ' Wraps this token itself, not a copy, in a new one-element array.
            toArray = New TokenArray
            toArray.Add(Me)
        End Get
    End Property

    Public ReadOnly Property toItem() As Token Implements iToken.toItem
        Get
            Return DirectCast(Clone, Token)
        End Get
    End Property

#End Region

End Class

Public Class TokenArray : Implements iToken

    ''' <summary>
    ''' Elements are iToken objects, and each may itself be an array. Append flattens one level,
    ''' while Add does not.
    ''' </summary>
    Private lArray As New System.Collections.ArrayList
    ''' <summary>
    ''' Holds two characters, the opening and closing marks that toString wraps around the text.
    ''' </summary>
    Private lclEncl As String = ""

#Region "iToken"

    Public Property Data() As Object Implements iToken.Data
        Get
            Return lArray
        End Get
        Set(ByVal value As Object)
            lArray = value
        End Set
    End Property

    Public ReadOnly Property isArray() As Boolean Implements iToken.isArray
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property isItem() As Boolean Implements iToken.isItem
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property isVariable() As Boolean Implements iToken.isVariable
        Get
            Return False
        End Get
    End Property

    Public Property Enclosure() As String Implements iToken.Enclosure
        Get
            Return lclEncl
        End Get
        Set(ByVal value As String)
            lclEncl = value
        End Set
    End Property

    Public ReadOnly Property toString() As String Implements iToken.toString
        Get
            ' Joins the texts of the elements that are not Nothing with single spaces and wraps
            ' the result in the Enclosure marks. Elements a and b with Enclosure () give (a b),
            ' and nested arrays show their own marks. An Enclosure of one character throws in
            ' Substring(1, 1).
            Dim S As String = ""
            For Ptr As Integer = 0 To lArray.Count - 1
                Dim T As iToken = lArray(Ptr)
                If T IsNot Nothing Then S = S & T.toString & " "
            Next
            If Enclosure = "" Then
                Return S.Trim
            Else
                Return Enclosure.Substring(0, 1) & S.Trim & Enclosure.Substring(1, 1)
            End If
        End Get
    End Property

    Public ReadOnly Property Clone() As iToken Implements iToken.Clone
        Get
            ' Makes a deep copy by cloning each element in turn, so changing the copy's tokens
            ' leaves this array untouched.
            Dim T As New TokenArray
            T.Enclosure = Enclosure
            For I As Integer = 0 To lArray.Count - 1
                Dim iT As iToken = lArray(I)
                T.Add(iT.Clone)
            Next
            Return T
        End Get
    End Property

    Public ReadOnly Property Equals(ByVal T As iToken) As Boolean Implements iToken.Equals
        Get
            ' Equal only to another array of the same length whose elements are equal pair by
            ' pair, recursing into nested arrays.
            If T.isArray Then
                Dim o As TokenArray = DirectCast(T, TokenArray)
                If o.Count <> lArray.Count Then Return False
                For Ptr As Integer = 0 To lArray.Count - 1
                    If Not CType(lArray(Ptr), iToken).Equals(o.Item(Ptr)) Then Return False
                Next
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property Contains(ByVal Obj As iToken) As Boolean Implements iToken.Contains
        Get
            ' For an item, this is a linear search by text over the top-level elements, and an
            ' empty array contains nothing. For an array, every one of its elements must be
            ' contained, each tested the same way.
            If Obj.isItem Then
                Dim t As Token = DirectCast(Obj, Token)
                Dim Ptr As Integer = 0
                ' The loop stops on the last index without testing it. The check below then tests
                ' whichever element the loop stopped on, which covers the last one.
                While Ptr < lArray.Count - 1
                    If t.Equals(lArray(Ptr)) Then Exit While
                    Ptr += 1
                End While
                If Ptr <= lArray.Count - 1 Then
                    If t.Equals(lArray(Ptr)) Then Return True
                End If
                Return False
            Else
                Dim ta As TokenArray = DirectCast(Obj, TokenArray)
                For Ptr As Integer = 0 To ta.Count - 1
                    If Not Contains(ta.Item(Ptr)) Then Return False
                Next
                Return True
            End If
        End Get
    End Property


    Public ReadOnly Property toArray() As TokenArray Implements iToken.toArray
        Get
            Return DirectCast(Clone, TokenArray)
        End Get
    End Property

    Public ReadOnly Property toItem() As Token Implements iToken.toItem
        Get
            Return Nothing
        End Get
    End Property

#End Region
    Public Sub Add(ByVal Item As iToken)
        lArray.Add(Item)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return lArray.Count
        End Get
    End Property

    Public Property Item(ByVal Index As Integer) As iToken
        Get
            Return DirectCast(lArray(Index), iToken)
        End Get
        Set(ByVal value As iToken)

        End Set
    End Property

    '======== tech ======================================
    Public Sub Append(ByVal Item As iToken)
        ' An array argument is spliced in element by element, one level deep, so appending [b, c]
        ' to [a] gives [a, b, c]. Anything else, Nothing included, becomes a single element.
        If Item IsNot Nothing AndAlso Item.isArray Then
            Dim ar As TokenArray = Item
            For I As Integer = 0 To ar.Count - 1
                Me.lArray.Add(ar.Item(I))
            Next
        Else
            Me.lArray.Add(Item)
        End If

    End Sub

    ''' <summary>
    ''' True when GetCorrespondingItem finds a span of input for every position of the pattern, and
    ''' an empty pattern gives True. With input [a, x, y, b] and pattern [a, ~v, b], the spans are
    ''' a, [x, y] and b.
    ''' </summary>
    Public ReadOnly Property [patternMatch](ByVal Pattern As iToken) As Boolean
        Get
            If Pattern.isArray Then
                Dim Pt As TokenArray = Pattern.Clone
                For Ptr As Integer = 0 To Pt.Count - 1
                    Dim T As iToken = GetCorrespondingItem(Ptr, Pt)
                    If T Is Nothing Then Return False
                Next
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Walks the input rather than the pattern. Each step takes the span for the next pattern
    ''' position, using the repeat pattern once past the pattern's end, and moves the input position
    ''' past that span, so the match holds when the spans cover the whole input. With pattern [a],
    ''' repeat [",", b] and input [a, ",", b, ",", b], positions 0 to 4 take one item each and the
    ''' result is True. If either argument is not an array, the result is False.
    ''' </summary>
    Public ReadOnly Property [patternMatch](ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean Implements iToken.patternMatch
        Get
            If Pattern.isArray Then
                Dim Pt As TokenArray = Pattern.Clone
                If RepeatPattern.isArray Then
                    Dim ItemPtr As Integer = 0
                    Dim MatchPtr As Integer = 0
                    While MatchPtr <= lArray.Count - 1
                        Dim T As iToken = GetCorrespondingItem(ItemPtr, Pt, RepeatPattern)
                        If T Is Nothing Then Return False
                        If T.isArray Then
                            ItemPtr += 1
                            MatchPtr += T.toArray.Count
                        Else
                            ItemPtr += 1
                            MatchPtr += 1
                        End If
                    End While
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Counts pattern positions up to the input length and extends the copy Pt with the repeat
    ''' pattern as it runs out. For each position equal to VarName, it adds that position's span of
    ''' input, and positions that fail add nothing. Returns Nothing unless both patterns are arrays.
    ''' </summary>
    Public ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal RepeatPattern As iToken, ByVal VarName As Token) As System.Collections.ArrayList Implements iToken.getVariable
        Get
            Dim Ret As New System.Collections.ArrayList
            If Pattern.isArray Then
                Dim Pt As TokenArray = Pattern.Clone
                If RepeatPattern.isArray Then
                    Dim RPt As TokenArray = RepeatPattern.Clone
                    Dim Ptr As Integer
                    For Ptr = 0 To lArray.Count - 1
                        If Ptr > Pt.Count - 1 Then Pt.Append(RepeatPattern)
                        Dim T As iToken = Pt.Item(Ptr)
                        If T.Equals(VarName) Then
                            Dim R As iToken = GetCorrespondingItem(Ptr, Pt, RPt)
                            If R IsNot Nothing Then Ret.Add(R)
                        End If
                    Next
                    Return Ret
                Else
                    Return Nothing
                End If

            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Adds the span of input for every pattern position whose token equals VarName. With input [a,
    ''' x, y, b], pattern [a, ~v, b] and VarName ~v, the list holds one array, [x, y]. A position
    ''' that fails to match adds Nothing to the list.
    ''' </summary>
    Public ReadOnly Property getVariable(ByVal Pattern As iToken, ByVal VarName As Token) As System.Collections.ArrayList Implements iToken.getVariable
        Get
            Dim Ret As New System.Collections.ArrayList
            If Pattern.isArray Then
                Dim P As TokenArray = Pattern
                For Ptr As Integer = 0 To P.Count - 1
                    Dim T As iToken = P.Item(Ptr)
                    If T.Equals(VarName) Then
                        Dim R As iToken = GetCorrespondingItem(Ptr, P)
                        Ret.Add(R)
                    End If
                Next
                Return Ret
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property PartialMatch(ByVal Pattern As iToken) As Boolean Implements iToken.PartialMatch
        Get
            If Pattern.isArray Then
                Dim p As TokenArray = DirectCast(Pattern, TokenArray).Clone
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property PartialMatch(ByVal Pattern As iToken, ByVal RepeatPattern As iToken) As Boolean Implements iToken.PartialMatch
        Get

        End Get
    End Property

    Private Function GetCorrespondingItem(ByVal ItemNumber As Integer, ByVal Pattern As TokenArray, Optional ByVal RepeatPattern As TokenArray = Nothing) As iToken
        ' Reads through the Pattern Array, comparing against the lArray - returns the item stored in the nth position
        ' in the array.
        ' has to be fancy to allow the ability to take matches of different lengths eg: [*] = ["a", "b", "c"] for the pattern, but  ["a","b"] for the array

        Dim ItemCount As Integer = 0
        ' ItemCount is the pattern position, handed to FindEndofItem as PatternPtr. PatternCount
        ' is the input index where that position's span starts, handed as ItemPtr. Each span
        ' starts one past the end of the previous span.
        Dim PatternCount As Integer = 0
        Dim RV As Integer = 0
        Dim FoundIt As Boolean = False
        ' Trace with input [a, x, y, b], pattern [a, ~v, b] and ItemNumber 1: position 0 ends at
        ' 0, so position 1 starts at input 1. The variable then runs to just before b at index 3,
        ' so RV is 2 and the result is [x, y].
        While Not FoundIt
            RV = FindEndofItem(ItemCount, PatternCount, Pattern, RepeatPattern)
            If RV = -1 Or ItemCount = ItemNumber Then
                FoundIt = True
            Else
                ItemCount += 1
                PatternCount = RV + 1
            End If
        End While
        ' A failed position gives Nothing. A span that ends where it started is returned as that
        ' single token. Any other span is returned as a new TokenArray, which is empty when a
        ' variable's span ended before it started.
        Select Case RV
            Case -1
                Return Nothing
            Case PatternCount
                Return lArray.Item(RV)
            Case Else
                Return MakeTokenArray(PatternCount, RV)
        End Select

    End Function

    ''' <summary>
    ''' PatternPtr picks the pattern position, and ItemPtr is the input index where its span starts.
    ''' A variable followed directly by its next pattern item gives ItemPtr - 1, an empty span.
    ''' </summary>
    Private Function FindEndofItem(ByVal PatternPtr As Integer, ByVal ItemPtr As Integer, ByVal Pattern As TokenArray, ByVal RepeatPattern As TokenArray) As Integer

        'returns the pointer to the last Item  - or -1 if their is no match

        Dim PatternItem As iToken
        Dim MatchSearch As Integer


        'Before we move on to the algorithm - a sanity check, if they have gone off the end of the array we are trying to match - then just
        ' return -1 for failure to match.

        If ItemPtr > lArray.Count - 1 Then Return -1    ' can't match if their is nothing left to match

        If PatternPtr < Pattern.Count - 1 Then
            ' this is not the last item in the pattern array
            PatternItem = Pattern.Item(PatternPtr)
            ' If the pattern item is a variable, i must search the lArray to find a match of the next PatternItem in pattern
            If PatternItem.isVariable Then
                Dim NextPatternItem As iToken = Pattern.Item(PatternPtr + 1)
                MatchSearch = ItemPtr
                ' A variable's span runs until the first input item equal to the following pattern
                ' item. If no such item is found, the position fails.
                While MatchSearch <= lArray.Count - 1 AndAlso Not NextPatternItem.Equals(CType(lArray(MatchSearch), iToken))
                    MatchSearch += 1
                End While
                If MatchSearch > lArray.Count - 1 Then Return -1
                Return MatchSearch - 1
            Else
                ' Looking at a defined pattern item
                If PatternItem.Equals(CType(lArray(ItemPtr), iToken)) Then
                    Return ItemPtr
                Else
                    Return -1
                End If
            End If

        ElseIf PatternPtr = Pattern.Count - 1 Then
            ' Last position or in the pattern array

            Dim lastPitem As iToken
            Dim Ptr As Integer
            'its the last item in the pattern array - need to check if the repeat pattern exists
            If RepeatPattern Is Nothing Then
                ' no - so the test is simple and direct

                lastPitem = Pattern.Item(PatternPtr)
                ' Without a repeat pattern, a variable in the last position takes all the
                ' remaining input. A literal in that position must equal the one input item at
                ' ItemPtr.
                If lastPitem.isVariable Then
                    ' need to make a match with everything remaining in the INPUT array until the end of the buffer
                    Return lArray.Count - 1
                Else
                    ' looking for a defined end to the pattern
                    If lastPitem.Equals(CType(lArray(ItemPtr), iToken)) Then
                        Return ItemPtr
                    Else
                        Return -1
                    End If
                End If
            Else
                ' Create  a partial match on the repeat pattern 
                Dim RepeatItem As iToken = RepeatPattern.Item(0)
                ' The last pattern item itself is not compared here. Its span runs up to just
                ' before the first input item that equals the repeat pattern's first item, or to
                ' the end of the input if there is none.
                Ptr = ItemPtr
                While Ptr <= lArray.Count - 1 AndAlso Not RepeatItem.Equals(CType(lArray(Ptr), iToken))
                    Ptr += 1
                End While
                If Ptr > lArray.Count - 1 Then
                    Return lArray.Count - 1
                Else
                    Return Ptr - 1
                End If
                End If
        Else
            ' the Pattern pointer has gone off the end of the pattern array - 
            If RepeatPattern Is Nothing Then Return -1
            ' Expand the Pattern Array
            Dim RepeatItem As iToken
            ' A copy is grown by whole repeat patterns until PatternPtr falls inside it. With
            ' pattern [a], repeat [",", b] and PatternPtr 3, the copy becomes [a, ",", b, ",", b],
            ' and its item 3 is ",".
            Dim PatternCopy As TokenArray = Pattern.Clone
            While PatternCopy.Count <= PatternPtr
                PatternCopy.Append(RepeatPattern)
            End While
            RepeatItem = PatternCopy.Item(PatternPtr)
            If RepeatItem.isVariable Then
                ' A variable in the copy's last position takes the rest of the input. Otherwise it
                ' stops before the next item of the copy, as above.
                If PatternPtr >= PatternCopy.Count - 1 Then
                    Return lArray.Count - 1
                Else
                    Dim NextPitem As iToken = PatternCopy.Item(PatternPtr + 1)
                    Dim Ptr As Integer = ItemPtr
                    While Ptr <= lArray.Count - 1 AndAlso Not NextPitem.Equals(CType(lArray(Ptr), iToken))
                        Ptr += 1
                    End While
                    If Ptr > lArray.Count - 1 Then Return -1
                    Return Ptr - 1
                End If

            Else
                If RepeatItem.Equals(CType(lArray(ItemPtr), iToken)) Then
                    Return ItemPtr
                Else
                    Return -1
                End If
            End If

        End If


    End Function

    ''' <summary>
    ''' Copies input items StartPtr to EndPtr inclusive into a new array. An EndPtr below StartPtr
    ''' gives an empty array.
    ''' </summary>
    Private Function MakeTokenArray(ByVal StartPtr As Integer, ByVal EndPtr As Integer) As TokenArray
        ' used in match pattern - to create a sub Array
        MakeTokenArray = New TokenArray
        For I As Integer = StartPtr To EndPtr
            MakeTokenArray.Add(CType(lArray(I), iToken))
        Next I
    End Function
End Class
