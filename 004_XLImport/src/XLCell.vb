' Wraps one spreadsheet cell so it can be shown, inspected and compared with another version of
' the same sheet. A cell is built from an XMLCell: its formula text is translated into a tree of
' Expression, ParameterArray, XLCellRef and XLRangeName nodes, and every XLCellRef in that tree
' gets this cell as its Parent. The inspection methods all walk that tree recursively to find
' errors, constants, precedents and references to other sheets or files. Dependents instead asks
' the parent file and caches the answer. CompareTo runs Match twice, once on structure and once on
' values, and stores the outcome in the change flags and OldFormula.
Imports GalteNor.RulesBase

Public Class XLCell
    ''' <summary>
    ''' Position of the cell, built from the row and column with both absolute flags False.
    ''' </summary>
    Dim lclAddress As XLAddress
    ''' <summary>
    ''' Translated formula tree, or Nothing when the formula is empty or did not translate; its
    ''' XLCellRef leaves point back to this cell.
    ''' </summary>
    Dim lclFormula As Object = Nothing
    Dim lclhadErrors As Boolean = False
    Dim lclParent As XLSheet = Nothing
    Dim lclFormulaString As String = ""
    Dim lclisBlank As Boolean = False
    Dim lclData As Object = Nothing
    ''' <summary>
    ''' Cache for Dependents, filled on first call and never refreshed, so later edits elsewhere in
    ''' the workbook are not seen.
    ''' </summary>
    Dim lclDependents As ArrayList = Nothing
    Dim lclisSimilar As Boolean = False
    Dim lclConstantChanged As Boolean = False
    Dim lclFormulaChanged As Boolean = False
    Dim lclOldFormula As String = ""
    ''' <summary>
    ''' Only stored and read through wasInserted and wasDeleted; nothing else in this class reads
    ''' it.
    ''' </summary>
    Dim lclwasInserted As Integer = 0
    Dim lclwasDeleted As Integer = 0

    ''' <summary>
    ''' Makes an empty cell at a given position. Data is "" and no formula is set, but isBlank keeps
    ''' its default of False.
    ''' </summary>
    Public Sub New(ByVal _Parent As XLSheet, ByVal _Row As Integer, ByVal _Col As Integer)
        lclParent = _Parent
        lclAddress = New XLAddress(_Row, False, _Col, False)
        lclFormulaString = ""
        lclFormula = Nothing
        lclData = ""
    End Sub

    ''' <summary>
    ''' Order matters: the formula text and Data must be stored before isBlank is worked out,
    ''' because that step reads them through FormulaString and Data.
    ''' </summary>
    Public Sub New(ByVal XMLCell As XMLCell, ByVal _Parent As XLSheet, ByRef Translator As FormulaTranslator)
        ParentSheet = _Parent
        lclAddress = New XLAddress(CInt(XMLCell.RowIndex), False, CInt(XMLCell.ColIndex), False)
        lclFormulaString = XMLCell.Formula
        lclFormula = TranslatetoObject(lclFormulaString, Translator)
        ' A Nothing value leaves lclData as Nothing rather than "".
        If Not XMLCell.Value Is Nothing Then
            lclData = XMLCell.Value
        End If
        ' Each If gives 0 when that part has content and 1 when it is empty, and the integers are
        ' combined with And. The cell is blank only when both are 1. For example, formula "" and
        ' value "  " give 1 And 1, so True, while value "5" gives 0, so False.
        lclisBlank = If(Not FormulaString Is Nothing AndAlso Not FormulaString = "", 0, 1) And If(Not Data Is Nothing AndAlso Not Data.ToString.Replace(" ", "") = "", 0, 1)
    End Sub

    ''' <summary>
    ''' Translates the formula text and then links every cell reference in the result to this cell.
    ''' If the translator reports errors after this call, hadErrors is set, and nothing in this
    ''' class ever clears it.
    ''' </summary>
    Private Function TranslatetoObject(Formula As String, Trans As FormulaTranslator) As Object
        Dim Res As Object = Trans.TranslateExpression(Formula)
        If Trans.hadErrors Then
            lclhadErrors = True
        End If
        Return PopulateParent(Res)
    End Function

    Public ReadOnly Property hadErrors As Boolean
        Get
            Return lclhadErrors
        End Get
    End Property

    Public Property Address As XLAddress
        Get
            Return lclAddress
        End Get
        Set(value As XLAddress)
            lclAddress = value
        End Set
    End Property

    Public Property ParentSheet As XLSheet
        Get
            Return lclParent
        End Get
        Set(value As XLSheet)
            lclParent = value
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

    ''' <summary>
    ''' Readable form of the cell for reports. Blank cells give "&lt;Blank&gt;". Otherwise the
    ''' formula tree is shown if there is one, else the constant.
    ''' </summary>
    Public ReadOnly Property DisplayFormula As String
        Get
            If isBlank Then Return "<Blank>"
            If lclFormula Is Nothing Then
                Return DisplayObject(lclData)
            Else
                Return DisplayObject(lclFormula)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Renders a node recursively. Strings are wrapped in single quotes and cell references use
    ''' their A1 address. For example, an array holding 1 and "a" becomes "{1, 'a'}".
    ''' </summary>
    Private Function DisplayObject(Obj As Object) As String
        If TypeOf (Obj) Is Expression Then
            With DirectCast(Obj, Expression)
                ' Builds a copy of the Expression whose parameters are already display strings, so
                ' Expression.ToString formats readable children instead of raw nodes.
                Dim Exp As New Expression
                Exp.Op = .Op
                For i = 0 To .Parameters.Count - 1
                    Exp.Parameters.Add(DisplayObject(.Parameters(i)))
                Next
                Return Exp.ToString
            End With
        ElseIf TypeOf (Obj) Is ParameterArray Then
            With DirectCast(Obj, ParameterArray)
                Dim Str As String = "{"
                For i = 0 To .Count - 1
                    Str = Str & DisplayObject(.Item(i)) & ", "
                Next
                ' Drops the trailing ", " from the last item. An empty array skips this and
                ' becomes "{}".
                If .Count > 0 Then
                    Str = Str.Substring(0, Str.Length - 2)
                End If
                Str = Str & "}"
                Return Str
            End With
        ElseIf TypeOf (Obj) Is XLCellRef Then
            With DirectCast(Obj, XLCellRef)
                Return .AddressStringA1
            End With
        ElseIf TypeOf Obj Is XLRangeName Then
            With DirectCast(Obj, XLRangeName)
                Return .RangeName
            End With
        ElseIf TypeOf Obj Is Date Then
            Return Obj.ToString
        ElseIf TypeOf Obj Is String Then
            Return "'" & Obj & "'"
        Else
            Return Obj.ToString
        End If

    End Function

    Public ReadOnly Property isBlank As Boolean
        Get
            Return lclisBlank
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy of the tree. New ParameterArray and Expression containers are built, but
    ''' XLCellRef leaves are the same objects, changed in place so that their Parent is this cell.
    ''' Any other leaf is returned as it is.
    ''' </summary>
    Private Function PopulateParent(obj As Object) As Object
        If TypeOf (obj) Is ParameterArray Then
            With DirectCast(obj, ParameterArray)
                Dim newparray As New ParameterArray
                For i = 0 To .Count - 1
                    newparray.Add(PopulateParent(.Item(i)))
                Next
                Return newparray
            End With
        ElseIf TypeOf (obj) Is Expression Then
            With DirectCast(obj, Expression)
                Dim newExpression As New Expression
                newExpression.Op = .Op
                ' Recurses on the parameter collection, so Parameters must be a ParameterArray for
                ' it to be rebuilt rather than passed through unchanged.
                newExpression.Parameters = PopulateParent(.Parameters)
                Return newExpression
            End With
        ElseIf TypeOf (obj) Is XLCellRef Then
            With DirectCast(obj, XLCellRef)
                .Parent = Me
                Return obj
            End With
        Else
            Return obj
        End If
    End Function

    Public ReadOnly Property Data As Object
        Get
            Return lclData
        End Get
    End Property

    ''' <summary>
    ''' A new XLCellRef for this cell is made on every access. The External* methods use it as the
    ''' reference point for file and sheet matching.
    ''' </summary>
    Public ReadOnly Property toCellRef As XLCellRef
        Get
            Dim CR As New XLCellRef
            CR.StartAddress = Address
            CR.Parent = Me
            Return CR
        End Get
    End Property

    ''' <summary>
    ''' Finds the cells that point at this one by asking the parent file with this cell's reference.
    ''' ParentSheet and its ParentFile must be set.
    ''' </summary>
    Public Function Dependents() As ArrayList
        If lclDependents Is Nothing Then
            With ParentSheet.ParentFile
                lclDependents = .FindReferencestoCell(toCellRef)
            End With
        End If
        Return lclDependents
    End Function

    ''' <summary>
    ''' Collects every cell and range-name reference in the formula tree and passes the list through
    ''' CommonFns.UniqueOnly. Nothing is cached, so each call walks the tree again.
    ''' </summary>
    Public Function Precedents() As ArrayList
        Dim alResult As ArrayList
        alResult = GetCellReferences(lclFormula)
        Return CommonFns.UniqueOnly(alResult)
    End Function

    ''' <summary>
    ''' True only when the cell has no precedents and nothing depends on it. Dependents is queried,
    ''' and so cached, only when there are no precedents.
    ''' </summary>
    Public Function isOrphan() As Boolean
        Dim precs As ArrayList = Precedents()
        If precs Is Nothing OrElse precs.Count = 0 Then
            Dim deps As ArrayList = Dependents()
            If deps Is Nothing OrElse deps.Count = 0 Then Return True
        End If
        Return False
    End Function

    Public Function hasExternalFileRef() As Boolean
        Dim FileRefs As ArrayList = ExternalFileRefs()
        If Not FileRefs Is Nothing AndAlso FileRefs.Count > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Gathers the file name of each external reference, skipping empty names, and passes the list
    ''' through UniqueOnly.
    ''' </summary>
    Public Function ExternalFileNames() As ArrayList
        Dim FileNames As New ArrayList
        Dim FileRefs As ArrayList = ExternalFileRefs()
        If Not FileRefs Is Nothing AndAlso FileRefs.Count > 0 Then
            For Each CRef As XLCellRef In FileRefs
                Dim f As String = CRef.File
                If Not f = "" Then
                    FileNames.Add(f)
                End If
            Next
        End If
        Return CommonFns.UniqueOnly(FileNames)
    End Function
    ''' <summary>
    ''' Keeps the references whose file does not match this cell's own, using MatchFileName against
    ''' toCellRef.
    ''' </summary>
    Public Function ExternalFileRefs() As ArrayList
        Dim Refs As ArrayList = GetCellReferences(lclFormula)
        Dim Exts As New ArrayList
        If Not Refs Is Nothing AndAlso Refs.Count > 0 Then
            Dim FileName As String = ParentSheet.ParentFile.FileName
            For i As Integer = 0 To Refs.Count - 1
                Dim CR As XLCellRef = Refs.Item(i)
                If Not toCellRef.MatchFileName(CR) Then Exts.Add(CR)
            Next
        End If
        Return CommonFns.UniqueOnly(Exts)
    End Function

    ''' <summary>
    ''' Same pattern as ExternalFileNames, but uses the sheet names of the references from
    ''' ExternalSheetRefs.
    ''' </summary>
    Public Function ExternalSheetNames() As ArrayList
        Dim SheetNames As New ArrayList
        Dim SheetRefs As ArrayList = ExternalSheetRefs()
        If Not SheetRefs Is Nothing AndAlso SheetRefs.Count > 0 Then
            For Each CRef As XLCellRef In SheetRefs
                Dim f As String = CRef.Sheet
                If Not f = "" Then
                    SheetNames.Add(f)
                End If
            Next
        End If
        Return CommonFns.UniqueOnly(SheetNames)
    End Function
    Public Function hasExternalSheetRef() As Boolean
        Dim SheetRefs As ArrayList = ExternalSheetRefs()
        If Not SheetRefs Is Nothing AndAlso SheetRefs.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Keeps the references that are in the same file but on a different sheet. A reference to
    ''' another file is left out here and is counted by ExternalFileRefs instead.
    ''' </summary>
    Public Function ExternalSheetRefs() As ArrayList
        Dim Refs As ArrayList = GetCellReferences(lclFormula)
        Dim Exts As New ArrayList
        If Not Refs Is Nothing AndAlso Refs.Count > 0 Then
            Dim SheetName As String = ParentSheet.SheetName
            For i As Integer = 0 To Refs.Count - 1
                Dim CR As XLCellRef = Refs.Item(i)
                With toCellRef
                    If .MatchFileName(CR) AndAlso Not .MatchSheetName(CR) Then Exts.Add(CR)
                End With
            Next
        End If
        Return CommonFns.UniqueOnly(Exts)
    End Function

    ''' <summary>
    ''' Blank cells never count as errors. Otherwise the formula tree is checked if there is one,
    ''' else the constant.
    ''' </summary>
    Public Function hasError() As Boolean
        If Not isBlank Then
            If Not FormulaObject Is Nothing Then
                Return isError(FormulaObject)
            Else
                Return isError(Data)
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Searches the tree depth first and stops at the first leaf CommonFns.isXLError accepts. An
    ''' Expression is judged only by its parameters, not by its operator.
    ''' </summary>
    Private Function isError(Obj As Object) As Boolean
        If TypeOf (Obj) Is ParameterArray Then
            With DirectCast(Obj, ParameterArray)
                For i = 0 To .Count - 1
                    If isError(.Item(i)) Then Return True
                Next
            End With
            Return False
        ElseIf TypeOf (Obj) Is Expression Then
            With DirectCast(Obj, Expression)
                Return isError(.Parameters)
            End With
        Else
            Return CommonFns.isXLError(Obj)
        End If
    End Function
    ''' <summary>
    ''' Chooses between Data and the formula tree by whether the formula text is empty, not by
    ''' whether FormulaObject is Nothing.
    ''' </summary>
    Public Function hasConstant() As Boolean
        If FormulaString = "" Then
            Return isConstant(Data, True)
        Else
            Return isConstant(FormulaObject, True)
        End If
    End Function
    ''' <summary>
    ''' A string counts as a constant only inside a formula. A text-only cell is top level, so it
    ''' does not count, while a literal such as "abc" inside a function call does. IsNumeric is
    ''' tested first, so a top-level string such as "12" still counts.
    ''' </summary>
    Private Function isConstant(Obj As Object, TopLevel As Boolean) As Boolean
        If Obj Is Nothing Then Return False
        If TypeOf (Obj) Is Expression Then
            With DirectCast(Obj, Expression)
                Return isConstant(.Parameters, False)
            End With
        ElseIf TypeOf (Obj) Is ParameterArray Then
            With DirectCast(Obj, ParameterArray)
                For i = 0 To .Count - 1
                    If isConstant(.Item(i), False) Then Return True
                Next
                Return False
            End With
        ElseIf IsNumeric(Obj) Then
            Return True
        ElseIf TypeOf (Obj) Is Date Then
            Return True
        ElseIf TypeOf (Obj) Is Boolean Then
            Return True
        ElseIf TypeOf (Obj) Is String Then
            If TopLevel Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' When both cells have formulas, only their structure is compared: constants are ignored but
    ''' file and sheet matching stay on. If either formula is empty, the result is True only when
    ''' both cells are blank. Two constant cells with the same value therefore give False.
    ''' </summary>
    Public Function FormulaMatch(C As XLCell) As Boolean
        If FormulaString <> "" AndAlso C.FormulaString <> "" Then
            Return MatchObject(FormulaObject, C.FormulaObject, False, True, True)
        Else
            If isBlank And C.isBlank Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Looks for a reference whose RangeName is not empty and equals Nm.
    ''' </summary>
    Public Function ContainsReferencetoRangeName(Nm As String) As Boolean
        Dim CRefs As ArrayList = GetCellReferences(FormulaObject)
        If Not CRefs Is Nothing AndAlso CRefs.Count > 0 Then
            For Each CR As XLCellRef In CRefs
                If Not CR.RangeName.Equals(String.Empty) AndAlso CR.RangeName = Nm Then Return True
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Without an explicit return the function yields False when there is no formula or no match.
    ''' </summary>
    Public Function ContainsReferencetoCell(Cell As XLCellRef) As Boolean
        If Not FormulaObject Is Nothing AndAlso ContainsCell(Cell, FormulaObject) Then Return True
    End Function
    ''' <summary>
    ''' Walks the tree, and each XLCellRef leaf decides for itself whether it covers MatchCell.
    ''' </summary>
    Private Function ContainsCell(MatchCell As XLCellRef, obj As Object) As Boolean
        If TypeOf (obj) Is ParameterArray Then
            With DirectCast(obj, ParameterArray)
                For i = 0 To .Count - 1
                    If ContainsCell(MatchCell, .Item(i)) Then Return True
                Next
                Return False
            End With
        ElseIf TypeOf (obj) Is Expression Then
            With DirectCast(obj, Expression)
                Return ContainsCell(MatchCell, .Parameters)
            End With
        ElseIf TypeOf (obj) Is XLCellRef Then
            With DirectCast(obj, XLCellRef)
                Return .ContainsCell(MatchCell)
            End With
        End If
        Return False
    End Function
    ''' <summary>
    ''' Flattens the tree into a list of XLCellRef and XLRangeName leaves in depth-first order. Any
    ''' other leaf, or Nothing, adds nothing.
    ''' </summary>
    Private Function GetCellReferences(Obj As Object) As ArrayList
        Dim Results As New ArrayList
        If TypeOf (Obj) Is ParameterArray Then
            With DirectCast(Obj, ParameterArray)
                For i = 0 To .Count - 1
                    Dim TempRes As ArrayList = GetCellReferences(.Item(i))
                    If TempRes.Count > 0 Then
                        Results.AddRange(TempRes)
                    End If
                Next
                Return Results
            End With
        ElseIf TypeOf (Obj) Is Expression Then
            With DirectCast(Obj, Expression)
                Return GetCellReferences(.Parameters)
            End With
        ElseIf TypeOf Obj Is XLRangeName Then
            With DirectCast(Obj, XLRangeName)
                Results.Add(Obj)
                Return Results
            End With
        ElseIf TypeOf (Obj) Is XLCellRef Then
            With DirectCast(Obj, XLCellRef)
                Results.Add(Obj)
                Return Results
            End With
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Records how this cell differs from CompareCell. With no counterpart, the cell is marked as
    ''' having a changed formula, and ConstantChanged is left untouched. When both cells are blank,
    ''' both flags are cleared but OldFormula keeps its earlier value.
    ''' </summary>
    Public Sub CompareTo(CompareCell As XLCell, MatchFiles As Boolean, MatchSheets As Boolean)
        If CompareCell Is Nothing Then
            FormulaChanged = True
            OldFormula = "<Blank>"
            Exit Sub
        End If
        If isBlank And CompareCell.isBlank Then
            FormulaChanged = False
            ConstantChanged = False
            Exit Sub
        End If
        ' The first Match ignores constant values and the second one compares them. The value
        ' check is stricter, so whenever FormulaChanged is True, ConstantChanged is True as well.
        FormulaChanged = (Not Match(CompareCell, False, MatchFiles, MatchSheets, False, False))
        ConstantChanged = (Not Match(CompareCell, False, MatchFiles, MatchSheets, True, False))
        If FormulaChanged Or ConstantChanged Then
            ' If the other cell sits at a different position, its A1 address and "=" go in front
            ' of its display text so that the report shows where the old content came from.
            If Address.Row = CompareCell.Address.Row And Address.Column = CompareCell.Address.Column Then
                OldFormula = CompareCell.DisplayFormula
            Else
                OldFormula = CompareCell.Address.AddressA1 & "=" & CompareCell.DisplayFormula
            End If
        Else
            OldFormula = ""
        End If

    End Sub

    ''' <summary>
    ''' A cell with a formula never matches a cell without one. When neither has a formula, two
    ''' blank cells match, and otherwise their Data values are compared. The Relative and
    ''' MatchStyles arguments are not read here.
    ''' </summary>
    Public Function Match(C As XLCell, Relative As Boolean, MatchFiles As Boolean, MatchSheets As Boolean, MatchConstants As Boolean, MatchStyles As Boolean) As Boolean
        If FormulaString Is Nothing OrElse FormulaString = "" Then
            If C.FormulaString Is Nothing OrElse C.FormulaString = "" Then
                If isBlank And C.isBlank Then Return True
                If Not MatchObject(Data, C.Data, MatchConstants, MatchFiles, MatchSheets) Then Return False
            Else
                Return False
            End If
        Else
            If C.FormulaString Is Nothing OrElse C.FormulaString = "" Then
                Return False
            Else
                If Not MatchObject(FormulaObject, C.FormulaObject, MatchConstants, MatchFiles, MatchSheets) Then Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares two trees node by node. The node kinds must agree, arrays must have equal counts,
    ''' and operators must be equal. Constant values are compared only when MatchConstants is True,
    ''' so with it False the numbers 1 and 2 still match. If only one side is Nothing, no branch
    ''' accepts it and the result is False.
    ''' </summary>
    Private Function MatchObject(Obj1 As Object, Obj2 As Object, MatchConstants As Boolean, MatchFiles As Boolean, MatchSheets As Boolean) As Boolean
        If Obj1 Is Nothing AndAlso Obj2 Is Nothing Then Return True
        If TypeOf (Obj1) Is ParameterArray Then
            If TypeOf (Obj2) Is ParameterArray Then
                With DirectCast(Obj1, ParameterArray)
                    Dim O2 As ParameterArray = Obj2
                    If .Count = O2.Count Then
                        For i = 0 To .Count - 1
                            If Not MatchObject(.Item(i), O2.Item(i), MatchConstants, MatchFiles, MatchSheets) Then Return False
                        Next
                        Return True
                    End If
                    Return False
                End With
            End If
            Return False
        ElseIf TypeOf (Obj1) Is Expression Then
            If TypeOf (Obj2) Is Expression Then
                With DirectCast(Obj1, Expression)
                    Dim O2 As Expression = Obj2
                    If Not .Op = O2.Op OrElse Not MatchObject(.Parameters, O2.Parameters, MatchConstants, MatchFiles, MatchSheets) Then Return False
                    Return True
                End With
            Else
                Return False
            End If
        ElseIf TypeOf (Obj1) Is XLCellRef Then
            If TypeOf (Obj2) Is XLCellRef Then
                With DirectCast(Obj1, XLCellRef)
                    Dim O2 As XLCellRef = Obj2
                    ' Tries XLCellRef.Match with its second argument False and then True, and
                    ' accepts the pair if either call succeeds.
                    If Not .Match(O2, False, MatchFiles, MatchSheets, 0, 0) AndAlso Not .Match(O2, True, MatchFiles, MatchSheets, 0, 0) Then Return False
                    Return True
                End With
            Else
                Return False
            End If
        ElseIf IsNumeric(Obj1) Then
            If IsNumeric(Obj2) Then
                If MatchConstants Then
                    ' Both sides are converted to Double, so numbers of different types can match.
                    ' For example, Integer 3 and Double 3.0 compare equal.
                    Dim O1 As Double = Obj1
                    Dim O2 As Double = Obj2
                    Return O1 = O2
                Else
                    Return True
                End If
            End If
            Return False
        ElseIf TypeOf (Obj1) Is Date Then
            If TypeOf (Obj2) Is Date Then
                If MatchConstants Then
                    Dim O1 As Date = Obj1
                    Dim O2 As Date = Obj2
                    Return Date.Compare(O1, O2) = 0
                Else
                    Return True
                End If
            End If
            Return False
        ElseIf TypeOf (Obj1) Is String Then
            If TypeOf (Obj2) Is String Then
                If MatchConstants Then
                    Dim O1 As String = Obj1
                    Dim O2 As String = Obj2
                    Return O1 = O2
                Else
                    Return True
                End If
            Else
                Return False
            End If
        ElseIf TypeOf (Obj1) Is Boolean Then
            If TypeOf (Obj2) Is Boolean Then
                If MatchConstants Then
                    Dim O1 As Boolean = Obj1
                    Dim O2 As Boolean = Obj2
                    Return O1 = O2
                Else
                    Return True
                End If
            Else
                Return False
            End If

        End If
        Return False
    End Function

    Property isSimilar As Boolean
        Get
            Return lclisSimilar
        End Get
        Set(value As Boolean)
            lclisSimilar = value
        End Set
    End Property

    Property ConstantChanged As Boolean
        Get
            Return lclConstantChanged
        End Get
        Set(value As Boolean)
            lclConstantChanged = value
        End Set
    End Property
    Property FormulaChanged As Boolean
        Get
            Return lclFormulaChanged
        End Get
        Set(value As Boolean)
            lclFormulaChanged = value
        End Set
    End Property
    Property OldFormula As String
        Get
            Return lclOldFormula
        End Get
        Set(value As String)
            lclOldFormula = value
        End Set
    End Property
    Property wasInserted As Integer
        Get
            Return lclwasInserted
        End Get
        Set(value As Integer)
            lclwasInserted = value
        End Set
    End Property
    Property wasDeleted As Integer
        Get
            Return lclwasDeleted
        End Get
        Set(value As Integer)
            lclwasDeleted = value
        End Set
    End Property
End Class
