''' <summary>
''' a class to describe an error raised while evaluating an expression
''' </summary>
Public Class SGError
  Implements ICloneable
  ''' <summary>
  ''' Each member maps to one short code in ShortMessage and one longer text in NewMessage;
  ''' ErrorUnknown falls to the Case Else branch of both, as does any value not listed.
  ''' </summary>
  Public Enum ErrorType
    DivisionbyZero
    InvalidOperation
    'basic calculator error code
    InvalidDate
    InvalidParameter
    WrongParameterCount
    InvalidIndex
    IterationLimit
    'system errors
    SysErrEval
    SysErrKnownFn
    SysErrProcessOp
    SysErrSGIf
    SysErrKnownFnSub
    SysErrSrchExpl
    SysErrBestSoln
    SysErrEvalOther
    SysErrTransOne
    SysErrTransMulti
    SysErrTransFnCall
    SysErrCheckKnownParams
    ErrorUnknown
  End Enum
#Region " Locals "
  ''' <summary>
  ''' Holds the operator and operands that caused the error. It starts as a fresh Expression so the
  ''' operand constructors can add to its Parameters directly, and the Expression constructor
  ''' replaces it outright.
  ''' </summary>
  Private lclExpr As New Expression
  ''' <summary>
  ''' When non-empty, this text takes the place of the expression in ToString.
  ''' </summary>
  Private lclString As String = ""
  Private lclError As ErrorType
#End Region
#Region " Constructor "
  ''' <summary>
  ''' Leaves lclExpr as the empty Expression made by the field initializer, so ToString shows the
  ''' translator text instead.
  ''' </summary>
  Sub New(ByVal ErrorVal As ErrorType, ByVal TranslatorString As String)
    lclError = ErrorVal
    lclString = TranslatorString
  End Sub
  ''' <summary>
  ''' Records the variable as the only parameter, with an empty operator.
  ''' </summary>
  Sub New(ByVal ErrorVal As ErrorType, ByVal Var As Variable)
    lclError = ErrorVal
    lclExpr.Op = ""
    lclExpr.Parameters.Add(Var)
  End Sub
  ''' <summary>
  ''' Keeps the caller's Expression object itself, not a copy, so later changes to E also show in
  ''' this error.
  ''' </summary>
  Sub New(ByVal ErrorVal As ErrorType, ByVal E As Expression)
    lclError = ErrorVal
    lclExpr = E
  End Sub
  ''' <summary>
  ''' The constructors that take one to five operands store Op and add the operands to Parameters in
  ''' argument order, so P1 is always Parameters(0).
  ''' </summary>
  Sub New(ByVal ErrorVal As ErrorType, ByVal Op As String, ByVal P As Object)
    lclError = ErrorVal
    lclExpr.Op = Op
    lclExpr.Parameters.Add(P)
  End Sub
  Sub New(ByVal ErrorVal As ErrorType, ByVal Op As String, ByVal P1 As Object, ByVal P2 As Object)
    lclError = ErrorVal
    lclExpr.Op = Op
    lclExpr.Parameters.Add(P1)
    lclExpr.Parameters.Add(P2)
  End Sub

  Sub New(ByVal ErrorVal As ErrorType, ByVal Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object)
    lclError = ErrorVal
    lclExpr.Op = Op
    lclExpr.Parameters.Add(P1)
    lclExpr.Parameters.Add(P2)
    lclExpr.Parameters.Add(P3)
  End Sub
  Sub New(ByVal ErrorVal As ErrorType, ByVal Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object, ByVal P4 As Object)
    lclError = ErrorVal
    lclExpr.Op = Op
    lclExpr.Parameters.Add(P1)
    lclExpr.Parameters.Add(P2)
    lclExpr.Parameters.Add(P3)
    lclExpr.Parameters.Add(P4)
  End Sub
  Sub New(ByVal ErrorVal As ErrorType, ByVal Op As String, ByVal P1 As Object, ByVal P2 As Object, ByVal P3 As Object, ByVal P4 As Object, ByVal P5 As Object)
    lclError = ErrorVal
    lclExpr.Op = Op
    lclExpr.Parameters.Add(P1)
    lclExpr.Parameters.Add(P2)
    lclExpr.Parameters.Add(P3)
    lclExpr.Parameters.Add(P4)
    lclExpr.Parameters.Add(P5)
  End Sub
#End Region
#Region " Properties "
  ''' <summary>
  ''' Compact code used as the prefix in ToString; for example, DivisionbyZero gives "DivZero".
  ''' </summary>
  ReadOnly Property ShortMessage As String
    Get
      Select Case lclError
        Case ErrorType.DivisionbyZero : Return "DivZero"
        Case ErrorType.InvalidOperation : Return "BadOp"
        Case ErrorType.InvalidDate : Return "InvalidDate"
        Case ErrorType.InvalidParameter : Return "BadParamType"
        Case ErrorType.WrongParameterCount : Return "WrongNumParams"
        Case ErrorType.InvalidIndex : Return "InvalidIndex"
        Case ErrorType.IterationLimit : Return "No Soln Found"
        Case ErrorType.SysErrEval : Return "SysErr Eval"
        Case ErrorType.SysErrKnownFn : Return "SysErr KnownFn"
        Case ErrorType.SysErrProcessOp : Return "SysErr ProcessOps"
        Case ErrorType.SysErrSGIf : Return "SysErr If"
        Case ErrorType.SysErrKnownFnSub : Return "SysErr KnownFnSub"
        Case ErrorType.SysErrSrchExpl : Return "SysErr Explicit"
        Case ErrorType.SysErrBestSoln : Return "SysErr BestSoln"
        Case ErrorType.SysErrEvalOther : Return "SysErr EvalOther"
        Case ErrorType.SysErrTransOne : Return "SysErr TransOne"
        Case ErrorType.SysErrTransMulti : Return "SysErr TransMulti"
        Case ErrorType.SysErrTransFnCall : Return "SysErr TransFn"
        Case ErrorType.SysErrCheckKnownParams : Return "SysErr CheckParams"
        Case Else : Return "SysErr Unknown"
      End Select
    End Get
  End Property
  ''' <summary>
  ''' Longer wording for the same codes; unlike ShortMessage, its fallback reads "Other Error".
  ''' </summary>
  ReadOnly Property NewMessage As String
    Get
      Select Case lclError
        Case ErrorType.DivisionbyZero : Return "Division by Zero"
        Case ErrorType.InvalidOperation : Return "Invalid Operation"
        Case ErrorType.InvalidDate : Return "Invalid Date"
        Case ErrorType.InvalidParameter : Return "Invalid Parameter Type"
        Case ErrorType.WrongParameterCount : Return "Wrong Num Parameters"
        Case ErrorType.InvalidIndex : Return "Invalid Index"
        Case ErrorType.IterationLimit : Return "Iteration Limit prior to finding solution"
        Case ErrorType.SysErrEval : Return "System Error in Eval"
        Case ErrorType.SysErrKnownFn : Return "System Error in Known Fn"
        Case ErrorType.SysErrProcessOp : Return "System Error in ProcessOps"
        Case ErrorType.SysErrSGIf : Return "System Error in IF"
        Case ErrorType.SysErrKnownFnSub : Return "System Error in KnownFn Sub"
        Case ErrorType.SysErrSrchExpl : Return "System Error in Search Explicit"
        Case ErrorType.SysErrBestSoln : Return "System Error in Best Soln"
        Case ErrorType.SysErrEvalOther : Return "System Error in Eval Other"
        Case ErrorType.SysErrTransOne : Return "System Error in Translator-one"
        Case ErrorType.SysErrTransMulti : Return "System Error in Translator-multi"
        Case ErrorType.SysErrTransFnCall : Return "System Error in Translator-fncall"
        Case ErrorType.SysErrCheckKnownParams : Return "System Error in Check Known Params"
        Case Else : Return "Other Error"
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Builds "code:detail". With an empty translator string the detail is the expression text, so a
  ''' DivisionbyZero error built from an expression yields "DivZero:" followed by lclExpr.ToString.
  ''' </summary>
  Public Overrides Function ToString() As String
    If lclString = "" Then
      Return ShortMessage & ":" & lclExpr.ToString
    Else
      Return ShortMessage & ":" & lclString
    End If
  End Function
  ''' <summary>
  ''' The setter stores the value without copying it; ToString needs this to be non-Nothing whenever
  ''' lclString is empty.
  ''' </summary>
  Property Expression As Expression
    Get
      Return lclExpr
    End Get
    Set(ByVal value As Expression)
      lclExpr = value
    End Set
  End Property

  Property TranslatorString As String
    Get
      Return lclString
    End Get
    Set(ByVal value As String)
      lclString = value
    End Set
  End Property

  Property ErrorValue As ErrorType
    Get
      Return lclError
    End Get
    Set(ByVal value As ErrorType)
      lclError = value
    End Set
  End Property

#End Region
  ''' <summary>
  ''' Uses the translator-string constructor and then swaps in lclExpr.Clone, so the copy shares the
  ''' code and text but gets the expression returned by Expression.Clone.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    Dim L As New SGError(lclError, lclString)
    L.lclExpr = lclExpr.Clone
    Return L
  End Function
  ''' <summary>
  ''' Two errors are equal only when the translator text, the expression and the error code all
  ''' match.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing OrElse Not TypeOf obj Is SGError Then
      Return False
    End If
    Dim test As SGError = CType(obj, SGError)
    ' Object.Equals counts two Nothing strings as equal and otherwise compares string contents,
    ' case-sensitively.
    If Not (Object.Equals(Me.lclString, test.lclString)) Then
      Return False
    End If
    ' The expressions go through Object.Equals, so the result here depends on how Expression
    ' defines equality.
    If Not (Object.Equals(Me.lclExpr, test.lclExpr)) Then
      Return False
    End If
    If Me.lclError <> test.lclError Then
      Return False
    End If
    Return True
  End Function
End Class
''' <summary>
''' a class to deal with nulls
''' </summary>
<Serializable()> Public Class SGNull
  Implements ICloneable
  ''' <summary>
  ''' Separates a null produced by the system from an ordinary one; there is no setter, so only the
  ''' constructors and Clone assign it.
  ''' </summary>
  Private SysNull As Boolean = False
  Sub New()
    SysNull = False
  End Sub
  ''' <summary>
  ''' Passing True marks the null as system-made, which SystemNull then reports.
  ''' </summary>
  Sub New(ByVal System As Boolean)
    SysNull = System
  End Sub
  ''' <summary>
  ''' Text and ToString both give "&lt;&gt;" whatever the flag, so both kinds of null print the
  ''' same.
  ''' </summary>
  ReadOnly Property Text As String
    Get
      Return "<>"
    End Get
  End Property
  Public Overrides Function ToString() As String
    Return "<>"
  End Function
  ReadOnly Property SystemNull As Boolean
    Get
      Return SysNull
    End Get
  End Property

  ''' <summary>
  ''' Copies the flag through the private field, which the class can reach on another instance of
  ''' itself.
  ''' </summary>
  Public Function Clone() As Object Implements System.ICloneable.Clone
    Dim N As New SGNull
    N.SysNull = SysNull
    Return N
  End Function
  ''' <summary>
  ''' Any two SGNull objects with the same flag are equal; for example, New SGNull() equals New
  ''' SGNull(False) but not New SGNull(True).
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing OrElse Not TypeOf obj Is SGNull Then
      Return False
    End If
    Dim test As SGNull = CType(obj, SGNull)
    If Not (test.SysNull = Me.SysNull) Then
      Return False
    End If
    Return True
  End Function
End Class
