Imports GalteNor.RulesBase
Imports GalteNor.RulesBase.Caching
Imports GalteNor.RulesBase.Translation
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' A caller's translator: "name = value" becomes an "=" Expression, a number stays a number and
''' any other text a Variable.
''' </summary>
Public Class TestTranslator
    Implements iTranslator
    ''' <summary>
    ''' Splits on every "=", so only text with exactly one "=" becomes an assignment: "x = 5" gives
    ''' an "=" Expression of Variable "x" and 5.0, while text with no "=" or several of them goes
    ''' whole to TranslateExpression.
    ''' </summary>
    Public Function TranslateAssignment(ByVal T As String) As Object Implements iTranslator.TranslateAssignment
        Dim Parts() As String = T.Split("="c)
        If Parts.Length = 2 Then Return New Expression("=", New Variable(Parts(0).Trim), TranslateExpression(Parts(1).Trim))
        Return TranslateExpression(T)
    End Function
    ''' <summary>
    ''' Only the two pieces around the first "*" are used, so "d * 2" becomes a "*" Expression of
    ''' Variable "d" and 2.0, while in "a * b * c" the part after the second "*" is dropped.
    ''' </summary>
    Public Function TranslateExpression(ByVal T As String) As Object Implements iTranslator.TranslateExpression
        If T.Contains("*") Then Return New Expression("*", TranslateExpression(T.Split("*"c)(0).Trim), TranslateExpression(T.Split("*"c)(1).Trim))
        Dim D As Double
        ' Numbers parse with the invariant culture, so "2.5" reads the same under any locale; text
        ' that fails to parse, such as "x", becomes a Variable.
        If Double.TryParse(T, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, D) Then Return D
        Return New Variable(T)
    End Function
    ''' <summary>
    ''' Returns the text unchanged, so no operator rewriting happens before translation.
    ''' </summary>
    Public Function ReplaceOperators(ByVal T As String) As String Implements iTranslator.ReplaceOperators
        Return T
    End Function
End Class

''' <summary>
''' Every test builds its own objects, and the class has no fields, so the tests share no state and
''' can run in any order.
''' </summary>
Public Class RulesBaseTests

    <Fact>
    Public Sub ExpressionTextForEachOperatorForm()
        Dim A As New Variable("a"), B As New Variable("b"), C As New Variable("c")
        ' Infix operators wrap all their parameters in one pair of brackets joined by the
        ' operator; "union" prints as "|", "repeat" as "by", and SUM joins its parameters with
        ' "•".
        Assert.Equal("(a + b + c)", New Expression("+", A, B, C).ToString)
        Assert.Equal("(a AND b)", New Expression("AND", A, B).ToString)
        Assert.Equal("(a | b)", New Expression("union", A, B).ToString)
        Assert.Equal("(if a then b else c)", New Expression("if", A, B, C).ToString)
        ' "if" and "If" give the same form, so the operator name is matched regardless of case
        ' here; with two parameters the else part is left out.
        Assert.Equal("(if a then b)", New Expression("If", A, B).ToString)
        Assert.Equal("(a between b and c)", New Expression("between", A, B, C).ToString)
        Assert.Equal("(a thru b)", New Expression("thru", A, B).ToString)
        Assert.Equal("(a by b)", New Expression("repeat", A, B).ToString)
        Assert.Equal("SUM(a • b)", New Expression("SUM", A, B).ToString)
        ' A single parameter under "-" prints as negation, "-(a)", not as a subtraction.
        Assert.Equal("-(a)", New Expression("-", A).ToString)
        ' "by" with one parameter falls back to the call form.
        Assert.Equal("by(a)", New Expression("by", A).ToString)
        ' Builds a = (if c then (b = 1)); ExplicitRight then yields an Expression whose
        ' ExplicitLeft is b, the target of the "=" nested inside the "if".
        Dim Assign As New Expression("=", A, New Expression("if", C, New Expression("=", B, 1.0)))
        Assert.Equal(A, Assign.ExplicitLeft)
        Assert.Equal(B, CType(Assign.ExplicitRight, Expression).ExplicitLeft)
        ' A known function name maps to its operator number, 453 for "Excel", and any name that is
        ' not known maps to 0.
        Assert.Equal(453, New Expression("Excel").OpNo)
        Assert.Equal(0, New Expression("unknownfn").OpNo)
    End Sub

    <Fact>
    Public Sub ParameterArrayTypesDimensionsAndCopies()
        ' Integer 1 and Double 2.5 together still count as Numeric, so different number types
        ' share one subtype.
        Dim Flat As New ParameterArray From {1, 2.5}
        Assert.Equal(ParameterArray.SubTypeValue.Numeric, Flat.SubType)
        Assert.Equal(ParameterArray.SubTypeValue.Mixed, New ParameterArray From {"a", 1}.SubType)
        Dim Grid As New ParameterArray From {New ParameterArray From {1, 2, 3}, New ParameterArray From {4.0, 5, 6}}
        ' Dimension reads "{rows • columns}": two rows of three items give "{2 • 3}".
        Assert.Equal("{2 • 3}", Grid.Dimension)
        Dim Ragged As New ParameterArray From {New ParameterArray From {1, 2}, New ParameterArray From {3}}
        ' When the rows differ in length, 2 and 1 here, the column count comes out as 0.
        Assert.Equal("{2 • 0}", Ragged.Dimension)
        ' Clone copies the nested rows as well, so the copy first compares equal by value but
        ' holds different row objects.
        Dim Copy As ParameterArray = Grid.Clone
        Assert.Equal(Grid, Copy)
        Assert.NotSame(Grid(0), Copy(0))
        ' Setting 9 in the copy's first row leaves Grid as it was, so the two now differ.
        CType(Copy(0), ParameterArray)(0) = 9
        Assert.NotEqual(Grid, Copy)
    End Sub

    <Fact>
    Public Sub ANumberAfterAMixOfTypesLeavesItMixed()
        ' Once a string has made the array Mixed, a later number does not turn it back to Numeric.
        Assert.Equal(ParameterArray.SubTypeValue.Mixed, New ParameterArray From {1, "x", 2}.SubType)
    End Sub

    <Fact>
    Public Sub ACallWithNoParametersReadsAsEmptyBrackets()
        Assert.Equal("NOW()", New Expression("NOW").ToString)
    End Sub

    <Fact>
    Public Sub DeepMatchComparesNumbersByValueAndArraysByItem()
        ' Two Nothing values match, but Nothing against a value does not; 2 and 2.0 match because
        ' numbers compare by value, while the string "2" never matches the number 2.
        Assert.True(AssortedRoutines.SGMatch2(Nothing, Nothing))
        Assert.False(AssortedRoutines.SGMatch2(Nothing, 1))
        Assert.True(AssortedRoutines.SGMatch2(2, 2.0))
        Assert.False(AssortedRoutines.SGMatch2("2", 2))
        ' Arrays match item by item, so Integer 1 and Long 1 match, as do two Variables with the
        ' same name; arrays of different lengths do not match.
        Assert.True(AssortedRoutines.SGMatch2(New ParameterArray From {1, New Variable("x")}, New ParameterArray From {1L, New Variable("x")}))
        Assert.False(AssortedRoutines.SGMatch2(New ParameterArray From {1}, New ParameterArray From {1, 2}))
    End Sub

    ''' <summary>
    ''' Each rule gets a TestTranslator, so setting PlainText makes Text and TranslatedObject come
    ''' from the translator defined above.
    ''' </summary>
    Private Function MakeRule(ByVal Text As String) As Rule
        Dim R As New Rule(New TestTranslator)
        R.PlainText = Text
        Return R
    End Function

    <Fact>
    Public Sub RuleTranslatesThroughTheCallersTranslator()
        Dim R As Rule = MakeRule("x = 5")
        ' Text gives the translated form, "(x = 5)", rather than the plain text as typed.
        Assert.Equal("(x = 5)", R.Text)
        Dim E As Expression = R.TranslatedObject
        Assert.Equal(New Variable("x"), E.ExplicitLeft)
        ' A line starting with a quote gives back the same text.
        Assert.Equal("'note", MakeRule("'note").Text)
        ' A rule with no translator ends as an error value instead of throwing.
        Dim Bare As New Rule With {.PlainText = "x = 1"}
        Assert.IsType(Of SGError)(Bare.TranslatedObject)
    End Sub

    <Fact>
    Public Sub RuleSetDifferenceAppliesBackAndRaisesEvents()
        Dim A As Rule = MakeRule("a = 1"), B As Rule = MakeRule("b = 2"), C As Rule = MakeRule("c = 3")
        Dim Older As New RuleSet
        Older.Add(A) : Older.Add(B)
        ' Newer starts as a clone of Older and is then edited: A removed, C added and B's text
        ' changed, with ConnectRuleEvents called on the clone before the edits.
        Dim Newer As RuleSet = Older.Clone
        Newer.ConnectRuleEvents()
        Newer.RemoveAt(0)
        Newer.Add(C)
        Newer(0).PlainText = "b = 20"
        ' The changes come in the order delete, modify, add, as the assertion shows.
        Dim Changes() As RuleVersionInfo = Newer.Difference(Older)
        Assert.Equal({RuleVersionInfo.ChangeType.Delete, RuleVersionInfo.ChangeType.Modify, RuleVersionInfo.ChangeType.Add},
                     Changes.Select(Function(V) V.Type).ToArray)
        ' Applying the difference to the newer set brings back the older one.
        Dim Events As New List(Of String)
        AddHandler Newer.RuleAdded, Sub(S, R) Events.Add("added " & R.PlainText)
        AddHandler Newer.RuleRemoved, Sub(S, R) Events.Add("removed " & R.PlainText)
        AddHandler Newer.RuleModified, Sub(S, R) Events.Add("modified " & R.PlainText)
        ' Applying the changes re-adds A, removes C and sets B back to "b = 2", raising RuleAdded,
        ' RuleRemoved and RuleModified once for each.
        Newer.ApplyChanges(Changes)
        Assert.Equal({"a = 1", "b = 2"}, Newer.RuleArray.Select(Function(R) R.PlainText).ToArray)
        Assert.Contains("added a = 1", Events)
        Assert.Contains("removed c = 3", Events)
        Assert.Contains("modified b = 2", Events)
        ' After the changes are applied, Newer compares equal to Older.
        Assert.Equal(Older, Newer)
    End Sub

    ''' <summary>
    ''' Builds the rules "a = 1" to "d = 4" in this order, each through MakeRule so that each has a
    ''' translator.
    ''' </summary>
    Private Function FourRules() As RuleSet
        Dim S As New RuleSet
        For Each T As String In {"a = 1", "b = 2", "c = 3", "d = 4"}
            S.Add(MakeRule(T))
        Next
        Return S
    End Function

    <Fact>
    Public Sub ApplyingMovesPutsTheRulesBackInOrder()
        Dim Older As RuleSet = FourRules()
        Dim Newer As RuleSet = Older.Clone
        ' The three moves bring d to the front; Difference must record moves so that applying them
        ' restores a, b, c, d.
        Newer.MoveRule(3, 0)
        Newer.MoveRule(3, 1)
        Newer.MoveRule(3, 2)
        Assert.Equal("d = 4", Newer(0).PlainText)
        Newer.ApplyChanges(Newer.Difference(Older))
        Assert.Equal({"a = 1", "b = 2", "c = 3", "d = 4"}, Newer.RuleArray.Select(Function(R) R.PlainText).ToArray)
    End Sub

    <Fact>
    Public Sub ExplicitDefinitionSearchReadsEveryRule()
        Dim One As New RuleSet
        One.Add(MakeRule("a = 1"))
        ' The search runs on another task and must finish within 5000 ms, so a search that hangs
        ' fails the test instead of blocking it.
        Dim Search As Task(Of Boolean) = Task.Run(Function() One.ExplicitDefinitionExists(New Variable("a")))
        Assert.True(Search.Wait(5000))
        Assert.True(Search.Result)
        Assert.False(One.ExplicitDefinitionExists(New Variable("z")))
        Dim S As RuleSet = FourRules()
        S.Add(MakeRule("e = d * 2"))
        ' The rule "e = d * 2" makes the Expression d * 2 count as found, while z * 2 appears in
        ' no rule.
        Assert.True(S.ExplicitDefinitionExists(New Expression("*", New Variable("d"), 2.0)))
        Assert.False(S.ExplicitDefinitionExists(New Expression("*", New Variable("z"), 2.0)))
    End Sub

    <Fact>
    Public Sub SqlQueriesAreFlaggedUntilTheirCacheHoldsThem()
        Dim Cache As New RuleCacheManager
        Dim R As Rule = MakeRule("q = 1")
        ' A "sql" Expression holds a connection text and a query text; the cache key used below is
        ' the two joined together.
        Dim Query As New Expression("sql", "Provider=None", "select 1")
        ' With nothing cached, Query returns Nothing and flags the query.
        Assert.Null(Cache.Query(Query, R))
        Assert.Contains(Query, Cache.FlaggedQueries)
        ' Checking caches only never runs the query.
        Cache.Refresh(Nothing, True)
        Assert.Contains(Query, Cache.FlaggedQueries)
        Dim Values As New ParameterArray From {1.0, 2.0}
        ' The item's key is the connection text followed by the query text, which lets Query find
        ' it in this rule's cache.
        R.AddCacheItem(New CacheDataItem With {.CacheKey = "Provider=None" & "select 1",
                                               .CacheData = {New CacheDataItemValue With {.ValueArray = Values}}})
        ' Query now returns the cached array; the next Refresh clears the flag, and
        ' FindExpressionRule gives back the rule that holds the cache.
        Assert.Equal(Values, Cache.Query(Query, R))
        Cache.Refresh(Nothing, True)
        Assert.Empty(Cache.FlaggedQueries)
        Assert.Same(R, Cache.FindExpressionRule(Query))
        ' A function the factory does not know is neither cached nor flagged.
        Assert.Null(Cache.Query(New Expression("sum", 1.0), R))
        Assert.Empty(Cache.FlaggedQueries)
    End Sub

    <Fact>
    Public Sub FunctionNamesLookUpBothWays()
        Dim FB As New FunctionBuilder
        ' functionString and the default indexer map between FunctionList values and names in both
        ' directions; an unknown name gives unknown, and excel has an empty name text.
        Assert.Equal("+", FB.functionString(FunctionBuilder.FunctionList.plus))
        Assert.Equal(FunctionBuilder.FunctionList.avg, FB("avg"))
        Assert.Equal(FunctionBuilder.FunctionList.cosine, FB("cosine"))
        Assert.Equal(FunctionBuilder.FunctionList.unknown, FB("nosuchname"))
        Assert.Equal("", FB.functionString(FunctionBuilder.FunctionList.excel))
    End Sub

    <Fact>
    Public Sub StyleDefaultsAndUpgrades()
        Dim K As New SGConstants
        ' A new SGConstants has a white body colour.
        Assert.Equal(Color.White, K.BodyColor)
        Dim V1 As New GridColumnDefinition("x + 1", GridColumnDefinition.GroupingType.CumulativeTotal, New ColumnStyle, False)
        ' toLatest keeps the formula and grouping, the False passed in ends up in Visible, the
        ' width comes out as 90 and a body style is filled in.
        Dim V2 As GridColumnDefinition2 = GridColumnDefinition2.toLatest(V1)
        Assert.Equal("x + 1", V2.Formula)
        Assert.Equal(GridColumnDefinition2.GroupingType.CumulativeTotal, V2.Grouping)
        Assert.False(V2.Visible)
        Assert.Equal(90, V2.ColumnWidth)
        Assert.NotNull(V2.Style.BodyStyle)
        ' An object already at the latest version is returned as the same object.
        Assert.Same(V2, GridColumnDefinition2.toLatest(V2))
        ' Reading a missing registry key gives Nothing instead of throwing.
        Assert.Null(RegistryFunctions.Read("SOFTWARE\NoSuchKeyForTests"))
    End Sub

    <Fact>
    Public Sub StylesCompareAndCopyByValue()
        ' Unset names, formats and fonts compare without throwing.
        Assert.Equal(New ColumnStyle, New ColumnStyle)
        ' A CellStyle with nothing set gives Nothing from ToFormat.
        Assert.Null(New CellStyle().ToFormat)
        Dim Named As New ColumnStyle With {.StyleName = "Body"}
        ' A ColumnStyle prints as its StyleName.
        Assert.Equal("Body", CObj(Named).ToString)
        Dim Turned As New CellStyle With {.AxisRotate = True, .LeftBorder = 1, .TopBorder = 2, .RightBorder = 3, .BottomBorder = 4}
        ' The clone keeps the rotation and all four borders, so it compares equal to the original.
        Assert.Equal(Turned, Turned.Clone)
        Dim A As New CellStyle2, B As New CellStyle2
        A.BorderAdd(RBBorder.DirectionEnum.Top, New RBLineStyle(1, Color.Red, 0, 0, 0))
        B.BorderAdd(RBBorder.DirectionEnum.Top, New RBLineStyle(1, Color.Red, 0, 0, 0))
        ' Two CellStyle2 objects with the same top border line compare equal; replacing B's top
        ' border with a different line makes them differ.
        Assert.Equal(A, B)
        B.BorderReplace(RBBorder.DirectionEnum.Top, New RBLineStyle(2, Color.Red, 0, 0, 0))
        Assert.NotEqual(A, B)
    End Sub

    <Fact>
    Public Sub BehavioursOfARuleAreReplacedAndDeletedTogether()
        Dim Empty As New RulesBase
        ' ReplaceRule on an empty RulesBase with a Guid it does not hold must not throw.
        Empty.ReplaceRule(Guid.NewGuid, New Expression("+", 1.0, 2.0))
        Dim First As Guid = Guid.NewGuid, Second As Guid = Guid.NewGuid
        Dim RB As New RulesBase
        ' Behaviours are tied to the Guid of their source rule: two are added under First and one
        ' under Second.
        RB.Add(New Expression("+", 1.0, 2.0), First)
        RB.Add(New Expression("+", 3.0, 4.0), First)
        RB.Add(New Expression("+", 5.0, 6.0), Second)
        Dim Other As New Expression("-", 1.0, 2.0)
        ' ReplaceRule puts the same Other object in place of every behaviour of First, as both
        ' index 0 and index 1 show.
        RB.ReplaceRule(First, Other)
        Assert.Same(Other, RB(0))
        Assert.Same(Other, RB(1))
        ' DeleteRule removes both of First's entries, leaving only Second's, now at index 0.
        RB.DeleteRule(First)
        Assert.Equal(1, RB.Count)
        Assert.Equal(Second, RB.SourceRule(0))
    End Sub

    <Fact>
    Public Sub CacheItemsAndVariablesCopyAndHashByValue()
        Dim Bare As New CacheDataItem With {.CacheKey = "k"}
        ' An item with only a key set clones to an equal item.
        Assert.Equal(Bare, Bare.Clone)
        ' Two Variables with the same name hash and compare equal, so a HashSet finds an entry
        ' through a new object with that name.
        Assert.True(New HashSet(Of Variable) From {New Variable("a")}.Contains(New Variable("a")))
    End Sub
End Class
