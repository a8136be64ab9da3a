' Tracks which cacheable function calls rules have asked for, answers them from each rule's own
' cached data, and fills misses in a later batch pass. Query records every cacheable request in
' queryList and searches the requesting rule's cache. On a miss it adds the expression and rule to
' flaggedQuery. Refresh takes a snapshot of the flagged expressions, resolves their parameters
' through an evaluator, runs each function once, gives the result to every rule that asked, and
' unflags the expression. Each dictionary is locked on itself.
Imports System.Threading
Imports GalteNor.RulesBase.Evaluation
Imports GalteNor.RulesBase.Functions

Namespace Caching

  Public Class RuleCacheManager
    ''' <summary>
    ''' Shared instance created once; the public constructor still allows separate managers with
    ''' their own dictionaries.
    ''' </summary>
    Private Shared defaultInstanceObj As RuleCacheManager = New RuleCacheManager()

    Public Shared ReadOnly Property DefaultInstance() As RuleCacheManager
      Get
        Return defaultInstanceObj
      End Get
    End Property

    ''' <summary>
    ''' Expressions that missed the asking rule's cache, each with the distinct rules that asked; an
    ''' entry leaves once a result exists.
    ''' </summary>
    Private flaggedQuery As Dictionary(Of Expression, IList(Of Rule))
    ''' <summary>
    ''' Every cacheable expression passed to Query with its distinct requesting rules; keys match by
    ''' Expression's own equality.
    ''' </summary>
    Private queryList As Dictionary(Of Expression, IList(Of Rule))

    Public Sub New()
      flaggedQuery = New Dictionary(Of Expression, IList(Of Rule))()
      queryList = New Dictionary(Of Expression, IList(Of Rule))()
    End Sub

    Public ReadOnly Property FlaggedQueries() As Expression()
      Get
        ' Copies the keys under the lock so callers get a snapshot; with no entries, ReDim to -1
        ' yields an empty array, not Nothing.
        Monitor.Enter(flaggedQuery)
        Dim exprs() As Expression
        ReDim exprs(flaggedQuery.Count - 1)
        flaggedQuery.Keys.CopyTo(exprs, 0)
        Monitor.Exit(flaggedQuery)

        Return exprs
      End Get
    End Property

    Public Sub ClearFlaggedList()
      SyncLock flaggedQuery
        flaggedQuery.Clear()
      End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the cached result, or Nothing when the function is unknown, not cacheable, or not
    ''' yet cached for this rule; only the last case flags the expression.
    ''' </summary>
    Public Function Query(ByVal expr As Expression, _
                                ByVal requestingRule As Rule) As ParameterArray
      If expr Is Nothing Then Throw New ArgumentNullException("expr")
      If requestingRule Is Nothing Then Throw New ArgumentNullException("requestingRule")

      Dim ruleFuncObj As IRuleFunction = FunctionFactory.GetFunctionByName(expr.Op)
      If Not ruleFuncObj Is Nothing AndAlso ruleFuncObj.Cache Then

        Monitor.Enter(queryList)
        If Not queryList.ContainsKey(expr) Then
          queryList.Add(expr, New List(Of Rule)(New Rule() {requestingRule}))
        ElseIf Not queryList(expr).Contains(requestingRule) Then
          queryList(expr).Add(requestingRule)
        End If
        Monitor.Exit(queryList)

        ' Without an evaluator the raw parameters go straight to the function; a Nothing result
        ' skips the lookup and goes to flagging.
        Dim paramInfo As IRuleFunctionParameterInfo = Me.ResolveFunctionParameters(ruleFuncObj, expr.Parameters)

        If Not paramInfo Is Nothing Then
          Dim cacheKey As String = ruleFuncObj.GenerateCacheKey(paramInfo)
          ' Only this rule's own cache counts, even if another rule holds the same key.
          Dim cacheData() As CacheDataItemValue = Me.SearchRuleCache(requestingRule, cacheKey)

          If Not cacheData Is Nothing AndAlso cacheData.Length > 0 Then
            Return cacheData(0).ValueArray
          End If
        End If

        ' Example: R1 misses on E, giving E -> [R1]; R2 then misses, giving E -> [R1, R2], so
        ' Refresh executes E once for both.
        Monitor.Enter(flaggedQuery)
        If Not flaggedQuery.ContainsKey(expr) Then
          flaggedQuery.Add(expr, New List(Of Rule)(New Rule() {requestingRule}))
        ElseIf Not flaggedQuery(expr).Contains(requestingRule) Then
          flaggedQuery(expr).Add(requestingRule)
        End If

        Monitor.Exit(flaggedQuery)
      End If

      Return Nothing
    End Function


    ''' <summary>
    ''' Expressions whose parameters fail to evaluate, or whose function returns Nothing, stay
    ''' flagged. With evalOnly True nothing executes, so only expressions already cached in their
    ''' first rule are unflagged.
    ''' </summary>
    Public Sub Refresh(ByVal eval As IEvaluator, ByVal evalOnly As Boolean)
      Dim queries() As Expression

      ' Keys are copied first so the lock is not held while functions run.
      Monitor.Enter(flaggedQuery)
      ReDim queries(flaggedQuery.Count - 1)
      flaggedQuery.Keys.CopyTo(queries, 0)
      Monitor.Exit(flaggedQuery)

      For i As Integer = 0 To queries.Length - 1
        Dim funcObj As IRuleFunction = FunctionFactory.GetFunctionByName(queries(i).Op)
        Dim paramInfo As IRuleFunctionParameterInfo = Me.ResolveFunctionParameters(funcObj, queries(i).Parameters, eval)

        If Not paramInfo Is Nothing Then
          Monitor.Enter(flaggedQuery)

          Dim requestingRules As IList(Of Rule) = Nothing

          flaggedQuery.TryGetValue(queries(i), requestingRules)

          Monitor.Exit(flaggedQuery)
          ' The entry may have been removed since the keys were copied.
          If requestingRules Is Nothing Then Continue For

          Dim key As String = funcObj.GenerateCacheKey(paramInfo)
          Dim cache() As CacheDataItemValue = Me.SearchRuleCache(requestingRules(0), key)

          Dim cacheFound As Boolean = False

          If Not cache Is Nothing AndAlso cache.Length > 0 Then
            cacheFound = True
          Else
            If Not evalOnly Then
              Dim data As CacheDataItemValue() = Nothing
              Dim param As ParameterArray = funcObj.Execute(paramInfo, requestingRules(0).Translator)

              If param Is Nothing = False Then
                data = New CacheDataItemValue(0) {}
                data(0) = New CacheDataItemValue()
                data(0).ValueArray = param

                Dim item As CacheDataItem = New CacheDataItem()

                item.CacheKey = funcObj.GenerateCacheKey(paramInfo)
                item.CacheData = data

                For j As Integer = 0 To requestingRules.Count - 1
                  ' The same CacheDataItem instance goes to every requesting rule, and
                  ' AddCacheItem marks each for retranslation.
                  requestingRules(j).AddCacheItem(item)
                Next j

                cacheFound = True

              End If

            End If
          End If

          If cacheFound Then
            SyncLock flaggedQuery
              flaggedQuery.Remove(queries(i))
            End SyncLock
          End If

        End If
      Next i

    End Sub

    Public Function FindExpressionRule(ByVal expr As Expression) As Rule
      Monitor.Enter(Me.queryList)

      Dim expressionList As IList(Of Rule) = Nothing

      If queryList.TryGetValue(expr, expressionList) Then
        Monitor.Exit(Me.queryList)
        Return expressionList(0)
      End If

      Monitor.Exit(Me.queryList)

      Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan returning the data of the first item whose key matches by ordinal comparison, or
    ''' Nothing.
    ''' </summary>
    Private Function SearchRuleCache(ByVal ruleObject As Rule, _
                                                ByVal cachedDataKey As String) As CacheDataItemValue()

      Dim cachedList() As CacheDataItem = ruleObject.CachedDataArray

      For i As Integer = 0 To cachedList.Length - 1
        If String.Equals(cachedList(i).CacheKey, cachedDataKey) Then
          Return cachedList(i).CacheData
        End If
      Next i

      Return Nothing

    End Function

    ''' <summary>
    ''' With an evaluator, the whole array is evaluated and must return a ParameterArray of equal
    ''' length, else Nothing; e.g. two parameters giving a two-item array pass, a scalar fails.
    ''' </summary>
    Private Function ResolveFunctionParameters(ByVal funcObj As IRuleFunction,
                                               ByVal params As ParameterArray,
                                               Optional ByVal eval As IEvaluator = Nothing) As IRuleFunctionParameterInfo


      If Not eval Is Nothing Then
        Dim evalDT As Object = eval.Evaluate(params)

        If evalDT Is Nothing OrElse Not TypeOf (evalDT) Is ParameterArray OrElse CType(evalDT, ParameterArray).Count <> params.Count Then
          Return Nothing
        End If

        params = CType(evalDT, ParameterArray)
      End If

      ' Try to Resolve the Expressions.
      Return funcObj.ProcessRawParameters(params.ToArray())

    End Function

  End Class

End Namespace
