Imports System.Text
Imports GalteNor.RulesBase.Functions

''' <summary>
''' Inherited from ArrayList.
''' Adds properties that facilitate identifying the type of data within the array,
''' checking array dimensions, and making a copy of the array.
''' </summary>
<Serializable()> _
Public Class ParameterArray
  Inherits ArrayList

  Public Enum SubTypeValue
    sDouble
    sInteger
    Numeric
    sString
    sDate
    sBoolean
    Expression
    Variable
    Array
    SGError
    SGNull
    NumUnit
    Mixed
  End Enum

#Region "Array handling"

  ''' <summary>
  ''' Return a String Representation of the ParameterArray.
  ''' Useful for Reports and debugging.
  ''' </summary>
  Public Overrides Function ToString() As String
    Try
      Dim sb As New StringBuilder
      Dim io As Object

      For i As Integer = 0 To Me.Count - 1
        io = Me.Item(i)
        ' Without this substitution, ToString on Nothing would throw and the whole result would
        ' become "Unknown Error".
        If io Is Nothing Then
          io = New SGNull
        End If
        sb.Append(io.ToString)
        If i < Me.Count - 1 Then
          sb.Append(" • ")
        End If
      Next

      Select Case sb.ToString.Length
        Case 0
          Return "{}"
        Case 1
          Return "{" & sb.ToString & "}"
        Case Else
          Return "{" & sb.ToString & "}"
      End Select
    Catch ex As Exception
      ' Failures are returned as text, so a report or debug print never throws from here.
      If TypeOf ex Is OutOfMemoryException Then
        Return "Out of Memory Error"
      Else
        Return "Unknown Error"
      End If
    End Try
  End Function

  ''' <summary>
  ''' Check the sub-type of all objects in the array.
  ''' If all are the same - return the SubType (e.g. String array).
  ''' If mixed, return Mixed
  ''' If mixed, but one is double and another integer, return Numeric.
  ''' </summary>
  Public ReadOnly Property SubType() As SubTypeValue
    Get
      ' An empty array reports Mixed, not a specific type.
      If Me.Count = 0 Then Return SubTypeValue.Mixed
      Dim t As SubTypeValue
      Dim n As Boolean
      Dim i As Integer
      t = RtnSubType(Me.Item(0))
      ' Only a numeric first item allows differing numeric items to widen to Numeric.
      n = t = SubTypeValue.sDouble Or t = SubTypeValue.Numeric Or t = SubTypeValue.sInteger
      If Me.Count = 1 Then Return t
      For i = 1 To Me.Count - 1
        Dim t2 As SubTypeValue
        t2 = RtnSubType(Me.Item(i))
        ' Example: {1, 2.5} gives Numeric, while {"a", 1} gives Mixed as soon as the second item
        ' is read.
        If t2 <> t Then
          If n Then
            If t2 = SubTypeValue.sDouble Or
               t2 = SubTypeValue.sInteger Or
               t2 = SubTypeValue.Numeric Then
              t = SubTypeValue.Numeric
            Else
              Return SubTypeValue.Mixed
            End If
          Else
            Return SubTypeValue.Mixed
          End If
        End If
      Next
      Return t
    End Get
  End Property

  ''' <summary>
  ''' Short, Integer and Long all count as sInteger. Single, Decimal and Nothing fall through to
  ''' Mixed. A NumUnit is classed by its Amount.
  ''' </summary>
  Private Function RtnSubType(ByVal It As Object) As SubTypeValue
    If (TypeOf It Is Double) Then Return SubTypeValue.sDouble
    If (TypeOf It Is Short Or _
        TypeOf It Is Integer Or _
        TypeOf It Is Long) Then Return SubTypeValue.sInteger
    If (TypeOf It Is String) Then Return SubTypeValue.sString
    If (TypeOf It Is Boolean) Then Return SubTypeValue.sBoolean
    If (TypeOf It Is Date) Then Return SubTypeValue.sDate
    If (TypeOf It Is Variable) Then Return SubTypeValue.Variable
    If (TypeOf It Is Expression) Then Return SubTypeValue.Expression
    If (TypeOf It Is NumUnit) Then Return RtnSubType(CType(It, NumUnit).Amount)
    If (TypeOf It Is ParameterArray) Then Return SubTypeValue.Array
    If (TypeOf It Is SGError) Then Return SubTypeValue.SGError
    If (TypeOf It Is SGNull) Then Return SubTypeValue.SGNull
    Return SubTypeValue.Mixed
  End Function

  ''' <summary>
  ''' Perform a DEEP copy of the ParameterArray.
  ''' </summary>
  Public Overrides Function Clone() As Object
    ' How deep the copy goes depends on each item's own Clone. Items that are not value types,
    ' strings or ICloneable become Nothing, so the count and positions still match.
    Dim t As New ParameterArray
    For i As Integer = 0 To Me.Count - 1
      If Me.Item(i) Is Nothing Then
        t.Add(Nothing)
      ElseIf Me.Item(i).GetType().IsValueType Or TypeOf Me.Item(i) Is String Then
        t.Add(Me.Item(i))
      ElseIf TypeOf Me.Item(i) Is ICloneable Then
        Dim obj As ICloneable
        obj = Me.Item(i)
        t.Add(obj.Clone)
      Else
        t.Add(Nothing)
      End If
    Next i
    Return t
  End Function


  ''' <summary>
  ''' Test ParameterArray for equality with another ParameterArray.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    If obj Is Nothing Then Return False
    If Not TypeOf obj Is ParameterArray Then Return False
    Dim other As ParameterArray = CType(obj, ParameterArray)
    If Me.Count <> other.Count Then Return False
    For i As Integer = 0 To Me.Count - 1
      ' Items are compared in order, and nested ParameterArrays are compared through this
      ' override.
      If Not Object.Equals(Me.Item(i), other.Item(i)) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Example: {{1,2,3},{4,5,6}} gives "{2 • 3}", a flat {1,2,3} gives "{3}", and a ragged
  ''' {{1,2},{3}} gives "{2 • 0}". An inner length of 1 is dropped, so {{1},{2}} gives "{2}".
  ''' </summary>
  Public ReadOnly Property Dimension() As String
    Get
      Dim d As Object = lclDim(Me)
      If TypeOf (d) Is ParameterArray Then Return d.ToString
      Return "{" & d.ToString & "}"
    End Get
  End Property

  ''' <summary>
  ''' Returns an Integer for one dimension, a ParameterArray for several, or SGError when anything
  ''' throws. An empty array always throws on Item(0), so its result is SGError.
  ''' </summary>
  Private Function lclDim(ByVal A As ParameterArray) As Object
    Try
      If TypeOf A.Item(0) Is ParameterArray Then
        Dim P As New ParameterArray
        Dim D As ParameterArray = A.Item(0)
        Dim DimFirst As Object = lclDim(D)
        P.Add(A.Count)
        For i As Integer = 1 To A.Count - 1
          Dim DimCurrent As Object = lclDim(A.Item(i))
          '(Do a deep compare ... not the silly "=" test which even fails with different objects).
          If Not AssortedRoutines.SGMatch2(DimFirst, DimCurrent) Then
            ' A zero marks sub-arrays of unequal shape, and the deeper dimensions are not added.
            P.Add(0)
            Return P
          End If
        Next
        If TypeOf DimFirst Is Integer AndAlso DimFirst > 1 Then
          P.Add(DimFirst)
        ElseIf TypeOf DimFirst Is ParameterArray Then
          For j As Integer = 0 To DimFirst.count - 1
            P.Add(DimFirst.item(j))
          Next
        End If
        Select Case P.Count
          Case 0 : Return Nothing
          Case 1 : Return P.Item(0)
          Case Else : Return P
        End Select
      End If
    Catch
      Return New SGError(SGError.ErrorType.SysErrKnownFnSub, "Parray Dim", A)
    End Try
    Return A.Count
  End Function

#End Region

End Class
