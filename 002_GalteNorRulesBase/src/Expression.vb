''' <summary>
''' Represents one node of an expression tree: an operator string plus a ParameterArray whose items
''' may be nested Expressions or plain values. Setting Op also stores a numeric code from
''' AssortedRoutines.FnStringtoInt, and ToString, Equals and the accessor properties all branch on
''' that number rather than on the text. ToString prints the tree back as text, and the properties
''' in the special-ops region pull out operands of the 300 and 320 forms without callers indexing
''' Parameters. Clone copies a node, and Equals compares nodes by operator number and parameter
''' list.
''' </summary>
<Serializable()>
Public Class Expression
    ' This contains the literals and operators of our operations
    ' For example, the operation "A+B-C" will be represented as an Expression with operator -, and the arguments "A+B" and C.
    Implements ICloneable
    Dim lclOp As String
    ''' <summary>
    ''' Stays 0 until Op is set, so a node built with the parameterless constructor is formatted by
    ''' the Case Else branch of ToString.
    ''' </summary>
    Dim lclOpNo As Int32 = 0
    Dim ParamList As New ParameterArray
    Public Property Op() As String
        Get
            Return lclOp
        End Get
        Set(ByVal value As String)
            lclOp = value
            ' Recomputed on every assignment so the number never disagrees with the text; ToString
            ' prints lclOp but chooses its layout from lclOpNo.
            lclOpNo = AssortedRoutines.FnStringtoInt(value)
        End Set
    End Property
    Public ReadOnly Property OpNo() As Int32
        Get
            Return lclOpNo
        End Get
    End Property
 
    Public Property Parameters() As ParameterArray
        Get
            Return ParamList
        End Get
        Set(ByVal value As ParameterArray)
            ParamList = value
        End Set
    End Property

    ''' <summary>
    ''' The layout is chosen by lclOpNo. For the infix codes, op X with parameters A, B, C gives "(A
    ''' X B X C)". With one parameter it gives "X(A)", and unlisted codes get the same call form.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim wk As String = ""
        Try
            Select Case lclOpNo
                Case 1 To 6, 10 To 12, 320, 114, 13 To 17
                    Select Case ParamList.Count
                        Case 0
                            wk = lclOp + "()"
                        Case 1
                            ' Drops the first and last character of the list's own text so the
                            ' items are wrapped in this op's parentheses instead.
                            wk = ParamList.ToString
                            Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                        Case 2
                            wk = "(" + ParamList(0).ToString + " " + lclOp + " " + ParamList(1).ToString + ")"
                        Case Else
                            wk = "(" + ParamList(0).ToString + " " + Op + " "
                            For i As Integer = 1 To ParamList.Count - 2
                                wk += ParamList(i).ToString + " " + Op + " "
                            Next
                            wk += ParamList(ParamList.Count - 1).ToString + ")"
                    End Select
                    Return wk
                ' Same layout as the infix group, but the literal "|" is printed between items
                ' instead of the op text.
                Case 416
                    Select Case ParamList.Count
                        Case 0
                            wk = lclOp + "()"
                        Case 1
                            wk = ParamList.ToString
                            Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                        Case 2
                            wk = "(" + ParamList(0).ToString + " | " + ParamList(1).ToString + ")"
                        Case Else
                            wk = "(" + ParamList(0).ToString + " | "
                            For i As Integer = 1 To ParamList.Count - 2
                                wk += ParamList(i).ToString + " | "
                            Next
                            wk += ParamList(ParamList.Count - 1).ToString + ")"
                    End Select
                    Return wk
                ' With fewer than two parameters this falls back to the call form. Exactly three
                ' gives "(if C then T else F)"; any other count of two or more prints only "(if C
                ' then T)".
                Case 300
                    If ParamList.Count < 2 Then
                        wk = ParamList.ToString
                        Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                    End If
                    Dim ret As String = "(if " + ParamList(0).ToString + " then " + ParamList(1).ToString
                    If ParamList.Count = 3 Then
                        ret += " else " + ParamList(2).ToString + ")"
                    Else
                        ret += ")"
                    End If
                    Return ret
                ' Only an exact count of three gets the "between ... and ..." form; every other
                ' count uses the call form.
                Case 427
                    If Not ParamList.Count = 3 Then
                        wk = ParamList.ToString
                        Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                    End If
                    Return "(" + ParamList(0).ToString + " between " + ParamList(1).ToString + " and " + ParamList(2).ToString + ")"
                ' With two parameters P and Q this prints "(P thru Q)"; other counts use the call
                ' form.
                Case 433
                    If ParamList.Count = 2 Then
                        Return "(" + ParamList(0).ToString + " thru " + ParamList(1).ToString + ")"
                    End If
                    wk = ParamList.ToString
                    Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                ' Needs at least two parameters; with fewer, the index error is caught below and
                ' the call form is returned instead.
                Case 419
                    Return "(" + ParamList(0).ToString + " by " + ParamList(1).ToString + ")"
                Case Else
                    wk = ParamList.ToString
                    ' The length check keeps Substring from running on list text too short to have
                    ' both end characters stripped.
                    If wk.Length > 2 Then
                        Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
                    Else ' no paramters, so just return the op + ()
                        Return lclOp + "()"
                    End If
            End Select
        Catch ex As Exception
            ' Any exception raised while formatting lands here, and the node is rebuilt in the
            ' plain call form "op(items)".
            wk = ParamList.ToString
            Return lclOp + "(" + wk.Substring(1, wk.Length - 2) + ")"
        End Try

    End Function

#Region " Special ops which need to be easy to extract. "

    ''' <summary>
    ''' For 320 this returns the first parameter. For 300 it recurses into the then-branch
    ''' (ParamList(1)), so an if whose then-part is a 320 node exposes that node's left side. Errors
    ''' such as a missing index are swallowed and give Nothing.
    ''' </summary>
    Public ReadOnly Property ExplicitLeft As Object '.Op = 320 -- Unless GetEntityNode is overloaded, this will be ignored.
        Get
            Try
                Select Case lclOpNo
                    Case 320
                        If ParamList.Count > 0 Then
                            Return ParamList(0)
                        End If
                        Return Nothing
                    Case 300
                        If TypeOf (ParamList(1)) Is Expression Then
                            Return CType(ParamList(1), Expression).ExplicitLeft
                        End If
                        Return Nothing
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Mirrors ExplicitLeft but takes the second parameter, and for 300 it also recurses into the
    ''' then-branch. A 320 node with fewer than two parameters gives Nothing.
    ''' </summary>
    Public ReadOnly Property ExplicitRight As Object '.Op = 320
        Get
            Try
                Select Case lclOpNo
                    Case 320
                        If ParamList.Count >= 2 Then
                            Return ParamList(1)
                        End If
                        Return Nothing
                    Case 300
                        If TypeOf (ParamList(1)) Is Expression Then
                            Return CType(ParamList(1), Expression).ExplicitRight
                        End If
                        Return Nothing
                    Case Else
                        Return Nothing
                End Select
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for any other op number, or if the list is empty.
    ''' </summary>
    Public ReadOnly Property Condition As Object '.Op=300 (if) and ParamList.Count BETWEEN 1 to 3, so the first has to be the condition
        Get
            Try
                If lclOpNo = 300 AndAlso ParamList.Count >= 1 Then
                    Return ParamList(0) 'note: ParamList(0) could be an Expression or actual object
                End If
                Return Nothing
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TrueParameter As Object '.Op=300 (if) and 2-3 parameters, so the 2nd one is IFTrue
        Get
            Try
                If lclOpNo = 300 AndAlso ParamList.Count >= 2 Then
                    Return ParamList(1) 'note: ParamList(1) could be an Expression or actual object
                End If
                Return Nothing
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property FalseParameter As Object '.Op=300 (if) and 3 parameters, so the 3rd one is IFFalse
        Get
            Try
                ' Requires exactly three parameters, so an if with four or more gives Nothing here
                ' even though ParamList(2) exists.
                If lclOpNo = 300 AndAlso ParamList.Count = 3 Then
                    Return ParamList(2) 'note: ParamList(2) could be an Expression or actual object
                End If
                Return Nothing
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property
#End Region

#Region " Override Sub New Expr "
    ''' <summary>
    ''' Leaves lclOp as Nothing and lclOpNo as 0; Clone relies on this and then fills the fields
    ''' directly.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal _Op As String)
        ' Assigning through the property rather than the field, as every constructor here does,
        ' keeps lclOpNo computed.
        Me.Op = _Op 'meaning lclOp = _Op
    End Sub

    Public Sub New(ByVal _Op As String, ByVal P1 As Object)
        Me.Op = _Op 'meaning lclOp = _Op
        ' Parameters are stored in argument order, which the positional accessors and ToString
        ' depend on: index 0 is the left side or the condition.
        Me.ParamList.Add(P1)
    End Sub

    Public Sub New(ByVal _Op As String, ByVal P1 As Object, ByVal P2 As Object)
        Me.Op = _Op 'meaning lclOp = _Op
        Me.ParamList.Add(P1)
        Me.ParamList.Add(P2)
    End Sub

    Public Sub New(ByVal _Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object)
        Me.Op = _Op 'meaning lclOp = _Op
        Me.ParamList.Add(P1)
        Me.ParamList.Add(P2)
        Me.ParamList.Add(P3)
    End Sub

     Public Sub New(ByVal _Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object, ByVal P4 As Object)
        Me.Op = _Op 'meaning lclOp = _Op
        Me.ParamList.Add(P1)
        Me.ParamList.Add(P2)
        Me.ParamList.Add(P3)
        Me.ParamList.Add(P4)
     End Sub

     Public Sub New(ByVal _Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object, ByVal P4 As Object, ByVal P5 As Object)
        Me.Op = _Op 'meaning lclOp = _Op
        Me.ParamList.Add(P1)
        Me.ParamList.Add(P2)
        Me.ParamList.Add(P3)
        Me.ParamList.Add(P4)
        Me.ParamList.Add(P5)
     End Sub
#End Region

    ''' <summary>
    ''' The fields are copied directly, so FnStringtoInt is not called again. The parameter list is
    ''' duplicated by ParameterArray.Clone, so how deep the copy goes depends on that method.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim R As New Expression
        R.lclOp = Me.lclOp
        R.lclOpNo = Me.lclOpNo
        R.ParamList = DirectCast(Me.ParamList.Clone, ParameterArray)
        Return R
    End Function

    ' See http://msdn.microsoft.com/en-us/library/336aedhh(VS.80).aspx
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Only the operator number and parameter list are compared, not the lclOp text. Two op
        ' strings that map to the same number compare equal, and list equality is whatever
        ' ParameterArray's Equals decides.
        If obj Is Nothing Then
            Return False
        End If
        ' If parameter cannot be cast to Expression return false.
        Dim p As Expression = TryCast(obj, Expression)
        If p Is Nothing Then
            Return False
        End If
        ' Return true if the fields match:
        If p.lclOpNo <> Me.lclOpNo Then
            Return False
        End If
        If Not Object.Equals(p.ParamList, Me.ParamList) Then 'This handles Nothing cases
            Return False
        End If
        Return True
    End Function

End Class
