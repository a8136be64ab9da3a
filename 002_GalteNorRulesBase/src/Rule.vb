' Holds one rule's text, layout and cached data, and turns the text into a translated object on a
' thread-pool thread. Setting PlainText or adding a cache item sets doTranslate; the next
' TranslatedObject read queues the translation and blocks on a reset event until
' TranslationThreadProc stores the result and signals. Custom serialization stores identity, text,
' indent, comment, timestamp and cache items; the translator, translated object and event start
' fresh.
Imports System.Drawing
Imports GalteNor.RulesBase.Translation
Imports GalteNor.RulesBase.Functions
Imports GalteNor.RulesBase.XL
Imports GalteNor.RulesBase.SQL
Imports System.ComponentModel
Imports System.Threading

<Serializable()> _
Public Class Rule
  Implements System.ICloneable, System.Runtime.Serialization.ISerializable

  ''' <summary>
  ''' Raised by the ID, PlainText, Indent, Comment and ModifiedDate setters and by AddCacheItem, but
  ''' not by the CachedDataArray or Translator setters.
  ''' </summary>
  Public Event RuleModified(ByVal currentRule As Rule)

  Public Sub New()

  End Sub

  Public Sub New(ByVal translator As iTranslator)
    Me.ruleTranslator = translator
  End Sub

#Region "spec members"

  Public Property ID As Guid
    Get
      Return Me.ruleId
    End Get
    Set(value As Guid)
      Me.ruleId = value
      RaiseEvent RuleModified(Me)
    End Set
  End Property

#End Region

  Public ReadOnly Property Text() As String
    Get
      Return TranslatedObject.ToString
    End Get
  End Property

  Public Property PlainText() As String
    Get
      Return rulePlainText
    End Get
    Set(ByVal value As String)
      rulePlainText = value
      ruleTimestamp = Date.Now
      ' Marks the translation stale; it is rebuilt on the next TranslatedObject read.
      Me.doTranslate = True
      RaiseEvent RuleModified(Me)
    End Set
  End Property

  ''' <summary>
  ''' Blocks until translation finishes; a new rule starts with doTranslate True and the event
  ''' unset, so its first read triggers and waits for a translation. A Nothing result comes back as
  ''' SGNull.
  ''' </summary>
  Public ReadOnly Property TranslatedObject() As Object
    Get
      If Me.doTranslate Then
        ' Cleared before queuing so reads during the pending run just wait on the event.
        Me.doTranslate = False
        Me.RefreshAsync()
      End If

      Me.transCompleteEvt.WaitOne()

      If Me.ruleTranslatedObject Is Nothing Then
        Return New SGNull()
      Else
        Return Me.ruleTranslatedObject
      End If
    End Get
  End Property

  Public Property Indent() As Integer
    Get
      Return ruleIndent
    End Get
    Set(ByVal value As Integer)
      ruleIndent = value
      ruleTimestamp = Date.Now
      RaiseEvent RuleModified(Me)
    End Set
  End Property

  Public Property Comment() As String
    Get
      Return ruleComment
    End Get
    Set(ByVal value As String)
      ruleComment = value
      ruleTimestamp = Date.Now
      RaiseEvent RuleModified(Me)
    End Set
  End Property

  Public Property ModifiedDate() As Date
    Get
      Return ruleTimestamp
    End Get
    Set(ByVal value As Date)
      ruleTimestamp = value
      RaiseEvent RuleModified(Me)
    End Set
  End Property

  Public Property CachedDataArray() As CacheDataItem()
    Get
      ' Returns an array copy, so changing it leaves the rule's cache unchanged.
      Return Me.cachedItemList.ToArray()
    End Get
    Set(ByVal value As CacheDataItem())
      ' Replaces the whole cache, Nothing leaving it empty; unlike AddCacheItem it raises no event
      ' and does not mark retranslation.
      Me.cachedItemList.Clear()

      If value Is Nothing = False Then
        Me.cachedItemList.AddRange(value)
      End If
    End Set
  End Property

  <System.Xml.Serialization.XmlIgnore()> _
  Public Property Translator As iTranslator
    Get
      Return Me.ruleTranslator
    End Get
    Set(ByVal value As iTranslator)
      Me.ruleTranslator = value
    End Set
  End Property

  ''' <summary>
  ''' Fields are copied directly, so no events fire and the clone shares the ID. Cache items are
  ''' cloned one by one; the translated object is not copied, so the clone translates on its first
  ''' read.
  ''' </summary>
  Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
    Dim newRule As Rule = New Rule(Me.ruleTranslator)
    newRule.rulePlainText = Me.rulePlainText
    newRule.ruleIndent = Me.ruleIndent
    newRule.ruleComment = Me.ruleComment
    newRule.ruleId = Me.ruleId
    newRule.ruleTimestamp = Me.ruleTimestamp

    Dim cloneList() As CacheDataItem
    Dim sourceList() As CacheDataItem

    sourceList = Me.CachedDataArray
    ReDim cloneList(sourceList.Length - 1)

    For i As Integer = 0 To sourceList.Length - 1
      cloneList(i) = sourceList(i).Clone()
    Next i

    newRule.CachedDataArray = cloneList

    Return newRule
  End Function
  ''' <summary>
  ''' Matches on text, indent, comment and cache items compared pairwise in order; ID and timestamp
  ''' are ignored.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing Then
      Return False
    End If

    If TypeOf (obj) Is Rule = False Then
      Return False
    End If

    Dim otherRule As Rule = CType(obj, Rule)

    If String.Equals(Me.rulePlainText, otherRule.rulePlainText) = False Then
      Return False
    End If

    If Me.ruleIndent <> otherRule.ruleIndent Then
      Return False
    End If

    If String.Equals(Me.ruleComment, otherRule.ruleComment) = False Then
      Return False
    End If

    Dim cache1() As CacheDataItem
    Dim cache2() As CacheDataItem

    cache1 = Me.CachedDataArray
    cache2 = otherRule.CachedDataArray

    If cache1.Length <> cache2.Length Then
      Return False
    End If

    For i As Integer = 0 To cache1.Length - 1
      If Object.Equals(cache1(i), cache2(i)) = False Then
        Return False
      End If
    Next i

    Return True
  End Function

  Public Sub AddCacheItem(ByVal item As CacheDataItem)
    If item Is Nothing Then
      Throw New ArgumentNullException("item")
    End If

    Me.cachedItemList.Add(item)
    ' Forces the next TranslatedObject read to translate again with the new item present.
    Me.doTranslate = True

    RaiseEvent RuleModified(Me)
  End Sub

#Region "Change Tracking"
  Dim rulePlainText As String       'Commands Starting with ' (such as '* or '= 1+1) will display as comments (even though the individual commands may be active)
  Dim ruleIndent As Integer
  Dim ruleComment As String
  Dim ruleTimestamp As Date
  Dim ruleId As Guid = Guid.NewGuid()

#End Region

  Public Overrides Function ToString() As String
    Return Me.rulePlainText
  End Function

  ''' <summary>
  ''' Under ISerializable only what GetObjectData adds is stored; cached items travel explicitly as
  ''' cachedData.
  ''' </summary>
  <NonSerialized()> _
  Private ruleTranslatedObject As Object
  <NonSerialized()> _
  Private ruleTranslator As iTranslator
  <NonSerialized()> _
  Private doTranslate As Boolean = True
  <NonSerialized()> _
  Private transCompleteEvt As ManualResetEvent = New ManualResetEvent(False)
  <NonSerialized()> _
  Private cachedItemList As List(Of CacheDataItem) = New List(Of CacheDataItem)()

  Private Sub PopulateCache()
    Dim RExpr As Expression = GetExcelSQLFunctionCall(TranslatedObject)
    If Not RExpr Is Nothing Then
      Select Case RExpr.OpNo
        Case 453 : AlternateRefreshExcel(RExpr)
        Case 454 : AlternateRefreshSQL(RExpr)
      End Select
    End If
  End Sub
  ''' <summary>
  ''' The translated object must be an Expression whose second parameter is an Expression with
  ''' opcode 454 and two parameters or 453 and five; anything else gives Nothing.
  ''' </summary>
  Private Function GetExcelSQLFunctionCall(ByVal TObject As Object) As Expression
    Dim E As Expression
    Dim io As Object
    If TObject Is Nothing Then Return Nothing
    If Not TypeOf (TObject) Is Expression Then Return Nothing
    E = TObject
    If E.Parameters.Count < 2 Then Return Nothing
    io = E.Parameters.Item(1)
    If Not TypeOf io Is Expression Then Return Nothing
    E = io
    If (E.Op = 454 And E.Parameters.Count = 2) Or
       (E.Op = 453 And E.Parameters.Count = 5) Then
      Return E
    End If
    Return Nothing
  End Function
  Private Sub AlternateRefreshExcel(ByVal EExpr As Expression)
  End Sub
  Private Sub AlternateRefreshSQL(ByVal RExpr As Expression)
    'Speed-up work-around stand-in for the problem that we don't know what the cache key will be.
    Dim ConnectionString As Object = RExpr.Parameters.Item(0)
    Dim SQLString As Object = RExpr.Parameters.Item(1)
    Dim CI As CacheDataItem
    Dim SQLR As SQLReader
    SQLR = New SQLReader(ConnectionString, SQLString)
    CI = SQLR.CacheData
    If CI Is Nothing = False Then
      ' The fetched item replaces the first cache entry, or becomes the only one when the cache is
      ' empty.
      If Me.cachedItemList.Count = 0 Then Me.cachedItemList.Add(CI) Else Me.cachedItemList(0) = CI
    Else
      If SQLR.hasError Then
      End If
    End If

  End Sub

  Private Sub TranslationThreadProc(ByVal store As Object)
    Try
      ' Puts this rule in the thread's call context under the name Rule, where code called by the
      ' translator on this thread can read it.
      System.Runtime.Remoting.Messaging.CallContext.SetData("Rule", Me)

      ' Text starting with an apostrophe is kept untranslated. Empty or Nothing text makes this
      ' throw and, like any translation failure, ends in SGError.
      If Me.rulePlainText.Substring(0, 1) = "'" Then
        Me.ruleTranslatedObject = Me.rulePlainText
      Else
        Me.ruleTranslatedObject = Me.ruleTranslator.TranslateAssignment(Me.rulePlainText)
      End If

      System.Runtime.Remoting.Messaging.CallContext.FreeNamedDataSlot("Rule")

    Catch ex As Exception
      Me.ruleTranslatedObject = New SGError(SGError.ErrorType.ErrorUnknown, "", store)
    Finally
      ' Signalled in every case so readers blocked in TranslatedObject are released, even after a
      ' failure.
      Me.transCompleteEvt.Set()
    End Try
  End Sub

  Public Sub RefreshAsync()
    ' Reset before queuing so readers wait for this run instead of seeing an earlier result.
    Me.transCompleteEvt.Reset()
    ThreadPool.QueueUserWorkItem(AddressOf TranslationThreadProc)

  End Sub

  Public Sub Refresh()
    Me.TranslationThreadProc(Nothing)
  End Sub

#Region "Serialization"

#Region "Custom Serialization"

  ''' <summary>
  ''' Field initializers run before this body, so cachedItemList and an unset event exist and
  ''' doTranslate is True. The translator is not stored, so translating before Translator is set
  ''' ends in SGError.
  ''' </summary>
  Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    Me.ruleId = CType(info.GetValue("ruleId", GetType(Guid)), Guid)
    Me.rulePlainText = info.GetString("rulePlainText")
    Me.ruleIndent = info.GetInt32("ruleIndent")
    Me.ruleComment = info.GetString("ruleComment")
    Me.ruleTimestamp = info.GetDateTime("ruleTimestamp")
    Me.CachedDataArray = CType(info.GetValue("cachedData", GetType(CacheDataItem())), CacheDataItem())
  End Sub

  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    info.AddValue("ruleId", Me.ruleId)
    info.AddValue("rulePlainText", Me.rulePlainText)
    info.AddValue("ruleIndent", Me.ruleIndent)
    info.AddValue("ruleComment", Me.ruleComment)
    info.AddValue("ruleTimestamp", Me.ruleTimestamp)
    info.AddValue("cachedData", Me.CachedDataArray)
  End Sub

#End Region

#End Region
End Class
