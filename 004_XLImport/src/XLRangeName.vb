' Models an Excel defined name read from an XML description. The constructor stores the name, its
' RefersTo text, its owning XLFile or XLSheet and the file name. It then turns the text into an
' object tree through FormulaTranslator and links every XLCellRef in that tree back to this
' object. The tree is built from Expression nodes (an Op plus a ParameterArray), ParameterArray
' lists, XLCellRef leaves and plain values, and nearly every method walks it recursively in the
' same way. The query methods read precedents, external file and sheet references, errors and
' constants from the tree, while Dependents asks the owning file which cells refer to the name.
' CompareTo uses Match and MatchObject to check this name against another XLRangeName and records
' the outcome in FormulaChanged, ConstantChanged and OldValue.
Imports System.Linq
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports GalteNor.RulesBase
Imports System.Text.RegularExpressions

Public Class XLRangeName

    Private lclRangeName As String

    ''' <summary>
    ''' Parsed tree of FormulaString, built once by the constructor; every query method reads this
    ''' tree, never the text.
    ''' </summary>
    Private lclFormula As Object = Nothing

    ''' <summary>
    ''' Either an XLFile for a workbook-level name or an XLSheet for a sheet-level name; Dependents,
    ''' GetSheetName and ExternalSheetRefs branch on these two types.
    ''' </summary>
    Private lclParent As Object = Nothing

    ''' <summary>
    ''' Used as this name's own file in MatchFileName, and as the file of any reference that names
    ''' no file of its own.
    ''' </summary>
    Private lclParentFileName As String = ""

    ''' <summary>
    ''' Set once from the translator's state during construction and never cleared afterwards.
    ''' </summary>
    Private lclHadErrors As Boolean = False

    ''' <summary>
    ''' Raw RefersTo text; when empty, hasConstant returns True and both Match and FormulaMatch
    ''' return False.
    ''' </summary>
    Private lclFormulaString As String = ""

    Private lclwasInserted As Boolean = False

    ''' <summary>
    ''' FormulaChanged, ConstantChanged and OldValue hold the results of the last CompareTo call.
    ''' </summary>
    Private lclFormulaChanged As Boolean = False

    Private lclConstantChanged As Boolean = False

    Private lclOldValue As String = ""


    Public Sub New(ByVal XRange As XMLRangeName, ByVal _Parent As Object, ByVal Translator As FormulaTranslator, _
                   ByVal ParentFileName As String)


        ' Parent and file name are assigned before translation, and the formula text must be set
        ' before TranslatetoObject runs, because that method reads FormulaString.
        lclParent = _Parent
        lclParentFileName = ParentFileName
        lclRangeName = XRange.RangeName
        lclFormulaString = XRange.RefersTo
        lclFormula = Me.TranslatetoObject(Translator)

    End Sub

    Private Function TranslatetoObject(ByVal Trans As FormulaTranslator) As Object

        ' Convert RefersTo into an Object and check for errors
        Dim tmpObj As Object = Trans.TranslateExpression(FormulaString)
        ' The error flag is copied from the translator right after this expression is translated,
        ' so it reflects the translator's state at that moment.
        If Trans.hadErrors Then lclHadErrors = True

        ' Now scan the object created from formula, 
        ' putting a link back to the parent object everywhere
        Return PopulateParent(tmpObj)

    End Function


    Public ReadOnly Property hadErrors As Boolean
        Get
            Return lclHadErrors
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds each Expression and ParameterArray as a new object, but returns the same XLCellRef
    ''' instances with Parent set to this name; every other value passes through unchanged. Example:
    ''' Expression(Op, [A1, 5]) becomes a new Expression with the same Op and a new list holding
    ''' that A1 reference, now parented here, and 5. GetSheetName later relies on this Parent link
    ''' to resolve references that have no sheet of their own.
    ''' </summary>
    Private Function PopulateParent(ByVal Obj As Object) As Object

        If TypeOf Obj Is Expression Then
            Dim Expr As Expression = CType(Obj, Expression)
            ' The copy receives only the Op and the rebuilt Parameters.
            Dim NewObj As New Expression(Expr.Op)
            ' The parameter list goes through the ParameterArray branch, which returns a new
            ' ParameterArray, so this cast back succeeds.
            NewObj.Parameters = CType(PopulateParent(Expr.Parameters), GalteNor.RulesBase.ParameterArray)
            Return NewObj


        ElseIf TypeOf Obj Is GalteNor.RulesBase.ParameterArray Then
            Dim PA As GalteNor.RulesBase.ParameterArray = CType(Obj, GalteNor.RulesBase.ParameterArray)
            Dim NewObj As New ParameterArray
            For i As Integer = 0 To PA.Count - 1

                NewObj.Add(PopulateParent(PA(i)))

            Next
            Return NewObj


        ElseIf TypeOf Obj Is XLCellRef Then
            Dim CR As XLCellRef = CType(Obj, XLCellRef)
            CR.Parent = Me
            Return CR


        Else
            Return Obj

        End If
    End Function

    Public Property RangeName As String
        Get
            Return lclRangeName
        End Get
        Set(value As String)
            lclRangeName = value
        End Set
    End Property


    Public Property ParentObject As Object
        Get
            Return lclParent
        End Get
        Set(value As Object)
            lclParent = value
        End Set
    End Property

    Public Property ParentFileName As String
        Get
            Return lclParentFileName
        End Get
        Set(value As String)
            lclParentFileName = value
        End Set
    End Property

    Public ReadOnly Property FormulaString As String
        Get
            Return lclFormulaString
        End Get
    End Property

    Public ReadOnly Property FormulaObject As Object
        Get
            Return lclFormula
        End Get
    End Property


    Public ReadOnly Property DisplayFormula As String
        Get
            ' Recursive function to call each elemnt of the expression.
            Return DisplayObject(lclFormula)
        End Get
    End Property

    ''' <summary>
    ''' Renders the tree as text. For an Expression it fills a temporary Expression with the already
    ''' rendered parameter strings and lets Expression.ToString lay them out. Cell references print
    ''' as their long A1 address, nested names as their name, strings in single quotes, and dates
    ''' and other values through ToString.
    ''' </summary>
    Private Function DisplayObject(ByVal Obj As Object) As String

        If TypeOf Obj Is Expression Then
            Dim Expr As Expression = CType(Obj, Expression)
            Dim tmpE As New Expression
            tmpE.Op = Expr.Op
            For i As Integer = 0 To Expr.Parameters.Count - 1
                tmpE.Parameters.Add(DisplayObject(Expr.Parameters(i)))
            Next
            Return tmpE.ToString


        ElseIf TypeOf Obj Is GalteNor.RulesBase.ParameterArray Then
            Dim PA As GalteNor.RulesBase.ParameterArray = CType(Obj, GalteNor.RulesBase.ParameterArray)
            ' Example: the list [1, "a"] grows as "{1, " and then "{1, 'a', ", drops the trailing
            ' ", " and is closed, giving "{1, 'a'}".
            Dim tmpStr As String = "{"
            For i As Integer = 0 To PA.Count - 1
                tmpStr = tmpStr & DisplayObject(PA(i)) & ", "
            Next
            ' The trailing separator is trimmed only when the list has items, so an empty list
            ' renders as "{}".
            If PA.Count > 0 Then tmpStr = tmpStr.Substring(0, tmpStr.Length - 2)
            tmpStr = tmpStr & "}"
            Return tmpStr


        ElseIf TypeOf Obj Is XLCellRef Then
            Dim CR As XLCellRef = CType(Obj, XLCellRef)
            Return CR.AddressStringA1Long


        ElseIf TypeOf Obj Is XLRangeName Then
            Dim RN As XLRangeName = CType(Obj, XLRangeName)
            Return RN.RangeName


        ElseIf TypeOf Obj Is Date Then
            Return Obj.ToString

        ElseIf TypeOf Obj Is String Then
            Return "'" & Obj & "'"

        Else
            Return Obj.ToString
        End If
    End Function


    '-------------  Dependency Functions Builtin to the Object -----------------

    Public Function Dependents() As ArrayList
        ' A workbook-level name searches its own file; a sheet-level name searches the file that
        ' owns its sheet; any other parent gives Nothing, which isOrphan treats as having no
        ' dependents.
        If TypeOf Me.ParentObject Is XLFile Then
            Dim F As XLFile = CType(Me.ParentObject, XLFile)
            Return F.FindReferencestoRangeName(Me.RangeName)
        ElseIf TypeOf Me.ParentObject Is XLSheet Then
            Dim SH As XLSheet = CType(Me.ParentObject, XLSheet)
            Return SH.ParentFile.FindReferencestoRangeName(Me.RangeName)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Every XLCellRef in the tree, in left-to-right order, with duplicates kept.
    ''' </summary>
    Public Function Precedents() As ArrayList
        Return GetCellReferences(Me.lclFormula)
    End Function

    ''' <summary>
    ''' True only when there are neither precedents nor dependents; Dependents, which searches the
    ''' whole file, is called only when no precedents are found.
    ''' </summary>
    Public Function isOrphan() As Boolean
        Dim P As ArrayList = Me.Precedents
        If P Is Nothing OrElse P.Count = 0 Then
            Dim D As ArrayList = Me.Dependents
            If D Is Nothing OrElse D.Count = 0 Then
                Return True
            End If
        End If
        Return False

    End Function


    '---------------  External References ---------------------------------------------

    Public Function ExternalFileNames() As ArrayList

        ' Collects the File of each external reference, skipping empty ones, and then removes
        ' duplicates through CommonFns.UniqueOnly.
        Dim tmplist As New ArrayList
        Dim lcl As ArrayList = ExternalFileRefs()
        For Each XLR As XLCellRef In lcl

            ' Need to find file name it is pointing too
            Dim tmpFn As String = XLR.File
            If Not tmpFn = "" Then
                tmplist.Add(tmpFn)
            End If
        Next
        Return CommonFns.UniqueOnly(tmplist)
    End Function

    Public Function hasExternalFileRef() As Boolean
        ' If we have will have a file name associated
        Dim lcl As ArrayList = ExternalFileRefs()
        If Not lcl Is Nothing AndAlso lcl.Count > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' A reference counts as external when its resolved file differs from ParentFileName. Example:
    ''' with parent file "A.xlsx", a reference with no File resolves to "A.xlsx" and matches, while
    ''' one with File "B.xlsx" does not match and is returned.
    ''' </summary>
    Public Function ExternalFileRefs() As ArrayList

        ' This will return an arraylist of cellrefereances that have a different filename from the parent
        ' object

        ' First get all of the CellReferences

        Dim allRefs As ArrayList = GetCellReferences(Me.lclFormula)
        Dim outlist As New ArrayList
        For i As Integer = 0 To allRefs.Count - 1
            Dim C As XLCellRef = CType(allRefs(i), XLCellRef)
            Dim tmpMatch As Boolean = MatchFileName(C)
            If Not tmpMatch Then
                outlist.Add(C)
            End If
        Next
        Return CommonFns.UniqueOnly(outlist)

    End Function

    Public Function hasExternalSheetRef() As Boolean
        ' Dif sheet will have sheet name. No Filename > But does it have Sheet designated???
        ' No Sheet Designated has to point to different sheet

        Dim lcl As ArrayList = ExternalSheetRefs()
        If Not lcl Is Nothing AndAlso lcl.Count > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Workbook-level names return an empty list because they have no sheet to compare against. For
    ''' a sheet-level name, a reference without a sheet resolves through its Parent (this name) to
    ''' this name's sheet and so matches. Any reference whose sheet resolves to "" fails
    ''' MatchSheetName and therefore counts as external. Example: for a name on "Data", A1 matches
    ''' and Calc!B2 is returned.
    ''' </summary>
    Public Function ExternalSheetRefs() As ArrayList

        ' Need to know what sheet range name is on !

        Dim allrefs As ArrayList = GetCellReferences(Me.lclFormula)
        Dim ParentSheetName As String
        If TypeOf Me.ParentObject Is XLFile Then
            Return New ArrayList
        End If

        ' Any parent that is not an XLFile is cast to XLSheet here.
        Dim XLS As XLSheet = CType(Me.ParentObject, XLSheet)
        ParentSheetName = XLS.SheetName

        Dim outlist As New ArrayList
        For i As Integer = 0 To allrefs.Count - 1
            Dim C As XLCellRef = CType(allrefs(i), XLCellRef)
            Dim tmpMatch As Boolean = Me.MatchSheetName(C)
            If Not tmpMatch Then
                outlist.Add(C)
            End If
        Next
        Return CommonFns.UniqueOnly(outlist)

    End Function


    '------------  This is for errors and constants and other filters --------

    Public Function hasError() As Boolean
        ' More complex because need to support Expressions,
        ' CellRanges and Comma Separated Lists of Expressions and maybe Named Ranges

        If Not Me.FormulaObject Is Nothing Then Return RecursiveisError(Me.FormulaObject)

        Return False
    End Function

    ''' <summary>
    ''' True as soon as any leaf, including a cell reference leaf, is reported as an Excel error by
    ''' CommonFns.isXLError; Expressions are searched through their parameters.
    ''' </summary>
    Private Function RecursiveisError(ByVal Obj As Object) As Boolean

        If TypeOf Obj Is GalteNor.RulesBase.ParameterArray Then

            Dim PA As GalteNor.RulesBase.ParameterArray = CType(Obj, GalteNor.RulesBase.ParameterArray)
            For i As Integer = 0 To PA.Count - 1
                If RecursiveisError(PA(i)) Then Return True
            Next
            Return False

        ElseIf TypeOf Obj Is Expression Then

            Dim Expr As Expression = CType(Obj, Expression)
            Return Me.RecursiveisError(Expr.Parameters)

        Else
            Return CommonFns.isXLError(Obj)

        End If

    End Function


    Public Function hasConstant() As Boolean
        ' If there is no formula - then it is a constant.

        If Me.FormulaString = "" Then Return True

        Return isConstant(Me.FormulaObject)

    End Function

    ''' <summary>
    ''' True when any leaf in the tree is numeric, a Date or a Boolean; strings and cell references
    ''' do not count. Example: =A1*2 counts as having a constant because of the 2, while =A1 does
    ''' not.
    ''' </summary>
    Private Function isConstant(ByVal Obj As Object) As Boolean

        If Obj Is Nothing Then Return False
        If TypeOf Obj Is Expression Then
            Dim Expr As Expression = CType(Obj, Expression)
            Return isConstant(Expr.Parameters)

        ElseIf TypeOf Obj Is GalteNor.RulesBase.ParameterArray Then

            Dim PA As GalteNor.RulesBase.ParameterArray = CType(Obj, GalteNor.RulesBase.ParameterArray)
            For i As Integer = 0 To PA.Count - 1
                If isConstant(PA(i)) Then Return True
            Next
            Return False

        ElseIf IsNumeric(Obj) Then
            Return True
        ElseIf TypeOf Obj Is Date Then
            Return True
        ElseIf TypeOf Obj Is Boolean Then
            Return True
        Else
            Return False
        End If
    End Function

    '-----------------  Match Routines -------------------------------

    Public Function FormulaMatch(ByVal C As XLCell) As Boolean

        ' If one of them have no formula, return false
        If FormulaString = "" Then Return False
        If C.FormulaString = "" Then Return False

        ' Otherwise match.
        Return MatchObject(FormulaObject, C.FormulaObject, False, True, True)

    End Function

    Public Function ContainsReferencetoCell(ByVal Cell As XLCellRef) As Boolean
        Return ContainsCell(Cell, FormulaObject)
    End Function

    ''' <summary>
    ''' Each reference leaf decides through its own XLCellRef.ContainsCell; leaves that are not
    ''' references never match.
    ''' </summary>
    Private Function ContainsCell(ByVal MatchCell As XLCellRef, ByVal obj As Object) As Boolean

        If TypeOf obj Is ParameterArray Then
            Dim PA As ParameterArray = CType(obj, ParameterArray)
            For i As Integer = 0 To PA.Count - 1
                If ContainsCell(MatchCell, PA(i)) Then Return True
            Next
            Return False

        ElseIf TypeOf obj Is Expression Then
            Dim E As Expression = CType(obj, Expression)
            Return ContainsCell(MatchCell, E.Parameters)

        ElseIf TypeOf obj Is XLCellRef Then
            Dim cr As XLCellRef = CType(obj, XLCellRef)
            Return cr.ContainsCell(MatchCell)

        Else
            Return False

        End If

    End Function

    Public Function ContainsReferencetoRangeName(ByVal Nm As String) As Boolean
        Return ContainsRangeName(Nm, FormulaObject)
    End Function

    ''' <summary>
    ''' Only XLCellRef leaves are checked, by comparing their RangeName with MatchName; XLRangeName
    ''' objects inside the tree are not inspected here.
    ''' </summary>
    Private Function ContainsRangeName(ByVal MatchName As String, ByVal obj As Object) As Boolean

        If TypeOf obj Is ParameterArray Then
            Dim PA As ParameterArray = CType(obj, ParameterArray)
            For i As Integer = 0 To PA.Count - 1
                If ContainsRangeName(MatchName, PA(i)) Then Return True
            Next
            Return False

        ElseIf TypeOf obj Is Expression Then
            Dim E As Expression = CType(obj, Expression)
            Return ContainsRangeName(MatchName, E.Parameters)

        ElseIf TypeOf obj Is XLCellRef Then
            Dim cr As XLCellRef = CType(obj, XLCellRef)
            If cr.RangeName = MatchName Then Return True

        End If

        Return False
    End Function

    ''' <summary>
    ''' Flattens the tree into a list of its XLCellRef leaves. The result is never Nothing: any leaf
    ''' that is not a reference adds an empty list.
    ''' </summary>
    Private Function GetCellReferences(ByVal Obj As Object) As ArrayList

        Dim alist As New ArrayList
        If TypeOf Obj Is ParameterArray Then
            Dim PA As ParameterArray = CType(Obj, ParameterArray)
            For i As Integer = 0 To PA.Count - 1
                Dim tmpList As ArrayList = GetCellReferences(PA(i))
                If tmpList.Count > 0 Then
                    alist.AddRange(tmpList)
                End If
            Next
            Return alist
        ElseIf TypeOf Obj Is Expression Then
            Dim E As Expression = CType(Obj, Expression)
            Return GetCellReferences(E.Parameters)

        ElseIf TypeOf Obj Is XLCellRef Then
            Dim cr As XLCellRef = CType(Obj, XLCellRef)
            alist.Add(cr)
            Return alist

        End If
        Return alist
    End Function

    ''' <summary>
    ''' Both names are resolved through the overloads below. When this name has no file, a reference
    ''' matches only if it also resolves to "".
    ''' </summary>
    Public Function MatchFileName(ByVal CR As XLCellRef) As Boolean

        Dim fn As String = GetFileName(Me)
        Dim cfn As String = GetFileName(CR)

        If fn = "" Then
            Return cfn = ""
        Else
            Return fn = cfn
        End If
    End Function

    Private Function GetFileName(ByVal R As XLRangeName) As String

        ' 02.14.13 FN does not change in a rangename

        Return R.ParentFileName
    End Function

    ''' <summary>
    ''' The reference's explicit File wins; otherwise it falls back to this name's file, not to a
    ''' file taken from the reference's own parent.
    ''' </summary>
    Private Function GetFileName(ByVal CR As XLCellRef) As String

        ' Check the parent file and filename and return that fn
        ' otherwise look at the parent and find the file
        Dim fn = lclParentFileName
        If Not CR.File = "" Then fn = CR.File

        Return fn
    End Function

    ''' <summary>
    ''' Returns False whenever either side resolves to "", so a workbook-level name never matches
    ''' any reference by sheet.
    ''' </summary>
    Public Function MatchSheetName(ByVal CR As XLCellRef) As Boolean
        Dim shn As String = GetSheetName(Me)
        Dim cshn As String = GetSheetName(CR)
        If shn = "" Or cshn = "" Then Return False
        Return (shn = cshn)

    End Function

    Private Function GetSheetName(ByVal R As XLRangeName) As String
        Dim ReturnStr As String = ""
        If TypeOf R.ParentObject Is XLSheet Then
            Dim XLS As XLSheet = CType(R.ParentObject, XLSheet)
            ReturnStr = XLS.SheetName
        End If
        Return ReturnStr

    End Function

    ''' <summary>
    ''' An explicit Sheet wins. Otherwise the sheet comes from the owning cell's sheet, or from the
    ''' sheet of an owning sheet-level name. A reference owned by a workbook-level name, or by
    ''' nothing, resolves to "".
    ''' </summary>
    Private Function GetSheetName(ByVal CR As XLCellRef) As String
        If Not CR.Sheet = "" Then Return CR.Sheet
        If Not CR.Parent Is Nothing AndAlso TypeOf CR.Parent Is XLCell Then
            Dim XLC As XLCell = CType(CR.Parent, XLCell)
            Return XLC.ParentSheet.SheetName
        ElseIf Not CR.Parent Is Nothing AndAlso TypeOf CR.Parent Is XLRangeName Then
            Dim XLR As XLRangeName = CType(CR.Parent, XLRangeName)
            If TypeOf XLR.ParentObject Is XLSheet Then
                Dim XLS As XLSheet = CType(XLR.ParentObject, XLSheet)
                Return XLS.SheetName
            End If
        Else
            Return ""
        End If
        Return ""

    End Function

    ''' <summary>
    ''' A missing counterpart marks the formula as changed with OldValue "&lt;Blank&gt;";
    ''' ConstantChanged is not touched on that path and keeps whatever value it had.
    ''' </summary>
    Public Sub CompareTo(ByVal CompareR As XLRangeName, ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean)

        If CompareR Is Nothing Then
            FormulaChanged = True
            OldValue = "<Blank>"
            Return
        End If

        ' OK Do two checks                            Rel  MF   MS
        FormulaChanged = Not Me.Match(CompareR, False, MatchFiles, MatchSheets, False)
        ConstantChanged = Not Me.Match(CompareR, False, MatchFiles, MatchSheets, True)

        ' And put one value in old value
        If FormulaChanged Or ConstantChanged Then OldValue = CompareR.FormulaString Else OldValue = ""

    End Sub

    Public Property FormulaChanged As Boolean
        Get
            Return lclFormulaChanged
        End Get
        Set(value As Boolean)
            lclFormulaChanged = value
        End Set
    End Property

    Public Property ConstantChanged As Boolean
        Get
            Return lclConstantChanged
        End Get
        Set(value As Boolean)
            lclConstantChanged = value
        End Set
    End Property

    Public Property OldValue As String
        Get
            Return lclOldValue
        End Get
        Set(value As String)
            lclOldValue = value
        End Set
    End Property

    '-------------- Was Inserted - 021614-----------------------

    Public Property wasInserted As Boolean
        Get
            Return lclwasInserted
        End Get
        Set(value As Boolean)
            lclwasInserted = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False whenever R has no formula text, even if this name has none either. Names must
    ''' be equal before the trees are compared.
    ''' </summary>
    Public Function Match(ByVal R As XLRangeName, ByVal Relative As Boolean, ByVal MatchFiles As Boolean, _
                            ByVal MatchSheets As Boolean, ByVal MatchConstants As Boolean) As Boolean


        ' Rangename ->  Value -> CellDef or Can be Constant
        ' expressions we will handle
        ' Kind of does a parameter match without a difference in parameter size (1 difference)

        If R.FormulaString Is Nothing OrElse R.FormulaString = "" Then Return False

        ' First match name and value
        If RangeName <> R.RangeName Then Return False
        If Not MatchObject(Me.FormulaObject, R.FormulaObject, MatchConstants, MatchFiles, MatchSheets) Then Return False

        ' OK
        Return True

    End Function

    ''' <summary>
    ''' Compares two trees node by node. Lists must have the same count and match pairwise in order;
    ''' Expressions must have the same Op and matching parameters. Literals of the same kind match
    ''' regardless of value unless MatchConstants is set. Any pair of unlike kinds falls through to
    ''' False.
    ''' </summary>
    Private Function MatchObject(ByVal Obj1 As Object, ByVal Obj2 As Object, ByVal MatchConstants As Boolean, _
                                        ByVal MatchFiles As Boolean, ByVal MatchSheets As Boolean) As Boolean


        ' Null rule - just shortcircuit - shouldn't ever get here are null because it will never recurse if it is.
        If Obj1 Is Nothing AndAlso Obj2 Is Nothing Then Return True

        If TypeOf Obj1 Is ParameterArray Then
            If TypeOf Obj2 Is ParameterArray Then
                Dim PA1 As ParameterArray = CType(Obj1, ParameterArray)
                Dim PA2 As ParameterArray = CType(Obj2, ParameterArray)

                If PA1.Count = PA2.Count Then
                    For i As Integer = 0 To PA1.Count - 1
                        If Not MatchObject(PA1(i), PA2(i), MatchConstants, MatchFiles, MatchSheets) Then Return False
                    Next i
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        ElseIf TypeOf Obj1 Is Expression Then
            If TypeOf Obj2 Is Expression Then
                Dim E1 As Expression = CType(Obj1, Expression)
                Dim E2 As Expression = CType(Obj2, Expression)
                If E1.Op = E2.Op Then
                    If MatchObject(E1.Parameters, E2.Parameters, MatchConstants, MatchFiles, MatchSheets) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        ElseIf TypeOf Obj1 Is XLCellRef Then
            If TypeOf Obj2 Is XLCellRef Then

                Dim CR1 As XLCellRef = CType(Obj1, XLCellRef)
                Dim CR2 As XLCellRef = CType(Obj2, XLCellRef)

                ' Two references are accepted when either of the two Match calls succeeds; the
                ' calls differ only in their second argument.
                If Not CR1.Match(CR2, False, MatchFiles, MatchSheets, 0, 0) _
                AndAlso Not CR1.Match(CR2, True, MatchFiles, MatchSheets, 0, 0) Then Return False

                Return True


            Else
                Return False
            End If


        ElseIf IsNumeric(Obj1) Then
            ' IsNumeric also accepts numeric strings, so a string such as "5" is handled here as a
            ' number rather than in the String branch.
            If IsNumeric(Obj2) Then

                ' With MatchConstants off, any two numbers match, so =A1+1 and =A1+2 count as the
                ' same formula.
                If MatchConstants Then
                    Dim d1 As Double = CType(Obj1, Double)
                    Dim d2 As Double = CType(Obj2, Double)

                    ' Example: 5 and "5.0" both convert to 5.0 as Doubles and are equal.
                    If d1 = d2 Then Return True Else Return False

                Else
                    ' We are looking at formula - therefore these match
                    Return True
                End If
            Else
                Return False
            End If

        ElseIf TypeOf Obj1 Is Date AndAlso TypeOf Obj2 Is Date Then
            If MatchConstants Then
                Dim D1 As Date = CType(Obj1, Date)
                Dim D2 As Date = CType(Obj2, Date)
                If D1 = D2 Then Return True Else Return False
            Else
                Return True
            End If

        ElseIf TypeOf Obj1 Is String AndAlso TypeOf Obj2 Is String Then

            If MatchConstants Then
                Dim S1 As String = CType(Obj1, String)
                Dim S2 As String = CType(Obj2, String)
                If S1 = S2 Then Return True Else Return False
            Else
                ' just looking at formula. So match
                Return True
            End If

        ElseIf TypeOf Obj1 Is Boolean Then
            If TypeOf Obj2 Is Boolean Then
                If MatchConstants Then
                    Dim b1 As Boolean = CType(Obj1, Boolean)
                    Dim B2 As Boolean = CType(Obj2, Boolean)
                    If b1 = B2 Then Return True Else Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        Else
            Return False

        End If

    End Function


End Class
