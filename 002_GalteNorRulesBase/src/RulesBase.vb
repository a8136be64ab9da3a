''' <summary>
''' A set of Behaviors from which: HIP, JPC and DPC can generate a program
''' </summary>
''' <remarks></remarks>
Public Class RulesBase
    ''' <summary>
    ''' The three lists run in parallel. Index i in each refers to the same behaviour, so every add,
    ''' remove and clear must change all three together or later lookups will pair the wrong counts
    ''' and source rules.
    ''' </summary>
    Dim lclRB As IList = New ArrayList(100)
    Dim lclFired As IList = New ArrayList(100)
    Dim lclSrcRule As IList = New ArrayList(100)

    ''' <summary>
    ''' Return the number of active behaviors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return lclRB.Count
        End Get
    End Property

    ''' <summary>
    ''' Treating RulesBase as if it were a 1 dimensional array
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Property Item(ByVal Index As Integer) As Object
        Get
            Item = lclRB.Item(Index)
        End Get
        Set(ByVal Value As Object)
            lclRB.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Return the number of times a rule was fired from 1 behavior specified
    ''' by index
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Fired(ByVal Index As Integer) As Integer
        Get
            Fired = CInt(lclFired.Item(Index))
        End Get
        Set(ByVal Value As Integer)
            lclFired.Item(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Check the rulesource for 1 rule in the set of rules
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SourceRule(ByVal Index As Integer) As Guid
        Get
            Dim tmp = lclSrcRule.Item(Index)
            If tmp Is Nothing Then
                ' Guid is a value type, so Return Nothing gives Guid.Empty here, not a null
                ' reference.
                Return Nothing
            End If
            Return CType(tmp, Guid)
        End Get
        Set(ByVal value As Guid)
            lclSrcRule.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Displays a simple version of RulesBase formated for the Console,
    ''' simply comma delimited behaviors enclosed in { }
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim I As Integer
        Dim lclOut As String = ""

        For I = 0 To lclRB.Count - 1
            lclOut = lclOut & lclRB.Item(I).ToString & ","
        Next I

        ' This drops the trailing comma. Math.Max keeps the length at zero when there are no
        ' behaviours, which gives "{}". For example, behaviours a and b build "a,b," and return
        ' "{a,b}".
        Return "{" & Left(lclOut, Math.Max(Len(lclOut) - 1, 0)) & "}"

    End Function

#Region "Class Methods"


    ''' <summary>
    ''' Adds an expression to the RulesBase CopySetObject at Location Index.
    ''' </summary>
    ''' <param name="P"></param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal P As Expression, ByVal SrcRule As Guid)
        ' Each new behaviour starts with a fired count of 0, and its source rule is stored at the
        ' same index.
        lclRB.Add(P)
        lclFired.Add(0)
        lclSrcRule.Add(SrcRule)
    End Sub

    ''' <summary>
    ''' CopySetObject the Behaviors from the RuiesBase SetObject to this
    ''' RulesBase. After this routine, this RulesBase will have a union of
    ''' Behaviors from here and SetObject.
    ''' </summary>
    ''' <param name="SetObject">the rulesBase object to join with
    ''' this rulesBase object</param>
    ''' <remarks></remarks>
    Public Sub AddSet(ByVal SetObject As RulesBase)
        If SetObject Is Nothing Then Throw New ArgumentNullException("ruleSetObject")

        For i As Integer = 0 To SetObject.Count - 1
            Me.Add(CType(SetObject(i), Expression), SetObject.SourceRule(i))
        Next
    End Sub


    ''' <summary>
    '''Purges all Behaviors added from a particular rule, actually all 
    ''' behaviors will be moved to the right until all behaviors created
    ''' from the desired source rule is exhausted.  This moving will stop
    ''' prematurely if all behaviors were created from SrcRule in a row,
    ''' in which case the rule is assumed to be fully purged: SrcRule can
    ''' not be used again because we check for rulesource assuming that
    ''' behaviors created from the same rule will be stored as a block
    ''' since they were created at the same time.
    ''' </summary>
    ''' <param name="SrcRule">
    ''' The ID of the Initial Rule to use for purging behaviors.</param>
    ''' <remarks></remarks>
    Public Sub DeleteRule(ByVal SrcRule As Guid)
        Dim i As Long

        ' Or and OrElse share precedence and group left to right. On an empty list the count test
        ' ends the loop before Item(i) is read. Otherwise the loop stops at the first matching
        ' source rule or at the last index.
        Do Until i >= lclRB.Count - 1 Or lclSrcRule.Count = 0 OrElse CType(lclSrcRule.Item(i), Guid) = SrcRule
            i = i + 1
        Loop

        ' The loop can also end on the last index without a match, so the match is tested again.
        ' From the first match on, every behaviour of the block made from SrcRule is removed.
        While i < lclSrcRule.Count AndAlso CType(lclSrcRule.Item(i), Guid) = SrcRule
            lclRB.RemoveAt(i)
            lclFired.RemoveAt(i)
            lclSrcRule.RemoveAt(i)
        End While
    End Sub

    ''' <summary>
    ''' Replaces all behaviors made from SrcRule with expression
    ''' represented by ReplaceWith
    ''' </summary>
    ''' <param name="SrcRule">
    ''' This variable contains the Source RuleID, ie. make replacements
    ''' based on the rule this ruleID represents.</param>
    ''' <remarks> This method does NOT set fired to 0!
    '''</remarks>
    Public Sub ReplaceRule(ByVal SrcRule As Guid, ByVal ReplaceWith As Expression)
        Dim i As Long

        ' Every behaviour of the block made from SrcRule is replaced, and their fired counts and
        ' source rules stay as they were. With no behaviours nothing is read.
        Do Until i >= lclRB.Count - 1 OrElse CType(lclSrcRule.Item(i), Guid) = SrcRule
            i = i + 1
        Loop

        While i < lclSrcRule.Count AndAlso CType(lclSrcRule.Item(i), Guid) = SrcRule
            lclRB(i) = ReplaceWith
            i = i + 1
        End While
    End Sub

    ''' <summary>
    ''' Once all Behaviors are set with a negative number representing
    ''' not fired, this function can be used to set them back to zero
    ''' so each Behavior can be tried in Forward, Backward or Generalize
    ''' state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetFired()
        Dim I As Integer
        For I = 0 To lclFired.Count - 1
            ' Only the counts are cleared; behaviours and source rules keep their positions.
            lclFired.Item(I) = 0
        Next
    End Sub

    ''' <summary>
    ''' Initializes the RulesBase object, by clearing all storage arrays
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        lclRB.Clear()
        lclFired.Clear()
        lclSrcRule.Clear()
    End Sub

#End Region

End Class
