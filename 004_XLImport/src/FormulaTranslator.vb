' Parses spreadsheet formula text into an object tree. Expression nodes hold an operator or
' function name and a ParameterArray of operands; ParameterArray also holds bracket groups;
' XLCellRef holds cells, ranges and sheet-qualified references; Double and Boolean hold literals;
' strings hold quoted text and error values. toTokens first splits the text into nested Token and
' TokenArray groups at brackets, quotes, operators, commas and whitespace. ConvertObject then
' walks that structure recursively: it tries operator patterns in a fixed order, then function
' calls and references, and hands leaves to ConvertItem and ConvertCellAddress. ResultsStack and
' hadErrors are instance state reset at the start of each TranslateExpression call, so their
' contents last only until the next call.
Imports CommonClasses
Imports GalteNor.RulesBase
Imports Microsoft.Office.Interop.Excel
Imports System.IO.Path
Imports System.IO
Imports System.IO.Compression

Public Class FormulaTranslator
    ''' <summary>
    ''' Opening characters of bracket groups. toTokens finds the close by counting depth over all
    ''' three kinds together, not by pairing each opener with its own closer.
    ''' </summary>
    Private Const lclEnclosures As String = "({["
    ''' <summary>
    ''' Each of these characters becomes a token of its own. Two-character operators therefore
    ''' arrive as two tokens, so "&lt;=" becomes "&lt;" and "=". ":" and "!" split ranges and sheet
    ''' references into the three parts that CellRng and ExtRef expect. "." is absent, so "3.5" and
    ''' "Book.xlsx" stay whole.
    ''' </summary>
    Private Const lclDivider As String = "+=*/^|-<>:!&"
    ''' <summary>
    ''' Whitespace only ends the pending token and is never kept, so spacing inside formulas and
    ''' inside the patterns below makes no difference to the tokens.
    ''' </summary>
    Private Const lclWhitespace As String = " " & vbCr & vbLf
    ''' <summary>
    ''' Single or double quote. The text up to the same quote character becomes one token whose
    ''' Enclosure is that character twice; ConvertItem checks for the doubled double quote to keep
    ''' such text as a string.
    ''' </summary>
    Private Const lclQuotes As String = "'" & Chr(34)

    ''' <summary>
    ''' Set only in TranslateExpression's catch block, and cleared at the start of each call.
    ''' </summary>
    Private lclHadErrors As Boolean = False

    ''' <summary>
    ''' Collects converted nodes in completion order, so operands are appended during recursion
    ''' before the operator, list or range that contains them.
    ''' </summary>
    Private lclResultsStack As New System.Collections.ArrayList
    Enum ErrorCodes
        NumParens
        MissingOperand
    End Enum

    Public ReadOnly Property hadErrors As Boolean
        Get
            Return lclHadErrors
        End Get
    End Property

    ''' <summary>
    ''' Hands out the live list, not a copy, and the next TranslateExpression call clears it.
    ''' </summary>
    Public ReadOnly Property ResultsStack As System.Collections.ArrayList
        Get
            Return lclResultsStack
        End Get
    End Property

    ''' <summary>
    ''' Patterns are tokenized by the same toTokens as formulas, so "~Expr~ &lt;= ~Expr~" becomes
    ''' "~Expr~", "&lt;", "=", "~Expr~", the same tokens a real comparison gives. The tilde-wrapped
    ''' words contain no divider characters and stay single tokens, and GetVariable later reads the
    ''' pieces that matched them by name. toTokens reads only the Const strings above, so it can run
    ''' from these field initializers.
    ''' </summary>
    Private ExtRef As TokenArray = toTokens("~FileandSheet~!~Cell~")
    Private MultiCell As TokenArray = toTokens("~Cell~,~Cell~")
    ''' <summary>
    ''' Passed alongside MultiCell so that a comma list of any length, such as A1,B2,C3, is matched
    ''' and every cell is captured.
    ''' </summary>
    Private MultiCellRpt As TokenArray = toTokens(",~Cell~")
    Private CellRng As TokenArray = toTokens("~Cell~:~Cell~")
    ''' <summary>
    ''' Each *Repeat pattern below goes to patternMatch and GetVariable together with its base
    ''' pattern, to handle runs of one operator such as a + b + c.
    ''' </summary>
    Private MinusPattern As TokenArray = toTokens("~Expr~ - ~Expr~")
    Private MinusRepeat As TokenArray = toTokens("- ~Expr~")
    Private PlusPattern As TokenArray = toTokens("~Expr~ + ~Expr~")
    Private PlusRepeat As TokenArray = toTokens("+ ~Expr~")
    Private DivPattern As TokenArray = toTokens("~Expr~ / ~Expr~")
    Private DivRepeat As TokenArray = toTokens("/ ~Expr~")
    Private MultPattern As TokenArray = toTokens("~Expr~ * ~Expr~")
    Private MultRepeat As TokenArray = toTokens("* ~Expr~")
    Private PwrPattern As TokenArray = toTokens("~Expr~ ^ ~Expr~")
    Private PwrRepeat As TokenArray = toTokens("^ ~Expr~")
    Private AmpPattern As TokenArray = toTokens("~Expr~ & ~Expr~")
    Private AmpRepeat As TokenArray = toTokens("& ~Expr~")
    ''' <summary>
    ''' Equality and the comparison operators have no repeat form. xor, or and and do.
    ''' </summary>
    Private equalsPattern1 As TokenArray = toTokens("~Expr~ = ~Expr~")
    Private andPattern As TokenArray = toTokens("~Expr~ and ~Expr~")
    Private andRepeat As TokenArray = toTokens("and ~Expr~")
    Private orPattern As TokenArray = toTokens("~Expr~ or ~Expr~")
    Private orRepeat As TokenArray = toTokens("or ~Expr~")
    Private xorPattern As TokenArray = toTokens("~Expr~ xor ~Expr~")
    Private xorRepeat As TokenArray = toTokens("xor ~Expr~")
    Private notequalPattern As TokenArray = toTokens("~Expr~ <> ~Expr~")
    Private lessthanPattern As TokenArray = toTokens("~Expr~ < ~Expr~")
    Private lessthanequalPattern As TokenArray = toTokens("~Expr~ <= ~Expr~")
    Private greaterthanPattern As TokenArray = toTokens("~Expr~ > ~Expr~")
    Private GreaterthanequalPattern As TokenArray = toTokens("~Expr~ >= ~Expr~")
    Private notUnaryPattern As TokenArray = toTokens("not ~Expr~")
    ''' <summary>
    ''' Unary minus and plus are written without a space, but whitespace is dropped, so they
    ''' tokenize exactly like MinusRepeat and PlusRepeat. ConvertObject tries them only after every
    ''' binary pattern has failed.
    ''' </summary>
    Private minusUnaryPattern As TokenArray = toTokens("-~Expr~")
    Private plusUnaryPattern As TokenArray = toTokens("+~Expr~")

    ''' <summary>
    ''' Compared with Equals against each item of a bracket group to find where one argument ends
    ''' and the next begins.
    ''' </summary>
    Private Comma As New Token(",")
    ''' <summary>
    ''' Entry point. It clears the error flag and ResultsStack, tokenizes the text after a leading
    ''' "=" (and after a "+" that follows it), converts the tokens with ConvertObject and returns
    ''' the root of the tree. For "=SUM(A1,B2)" the result is an Expression with Op "SUM" and two
    ''' XLCellRef parameters. Any exception returns the input text unchanged, with hadErrors set to
    ''' True.
    ''' </summary>
    Public Function TranslateExpression(ByVal S As String) As Object
        Try
            lclHadErrors = False
            lclResultsStack.Clear()
            ' Empty or Nothing input returns Nothing and leaves ResultsStack empty. VB string
            ' comparison treats Nothing as equal to "", so the first test does not throw even
            ' though Or evaluates both sides.
            If S = String.Empty Or S Is Nothing OrElse S = "" Then Return Nothing
            ' A lone "=" leaves an empty string whose Substring throws, so it ends in the catch
            ' and comes back as text with hadErrors set. Operators and ranges are already on
            ' ResultsStack from ConvertObject, so only other results are added below.
            If S.Substring(0, 1) = "=" Then
                Dim retVal As Object
                Dim strExpr As String = S.Substring(1)

                Dim ta As iToken
                ' A "+" directly after "=" is dropped, so "=+A1*2" is read as "A1*2".
                If strExpr.Substring(0, 1) = "+" Then
                    ta = toTokens(strExpr.Substring(1))
                Else
                    ta = toTokens(strExpr)
                End If

                retVal = ConvertObject(ta)
                ' ConvertObject appends composite results itself but not leaves or function calls,
                ' so the root is added here unless it is already the last entry. The test compares
                ' references, so the Double from "=5" is added here.
                If lclResultsStack.Count = 0 OrElse lclResultsStack(lclResultsStack.Count - 1) IsNot retVal Then lclResultsStack.Add(retVal)
                Return retVal
            Else
                Dim retVal As Object
                ' Text without "=" goes through the same conversion, so ConvertItem turns a
                ' constant such as "12" into the Double 12.
                Dim ta As iToken = toTokens(S)
                retVal = ConvertObject(ta)
                If lclResultsStack.Count = 0 OrElse lclResultsStack(lclResultsStack.Count - 1) IsNot retVal Then lclResultsStack.Add(retVal)
                Return retVal
            End If
        Catch ex As Exception
            ' Failures anywhere in tokenizing or conversion end here, and entries already appended
            ' to ResultsStack stay in it.
            lclHadErrors = True
            Return S
        End Try
    End Function

    ''' <summary>
    ''' Recursive core. Tests run in a fixed order and the first that yields a value wins: missing
    ''' token, error text, single token, one-item array, "{}" and "()" groups, quoted text,
    ''' comparison and logical operators, arithmetic operators, unary operators, function calls,
    ''' cell lists, ranges, sheet-qualified references, and finally ConvertItem. Operators are split
    ''' before anything else, so the earliest operator in this order becomes the root: "A1+1=B1"
    ''' becomes "=" with operands "A1+1" and "B1", and the first of these becomes "+" in turn.
    ''' </summary>
    Private Function ConvertObject(ByVal T As iToken) As Object
        ' toTokens returns Nothing for text with no tokens, such as only spaces, and that becomes
        ' an SGNull value.
        If T Is Nothing Then Return New SGNull

        ' Any token or group whose text CommonFns.isXLError accepts is returned as text, so error
        ' values never reach the operator or cell-address handling.
        If CommonFns.isXLError(T.toString) Then Return T.toString.Replace(" ", "")

        Dim retVal As Object = Nothing
        ' A single token is a leaf and goes to ConvertItem. Leaves are not appended to
        ' ResultsStack here.
        If T.isItem Then
            retVal = ConvertItem(T)
            Return retVal
        End If

        Dim ta As TokenArray = T

        ' An array of one item, such as a lone operand left by a split, is converted as that item,
        ' and the array's own enclosure is ignored.
        If ta.Count = 1 Then
            Dim t1 As iToken = ta.Item(0)
            Return ConvertObject(t1)
        End If

        Dim tb As TokenArray
        Dim pa As ParameterArray
        ' Brace groups are array constants and also function argument lists, which the call branch
        ' below relabels to "{}". Items are split at Comma tokens. In "{1, ,2}" the space leaves
        ' two adjacent commas with no token between, which gives three slots with an SGNull in the
        ' middle.
        If ta.Enclosure = "{}" Then
            pa = New ParameterArray
            tb = New TokenArray
            For i As Integer = 0 To ta.Count - 1
                Dim tok As iToken = ta.Item(i)
                ' Items that are Nothing are skipped.
                If tok IsNot Nothing AndAlso tok.Equals(Comma) Then
                    If tb.Count = 0 Then
                        pa.Add(New SGNull)
                    Else
                        pa.Add(ConvertObject(tb))
                        tb = New TokenArray
                    End If
                ElseIf tok IsNot Nothing Then
                    tb.Add(tok)
                End If

            Next
            ' A trailing empty slot follows a comma; empty brackets, as in TODAY(), give no items.
            If tb.Count = 0 Then
                If pa.Count > 0 Then pa.Add(New SGNull)
            Else
                pa.Add(ConvertObject(tb))
            End If

            retVal = pa
            ' Appended after its elements, which were appended during their own conversion.
            lclResultsStack.Add(retVal)
            Return retVal
        ElseIf ta.Enclosure = "()" Then
            pa = New ParameterArray
            tb = New TokenArray
            For i As Integer = 0 To ta.Count - 1
                Dim tok As iToken = ta.Item(i)
                If tok IsNot Nothing AndAlso tok.Equals(Comma) Then
                    If tb.Count = 0 Then
                        pa.Add(New SGNull)
                    Else
                        pa.Add(ConvertObject(tb))
                        tb = New TokenArray
                    End If
                ElseIf tok IsNot Nothing Then
                    tb.Add(tok)
                End If
            Next
            If tb.Count = 0 Then
                pa.Add(New SGNull)
            Else
                pa.Add(ConvertObject(tb))
            End If

            retVal = pa
            lclResultsStack.Add(retVal)
            Return retVal
        ElseIf ta.Enclosure = Chr(34) & Chr(34) Or ta.toString = Chr(34) & Chr(34) Or ta.toString = "" Then
            Return ta.toString
        End If

        ' Comparison and logical operators are tried before arithmetic, so they split at the top
        ' of the tree. "<=" and ">=" come before "=", "<" and ">" because toTokens leaves each of
        ' them as two tokens, one of which is "=", "<" or ">".
        If ta.patternMatch(lessthanequalPattern) Then
            Dim exp As New Expression("<=")
            exp.Parameters = ProcessParameters(ta, "~Expr~", lessthanequalPattern)
            retVal = exp
        ElseIf ta.patternMatch(GreaterthanequalPattern) Then
            Dim exp As New Expression(">=")
            exp.Parameters = ProcessParameters(ta, "~Expr~", GreaterthanequalPattern)
            retVal = exp
        ElseIf ta.patternMatch(equalsPattern1) Then
            Dim exp As New Expression("=")
            exp.Parameters = ProcessParameters(ta, "~Expr~", equalsPattern1)
            retVal = exp
        ElseIf ta.patternMatch(notequalPattern) Then
            Dim exp As New Expression("<>")
            exp.Parameters = ProcessParameters(ta, "~Expr~", notequalPattern)
            retVal = exp
        ElseIf ta.patternMatch(xorPattern, xorRepeat) Then
            Dim exp As New Expression("xor")
            exp.Parameters = ProcessParameters(ta, "~Expr~", xorPattern, xorRepeat)
            retVal = exp
        ElseIf ta.patternMatch(orPattern, orRepeat) Then
            Dim exp As New Expression("or")
            exp.Parameters = ProcessParameters(ta, "~Expr~", orPattern, orRepeat)
            retVal = exp
        ElseIf ta.patternMatch(andPattern, andRepeat) Then
            Dim exp As New Expression("and")
            exp.Parameters = ProcessParameters(ta, "~Expr~", andPattern, andRepeat)
            retVal = exp
        ElseIf ta.patternMatch(lessthanPattern) Then
            Dim exp As New Expression("<")
            exp.Parameters = ProcessParameters(ta, "~Expr~", lessthanPattern)
            retVal = exp
        ElseIf ta.patternMatch(greaterthanPattern) Then
            Dim exp As New Expression(">")
            exp.Parameters = ProcessParameters(ta, "~Expr~", greaterthanPattern)
            retVal = exp
        ElseIf ta.patternMatch(AmpPattern, AmpRepeat) Then
            Dim exp As New Expression("&")
            exp.Parameters = ProcessParameters(ta, "~Expr~", AmpPattern, AmpRepeat)
            retVal = exp
        End If
        ' The operands were appended while ProcessParameters converted them, so the operator lands
        ' after them.
        If retVal IsNot Nothing Then
            lclResultsStack.Add(retVal)
            Return retVal
        End If

        ' Plus is tried before minus and multiply before divide, so a run such as a - b + c splits
        ' at the plus into (a - b) + c, and a / b * c into (a / b) * c, which keeps their values.
        If ta.patternMatch(PlusPattern, PlusRepeat) Then
            Dim exp As New Expression("+")
            exp.Parameters = ProcessParameters(ta, "~Expr~", PlusPattern, PlusRepeat)
            retVal = exp
        ElseIf ta.patternMatch(MinusPattern, MinusRepeat) Then
            Dim exp As New Expression("-")
            exp.Parameters = ProcessParameters(ta, "~Expr~", MinusPattern, MinusRepeat)
            retVal = exp
        ElseIf ta.patternMatch(MultPattern, MultRepeat) Then
            Dim exp As New Expression("*")
            exp.Parameters = ProcessParameters(ta, "~Expr~", MultPattern, MultRepeat)
            retVal = exp
        ElseIf ta.patternMatch(DivPattern, DivRepeat) Then
            Dim exp As New Expression("/")
            exp.Parameters = ProcessParameters(ta, "~Expr~", DivPattern, DivRepeat)
            retVal = exp
        ElseIf ta.patternMatch(PwrPattern, PwrRepeat) Then
            Dim exp As New Expression("^")
            exp.Parameters = ProcessParameters(ta, "~Expr~", PwrPattern, PwrRepeat)
            retVal = exp
        End If
        If retVal IsNot Nothing Then
            lclResultsStack.Add(retVal)
            Return retVal
        End If

        ' Reached only when no binary pattern matched, such as "-A1" or "not A1" with nothing
        ' before the operator. Unary plus builds no node and returns its operand directly, so
        ' "+A1" and "A1" give the same result.
        If ta.patternMatch(notUnaryPattern) Then
            Dim exp As New Expression("not")
            ' GetVariable returns the pieces that matched "~Expr~"; the first one is the operand.
            Dim p1 As System.Collections.ArrayList = ta.GetVariable(notUnaryPattern, toTokens("~Expr~"))
            exp.Parameters.Add(ConvertObject(CType(p1(0), iToken)))
            retVal = exp
        ElseIf ta.patternMatch(minusUnaryPattern) Then
            Dim exp As New Expression("-")
            Dim p1 As System.Collections.ArrayList = ta.GetVariable(minusUnaryPattern, toTokens("~Expr~"))
            exp.Parameters.Add(ConvertObject(CType(p1(0), iToken)))
            retVal = exp
        ElseIf ta.patternMatch(plusUnaryPattern) Then
            Dim p1 As System.Collections.ArrayList = ta.GetVariable(plusUnaryPattern, toTokens("~Expr~"))
            retVal = ConvertObject(CType(p1(0), iToken))
        End If
        If retVal IsNot Nothing Then
            lclResultsStack.Add(retVal)
            Return retVal
        End If

        ' Function call: the last item is a "()" group and the first item's text becomes Op.
        ' Relabelling the group "{}" sends it through the array branch above. "TODAY()" therefore
        ' gets an empty parameter list, while "ABS(A1)" has a one-item group that is unwrapped
        ' into a plain XLCellRef, which the Else below puts into the parameters. The call node is
        ' not appended to ResultsStack here, and any binary operator outside the brackets, as in
        ' "SUM(A1)+1", splits first.
        If ta.Count >= 2 AndAlso ta.Item(ta.Count - 1).Enclosure = "()" Then
            Dim exp As New Expression
            exp.Op = ta.Item(0).toString
            Dim ta1 As iToken = ta.Item(ta.Count - 1)
            ta1.Enclosure = "{}"
            Dim o As Object = ConvertObject(ta1)
            If TypeOf (o) Is ParameterArray Then
                exp.Parameters = CType(o, ParameterArray)
            Else
                exp.Parameters.Add(o)
            End If
            retVal = exp
            Return retVal
        End If

        ' A comma list without brackets, such as A1,B2,C3, becomes a ParameterArray with one
        ' converted entry per captured cell.
        If ta.patternMatch(MultiCell, MultiCellRpt) Then
            Dim p1 As System.Collections.ArrayList = ta.GetVariable(MultiCell, MultiCellRpt, toTokens("~Cell~"))
            Dim pa1 As New ParameterArray
            For i As Integer = 0 To p1.Count - 1
                Dim o As Object
                o = ConvertObject(CType(p1(i), iToken))
                pa1.Add(o)
            Next
            retVal = pa1

        ElseIf ta.patternMatch(CellRng) Then
            Dim rngParts As System.Collections.ArrayList = T.getVariable(CellRng, toTokens("~Cell~"))
            Dim sra As XLCellRef = ConvertCellAddress(rngParts(0))
            Dim era As XLCellRef = ConvertCellAddress(rngParts(1))
            Dim newRng As New XLCellRef(New XLAddress(sra.StartAddress.Row, sra.StartAddress.RelativeRow _
                                                                , sra.StartAddress.Column, sra.StartAddress.RelativeColumn) _
                                  , New XLAddress(era.StartAddress.Row, era.StartAddress.RelativeRow _
                                                                , era.StartAddress.Column, era.StartAddress.RelativeColumn))
            newRng.Sheet = sra.Sheet
            newRng.File = sra.File
            retVal = newRng
        ElseIf ta.patternMatch(ExtRef) Then
            'May or may not have a Filename and/or worksheetname
            'syntax = [File.xlsx]Sheet1O4:[01]
            'or
            '[File.xlsx]Sheet1O4
            'or
            'Sheet1O4:04

            Dim pa1 As System.Collections.ArrayList = T.getVariable(ExtRef, toTokens("~FileandSheet~"))
            ' The part before "!" supplies file and sheet. For "[Book.xlsx]Sheet1!A1" the file
            ' comes from the bracket group and the sheet is "Sheet1", and both overwrite whatever
            ' ConvertCellAddress set on the cell.
            Dim f As String = ParseFileRef(pa1(0))
            Dim s As String = ParseSheetRef(pa1(0))
            Dim pa2 As System.Collections.ArrayList = T.getVariable(ExtRef, toTokens("~Cell~"))
            Dim xlr As XLCellRef = ConvertCellAddress(pa2(0))
            xlr.File = f
            xlr.Sheet = s
            retVal = xlr
        End If

        If retVal IsNot Nothing Then
            lclResultsStack.Add(retVal)
            Return retVal
        End If

        'If we get here, return a cellref item
        retVal = ConvertItem(T)
        lclResultsStack.Add(retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' Converts a leaf. Double-quoted text stays a string, empty text becomes SGNull, numeric text
    ''' becomes a Double, "true" or "false" in any case becomes a Boolean, error text stays a
    ''' string, and anything else goes to ConvertCellAddress. A quoted "12" therefore stays the
    ''' string "12", while an unquoted 12 becomes 12.0.
    ''' </summary>
    Public Function ConvertItem(ByVal Obj As Object) As Object
        Dim str As String
        If TypeOf Obj Is Token Then
            Dim t As Token = CType(Obj, Token)
            If t.Enclosure = Chr(34) & Chr(34) Then Return t.toString
            str = t.toString
        ElseIf TypeOf (Obj) Is TokenArray Then
            Dim tArr As TokenArray = CType(Obj, TokenArray)
            str = tArr.toString
        Else
            str = Obj.ToString
        End If

        ' The empty token the tokenizer puts before a skipped argument stands for that argument.
        If str = "" Then Return New SGNull
        If IsNumeric(str) Then
            Dim d As Double = CDbl(str)
            Return d

        ElseIf str.ToLower = "true" Then 'Boolean
            Return True
        ElseIf str.ToLower = "false" Then 'Boolean
            Return False
        ElseIf CommonFns.isXLError(str) Then
            Return str
        Else
            Dim xlr As XLCellRef = ConvertCellAddress(Obj)
            Return xlr
        End If

    End Function

    ''' <summary>
    ''' Builds an XLCellRef from a leaf or a token group. A single token is read as R1C1 text when
    ''' its first "r" comes before its first "c" in any case, and as A1 text otherwise. Groups cover
    ''' ranges, sheet-qualified references and R1C1 forms with offsets in square brackets, which
    ''' toTokens splits into several tokens. Text that fits no form is stored whole as RangeName.
    ''' </summary>
    Private Function ConvertCellAddress(ByVal Obj As iToken) As XLCellRef
        Dim l As New XLCellRef
        l.StartAddress = New XLAddress
        If Obj.isItem Then
            Dim t As Token = CType(Obj, Token)
            'Convert the sCellRef to a CellRef object having a Row and Col notation.
            Dim s As String = t.toString.Replace("$", "").Replace(" ", "")
            Dim riPos As Integer = s.ToLower.IndexOf("r")
            Dim ciPos As Integer = s.ToLower.IndexOf("c")

            ' "R5C3" gives row 5 and column 3, both absolute. "RC3" gives column 3 with a relative
            ' row of 0, and "R5C" gives row 5 with a relative column of 0. A name such as "Price"
            ' also lands here because its r precedes its c, but its parts "i" and "e" are not
            ' numbers, so it becomes RangeName "Price".
            If riPos >= 0 And ciPos >= 0 And ciPos > riPos Then
                ' Only the exact upper-case text "RC" is read as row and column 0, both relative.
                ' "rc" falls to the next test, finds no number after the c and becomes a
                ' RangeName.
                If s = "RC" Then
                    With l.StartAddress
                        .Column = 0
                        .Row = 0
                        .RelativeRow = True
                        .RelativeColumn = True
                    End With

                ElseIf riPos = ciPos - 1 Then
                    Dim c As String = s.Substring(ciPos + 1)
                    If IsNumeric(c) Then
                        With l.StartAddress
                            .Column = CInt(c)
                            .Row = 0
                            .RelativeColumn = False
                            .RelativeRow = True
                        End With
                    Else
                        l.StartAddress.RangeName = s
                    End If
                ElseIf ciPos = s.Length - 1 Then
                    Dim r As String = s.Substring(riPos + 1, ciPos - riPos - 1)
                    If IsNumeric(r) Then
                        With l.StartAddress
                            .Column = 0
                            .Row = CInt(r)
                            .RelativeColumn = True
                            .RelativeRow = False
                        End With
                    Else
                        l.StartAddress.RangeName = s
                    End If
                Else
                    Dim c As String = s.Substring(ciPos + 1)
                    Dim r As String = s.Substring(riPos + 1, ciPos - riPos - 1)
                    If IsNumeric(c) And IsNumeric(r) Then
                        With l.StartAddress
                            .Column = CInt(c)
                            .Row = CInt(r)
                            .RelativeColumn = False
                            .RelativeRow = False
                        End With
                    Else
                        l.StartAddress.RangeName = s
                    End If
                End If
            Else
                ' A1 form. "$B$12" arrives as "B12": the first digit is at index 1, so the column
                ' is "B" and the row is "12". Plain digits such as "7" set only the row and leave
                ' Column at -1. A single letter such as "Q" sets only the column and leaves Row at
                ' -1. Both parts are stored as absolute.
                Dim col As String = ""
                Dim row As String = ""
                If IsNumeric(s) Then
                    row = CInt(s)
                Else
                    Select Case s.Length
                        Case 1
                            col = s
                        Case Else
                            Dim j As Integer = findEndofColumn(s)
                            ' Column letters are limited to three. "Total" has no digit, so
                            ' findEndofColumn returns 4 and the text becomes a RangeName.
                            If j <= 3 Then
                                col = s.Substring(0, j)
                                row = s.Substring(j)
                            End If
                    End Select
                End If

                If row = "" And col = "" Then
                    l.StartAddress.RangeName = s
                ElseIf (IsNumeric(row) Or row = "") And (isValidColumn(col) Or col = "") Then
                    l.StartAddress.RelativeColumn = False
                    If col = "" Then
                        l.StartAddress.Column = -1
                    ElseIf isValidColumn(col) Then
                        l.StartAddress.Column = CommonFns.sharedCvtColtoNum(col)
                    End If
                    l.StartAddress.RelativeRow = False
                    If row = "" Then
                        l.StartAddress.Row = -1
                    ElseIf IsNumeric(row) Then
                        l.StartAddress.Row = CInt(row)
                    End If
                Else
                    l.StartAddress.RangeName = s
                End If
            End If
            Return l
        Else
            Dim ta As TokenArray = Obj
            ' Ranges and sheet references are handled as in ConvertObject. Otherwise the group's
            ' item count picks the R1C1 shape, and offsets written in brackets are marked
            ' relative.
            If ta.patternMatch(CellRng) Then
                Dim p As System.Collections.ArrayList = ta.GetVariable(CellRng, toTokens("~Cell~"))
                Dim sra As XLCellRef = ConvertCellAddress(p(0))
                Dim era As XLCellRef = ConvertCellAddress(p(1))
                Dim newRng As New XLCellRef(New XLAddress(sra.StartAddress.Row, sra.StartAddress.RelativeRow _
                                                                    , sra.StartAddress.Column, sra.StartAddress.RelativeColumn) _
                                      , New XLAddress(era.StartAddress.Row, era.StartAddress.RelativeRow _
                                                                    , era.StartAddress.Column, era.StartAddress.RelativeColumn))
                newRng.Sheet = sra.Sheet
                newRng.File = sra.File
                Return newRng
            ElseIf ta.patternMatch(ExtRef) Then
                'May or may not have a Filename and/or worksheetname
                'syntax = [File.xlsx]Sheet1O4:[01]
                'or
                '[File.xlsx]Sheet1O4
                'or
                'Sheet1O4:04
                Dim p0 As System.Collections.ArrayList = ta.GetVariable(ExtRef, toTokens("~FileandSheet~"))
                Dim f As String = ParseFileRef(p0(0))
                Dim s As String = ParseSheetRef(p0(0))
                Dim p As System.Collections.ArrayList = ta.GetVariable(ExtRef, toTokens("~Cell~"))
                Dim xlr As XLCellRef = ConvertCellAddress(p(0))
                xlr.File = f
                xlr.Sheet = s
                Return xlr
            End If

            ' Shapes as toTokens splits them: "RC[3]" is two items, "R[2]C" and "R[2]C5" are
            ' three, and "R[2]C[3]" is four.
            Select Case ta.Count
                Case 0
                    Return Nothing
                Case 1
                    Dim t As iToken = ta.Item(0)
                    Dim x As XLCellRef = ConvertCellAddress(t)
                    Return x
                ' "RC[3]" gives row 0 and column 3, both relative. "C[3]" leaves Row at -1 and
                ' "R[2]" leaves Column at -1. "R5C[3]" strips R and C from "R5C" to get absolute
                ' row 5 with relative column 3.
                Case 2
                    Dim t0 As iToken = ta.Item(0)
                    Dim t1 As iToken = ta.Item(1)
                    Dim o0 As String = t0.toString.Replace("[", "").Replace("]", "").Replace(" ", "")
                    Dim o1 As String = t1.toString.Replace("[", "").Replace("]", "").Replace(" ", "")

                    If t0.isItem AndAlso o0 = "RC" AndAlso IsNumeric(o1) Then
                        'Relative Row # and Column #
                        With l.StartAddress
                            .Row = 0
                            .RelativeRow = True
                            .Column = CInt(o1)
                            .RelativeColumn = True
                        End With
                    ElseIf t0.isItem AndAlso o0 = "C" AndAlso IsNumeric(o1) Then
                        'Absolute Row # and relative Column #
                        With l.StartAddress
                            .Row = -1
                            .RelativeRow = False
                            .Column = CInt(o1)
                            .RelativeColumn = True
                        End With
                    ElseIf t0.isItem AndAlso o0 = "R" AndAlso IsNumeric(o1) Then
                        'Absolute Column # and relative Row #
                        With l.StartAddress
                            .Column = -1
                            .RelativeColumn = False
                            .Row = CInt(o1)
                            .RelativeRow = True
                        End With
                    Else
                        Dim s As String = t0.toString.Replace("R", "").Replace("C", "")
                        If IsNumeric(s) And IsNumeric(o1) Then
                            l.StartAddress.Row = CInt(s)
                            l.StartAddress.RelativeRow = False
                            l.StartAddress.Column = CInt(o1)
                            l.StartAddress.RelativeColumn = True
                        Else
                            l.StartAddress.RangeName = ta.toString.Replace(" ", "").Replace("[", "").Replace("]", "")
                        End If
                    End If
                ' Only items 1 and 2 are read. "R[2]C" gives relative row 2 and relative column 0,
                ' and "R[2]C5" takes the digits after the C as absolute column 5.
                Case 3
                    Dim t1 As iToken = ta.Item(1)
                    Dim t2 As Token = ta.Item(2)
                    Dim o0 As String = t1.toString.Replace("[", "").Replace("]", "").Replace(" ", "")
                    Dim o2 As String = t2.toString.Replace("[", "").Replace("]", "").Replace(" ", "")

                    If o2 = "C" Then
                        If IsNumeric(o0) Then
                            With l.StartAddress
                                .Column = 0
                                .RelativeColumn = True
                                .Row = CInt(o0)
                                .RelativeRow = True
                            End With
                        Else
                            l.StartAddress.RangeName = ta.toString.Replace(" ", "").Replace("[", "").Replace("]", "")
                        End If
                    Else
                        Dim ostr As String = o2.Substring(1)
                        If IsNumeric(ostr) Then
                            With l.StartAddress
                                .Column = CInt(ostr)
                                .RelativeColumn = False
                                .Row = CInt(o0)
                                .RelativeRow = True
                            End With
                        Else
                            l.StartAddress.RangeName = ta.toString
                        End If
                    End If
                ' Items 1 and 3 are read, so "R[2]C[3]" gives row 2 and column 3, both relative.
                Case 4
                    Dim t1 As iToken = ta.Item(1)
                    Dim o0 As String = t1.toString.Replace("[", "").Replace("]", "").Replace(" ", "")
                    Dim t2 As iToken = ta.Item(3)
                    Dim o2 As String = t2.toString.Replace("[", "").Replace("]", "").Replace(" ", "")
                    If IsNumeric(o0) And
                       IsNumeric(o2) Then
                        With l.StartAddress
                            .Row = CInt(o0)
                            .RelativeRow = True
                            .Column = CInt(o2)
                            .RelativeColumn = True
                        End With
                    Else
                        l.StartAddress.RangeName = ta.toString
                    End If
            End Select
            Return l
        End If
    End Function

    ''' <summary>
    ''' Accepts one to three letters in any case. Three letters are compared as whole strings
    ''' against "aaa" and "xfd", so "xfd" is the highest three-letter column accepted and "xfe" is
    ''' refused.
    ''' </summary>
    Private Function isValidColumn(ByVal St As String) As Boolean
        Select Case St.Length
            Case 0
                Return False
            Case 1
                Return St.ToLower >= "a" And St.ToLower <= "z"
            Case 2
                Return St.ToLower()(0) >= "a" And St.ToLower()(0) <= "z" And St.ToLower()(1) >= "a" And St.ToLower()(1) <= "z"
            Case 3
                Return St.ToLower >= "aaa" And St.ToLower <= "xfd"
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns the index of the first digit, which equals the number of column letters, so "AB12"
    ''' gives 2. With no digit it returns the last index rather than the length, so "Total" gives 4.
    ''' </summary>
    Private Function findEndofColumn(ByVal S As String) As Integer
        For i As Integer = 0 To S.Length - 1
            If IsNumeric(S.Chars(i)) Then Return i
        Next
        Return S.Length - 1
    End Function

    Private Function isCellRef(ByVal T As String) As Boolean
        'Defines what can be considered a cell ref.
        Dim s As String = T.Replace(" ", "")
        If s.ToLower.IndexOf("r") > -1 Or s.ToLower.IndexOf("c") > -1 Then
            Return (s.ToLower.IndexOf("r") < s.ToLower.IndexOf("c")) AndAlso onlyRefChars(s)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Passes each piece that GetVariable captured for VariableName, in the order returned, through
    ''' ConvertObject. This is what makes operator splitting recursive.
    ''' </summary>
    Private Function ProcessParameters(ByVal FromObj As iToken, ByVal VariableName As String, ByVal Pattern As TokenArray) As ParameterArray
        Dim t As iToken = toTokens(VariableName)
        Dim p As System.Collections.ArrayList = FromObj.getVariable(Pattern, t)
        Dim ar As New ParameterArray
        For i As Integer = 0 To p.Count - 1
            ar.Add(ConvertObject(CType(p(i), iToken)))
        Next
        Return ar
    End Function
    ''' <summary>
    ''' Same as the overload above, for patterns that have a repeat form.
    ''' </summary>
    Private Function ProcessParameters(ByVal FromObj As iToken, ByVal VariableName As String, ByVal Pattern As TokenArray, ByVal RepeatPattern As TokenArray) As ParameterArray
        Dim t As iToken = toTokens(VariableName)
        Dim p As System.Collections.ArrayList = FromObj.getVariable(Pattern, RepeatPattern, t)
        Dim ar As New ParameterArray
        For i As Integer = 0 To p.Count - 1
            ar.Add(ConvertObject(CType(p(i), iToken)))
        Next
        Return ar
    End Function
    ''' <summary>
    ''' Extracts the file part of the text before "!". For a group, the file comes from a "[]" group
    ''' in the last or next-to-last place, with any earlier items joined in front without
    ''' separators. A one-item group, or one with no such "[]" group, gives empty text. For a single
    ''' token the text between the first "[" and "]" is used: "[Book.xlsx]Sheet1" gives "Book.xlsx"
    ''' and "Lib[Book.xlsx]Sheet1" gives "LibBook.xlsx".
    ''' </summary>
    Private Function ParseFileRef(ByVal T As iToken) As String
        Dim L As Integer
        If T.isArray Then
            'From Reference
            'Assess this object's items, looking for [] marks

            'Usually there would be 3-4 items object... Such as...
            '2 Tokens for Parent Folder ["libraries","gw"]
            '1 Token for Filename ["File.xlsx"]
            '1 Token for Sheetname ["Sheet1"]

            'Sometimes, individual tokens will be enclosed in []s
            ' aLibraryAddin.File that has its Workbooks collection leading the way

            'Sometimes, there aren't any enclosures on the File token
            ' aWorkbook.File

            Dim ta As TokenArray = T.toArray
            L = ta.Count - 1
            If L = 0 Then Return String.Empty 'got to have at least 2 tokens... or else.
            Dim t0 As iToken = ta.Item(L)
            ' File text is produced when the last item, or the one before the sheet, is a [] group.
            ' The items before it are joined with no separator.
            If t0.Enclosure = "[]" Then
                Dim ret As String = ""
                'create a string
                For i As Integer = 0 To L - 1
                    ret &= ta.Item(i).toString
                Next
                Return ret
            ElseIf ta.Item(L - 1).Enclosure = "[]" Then
                ' "[Book.xlsx]Sheet1": the group before the sheet holds the file name, and any
                ' items before it are joined in front, as in the quoted form below.
                Dim ret As String = ""
                For i As Integer = 0 To L - 2
                    ret &= ta.Item(i).toString
                Next
                Return ret & ta.Item(L - 1).toArray.toString.Trim("["c, "]"c)
            Else
                Return ""
            End If
        Else
            Dim s As String = T.toString
            Dim p1 As Integer = s.IndexOf("[")
            Dim p2 As Integer = s.IndexOf("]")
            ' p2 - 1 serves as the length of the file name only because p1 is 0 in this branch.
            If p1 = 0 And p2 <> -1 Then
                Return s.Substring(p1 + 1, p2 - 1)
            ElseIf p2 <> -1 Then
                Return s.Replace("[", "").Substring(0, p2 - 1)
            Else
                Return String.Empty
            End If
        End If
    End Function
    ''' <summary>
    ''' Extracts the sheet part. For a group it is the last item when a "[]" group sits last or next
    ''' to last, and otherwise the whole group text. For a single token it is everything after the
    ''' first "]", or the whole text when there is none, so "[Book.xlsx]Sheet1" gives "Sheet1".
    ''' </summary>
    Private Function ParseSheetRef(ByVal T As iToken) As String
        If T.isArray Then
            'From Reference
            'Assess this object's items...
            'Usually there would be 4 items object... Such as...
            '2 Tokens for Parent Folder ["libraries","gw"]
            '1 Token for Filename ["File.xlsx"]
            '1 Token for Sheetname ["Sheet1"]

            'Sometimes, individual tokens will be enclosed in []s
            ' aLibraryAddin.File that has its Workbooks collection leading the way

            'Sometimes, there aren't any enclosures on the File token
            ' aWorkbook.File

            Dim ta As TokenArray = T.toArray

            Dim lastTok As iToken = ta.Item(ta.Count - 1) 'grab the sheet name always last element
            If lastTok.Enclosure = "[]" Then
                If lastTok.isItem Then
                    Return lastTok.toString
                Else
                    Return lastTok.toArray.toString
                End If
            ElseIf ta.Count > 1 AndAlso ta.Item(ta.Count - 2).Enclosure = "[]" Then
                ' "[Book.xlsx]Sheet1": the sheet follows the file's group.
                Return lastTok.toString
            Else
                Return ta.toString
            End If

        Else
            Dim s As String = T.toString
            Dim p As Integer = s.IndexOf("]")
            If p >= 0 Then
                Return s.Substring(p + 1)
            Else
                Return s
            End If
        End If
    End Function

    Private Function onlyRangeNameChars(ByVal S As String) As Boolean
        Dim s1 As String = S.ToLower
        Dim c1 As Char
        For Each c1 In s1
            If Not "abcdefghijklmnopqrstuvwxyz0123456789_".Contains(c1) Then Return False
        Next
        Return True
    End Function

    Private Function onlyRefChars(ByVal S As String) As Boolean
        Dim s1 As String = S
        Dim c1 As Char
        For Each c1 In s1
            If Not "RCrc0123456789$[]-".Contains(c1) Then Return False
        Next
        Return True
    End Function

    Private Function hasNonRefChars(ByVal S As String) As Boolean
        Dim s1 As String = S
        Dim c1 As Char
        For Each c1 In s1
            If "abdefghijklmnopqstuvwxyzABDEFGHIJKLMNOQSTUVWXYZ_".Contains(c1) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Tokenizer. It scans character by character, collects plain text in T and flushes it as a
    ''' Token whenever a bracket, "#", divider, comma, quote or whitespace appears. Bracket groups
    ''' are tokenized recursively into a TokenArray whose Enclosure is the opener plus the character
    ''' the scan stopped on. It returns Nothing when no tokens are produced, the lone Token when
    ''' there is one, and otherwise the TokenArray, so callers must handle both shapes.
    ''' </summary>
    Private Function toTokens(ByVal S As String) As iToken

        Dim ta As New TokenArray
        'Convert S to array of Tokens based on separators.

        Dim T As String = ""
        Dim i As Integer = 0
        Do While i <= S.Length - 1
            Dim C As Char = S.Chars(i)
            If isEnclosure(C) Then
                If T <> "" Then
                    Dim Tok As New Token
                    Tok.Data = T
                    ta.Add(Tok)
                    T = ""
                End If
                Dim st As String = ""
                Dim ba As New TokenArray
                ba.Enclosure = C
                Dim ecc As Integer = 1
                i += 1
                ' Scanning stops when depth returns to zero with i on the closer, which the step
                ' at the end of the outer loop moves past. If the text ends first, the group takes
                ' everything after the opener and its Enclosure ends with the last character read,
                ' as "(b" for "(ab".
                Do Until i > S.Length - 1 Or ecc = 0
                    C = S.Chars(i)
                    If C = "(" Or C = "{" Or C = "[" Then ecc += 1
                    If C = ")" Or C = "}" Or C = "]" Then ecc -= 1
                    If ecc <> 0 Then
                        st &= C
                        i += 1
                    End If
                Loop
                ' An empty group such as () holds no tokens.
                If st <> "" Then ba.Append(toTokens(st))
                ba.Enclosure = ba.Enclosure & C
                ta.Add(ba)
            ElseIf isErrorIndicator(C) Then
                If T <> "" Then
                    Dim Tok As New Token
                    Tok.Data = T
                    ta.Add(Tok)
                    T = ""
                End If
                ' Error literals are read whole because "/" and "!" are dividers and would
                ' otherwise split them. Each advance of i is one less than the literal's length
                ' because the outer loop adds one. A "#" that starts none of these literals is
                ' dropped.
                Dim rest As String = S.Substring(i)
                If rest.StartsWith("#DIV/0!") Or rest.StartsWith("#VALUE!") Then
                    T = S.Substring(i, 7)
                    i += 6
                ElseIf rest.StartsWith("#NAME?") Or rest.StartsWith("#NULL!") Then
                    T = S.Substring(i, 6)
                    i += 5
                ElseIf rest.StartsWith("#REF!") Or rest.StartsWith("#NUM!") Then
                    T = S.Substring(i, 5)
                    i += 4
                ElseIf rest.StartsWith("#N/A") Then
                    T = S.Substring(i, 4)
                    i += 3
                End If

                If T <> "" Then
                    Dim Tok As New Token(T)
                    ta.Add(Tok)
                    T = ""
                End If
            ElseIf isDivider(C) Then
                If T <> "" Then
                    Dim Tok As New Token(T)
                    ta.Add(Tok)
                    T = ""
                End If
                Dim Tok1 As New Token(C)
                ta.Add(Tok1)
            ElseIf isComma(C) Then
                ' A comma at the start or right after another comma gets an empty Token in front
                ' of it, so ",5" yields "", ",", "5". Only the previous character is tested, so a
                ' space between two commas gives no empty token.
                If i = 0 Then
                    ta.Add(New Token(""))
                    ta.Add(New Token(","))
                ElseIf S.Substring(i - 1, 1) = "," Then
                    ta.Add(New Token(""))
                    ta.Add(New Token(","))
                Else
                    If T <> "" Then
                        Dim Tok1 As New Token(T)
                        ta.Add(Tok1)
                        T = ""
                    End If
                    Dim Tok2 As New Token(C)
                    ta.Add(Tok2)
                End If
            ElseIf isQuotes(C) Then
                ' Quoted text is read up to the next matching quote. The quote characters are not
                ' kept in Data, and Enclosure is always the opening character doubled, even when
                ' the closing quote is missing.
                If T <> "" Then
                    Dim Tok As New Token
                    Tok.Data = T
                    ta.Add(Tok)
                    T = ""
                End If
                Dim T1 As Token
                T1 = New Token
                T1.Enclosure = C
                Dim st As String = ""
                i += 1
                ' OrElse matters here: when the text ends before a closing quote, S.Chars(i) would
                ' be out of range.
                Do Until i > S.Length - 1 OrElse S.Chars(i) = C
                    st &= S.Chars(i)
                    i += 1
                Loop
                T1.Data = st
                T1.Enclosure = T1.Enclosure & C
                ta.Add(T1)
            ElseIf isWhiteSpace(C) Then
                If T <> "" Then
                    Dim Tok As New Token(T)
                    ta.Add(Tok)
                    T = ""
                End If
            Else
                T &= C
            End If
            i += 1
        Loop
        If T <> "" Then
            Dim Tok As New Token(T)
            ta.Add(Tok)
        End If
        ' A single token is returned unwrapped rather than inside a one-item TokenArray.
        Select Case ta.Count
            Case 0
                Return Nothing
            Case 1
                Return ta.Item(0)

            Case Else
                Return ta
        End Select
    End Function

    Private Function isErrorIndicator(ByVal C As Char) As Boolean
        Return CStr(C) = "#"
    End Function
    ''' <summary>
    ''' These helpers test one character against the Const sets at the top of the class.
    ''' </summary>
    Private Function isEnclosure(ByVal C As Char) As Boolean
        Return lclEnclosures.Contains(C)
    End Function
    Private Function isDivider(ByVal C As Char) As Boolean
        Return lclDivider.Contains(C)
    End Function
    Private Function isComma(ByVal C As Char) As Boolean
        Return CStr(C) = ","
    End Function
    Private Function isWhiteSpace(ByVal C As Char) As Boolean
        Return lclWhitespace.Contains(C)
    End Function
    Private Function isQuotes(ByVal C As Char) As Boolean
        Return lclQuotes.Contains(C)
    End Function

End Class
