''' <summary>
''' A set of rules that represent the rules of the state object in the context
''' of HIP, JPC and DPC. This is the container class that builds the rule and sets
''' all of the rule parameters based on what is done in the solve window steps.
''' </summary>
<Serializable()> _
Public Class RuleSet
    Implements ICloneable
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' The list is always an ArrayList.Synchronized wrapper, because both constructors and the
    ''' RuleArray setter wrap it. The lock covers single calls only, so sequences such as a read
    ''' followed by a remove are not atomic.
    ''' </summary>
    Private ruleObjectList As IList
#Region "Rule Change Management"

#Region "Event Definitions and Class Variables"

    Public Event RuleAdded(ByVal sourceRuleSet As RuleSet, ByVal ruleObject As Rule)
    Public Event RuleModified(ByVal sourceRuleSet As RuleSet, ByVal ruleObject As Rule)
    Public Event RuleRemoved(ByVal sourceRuleSet As RuleSet, ByVal ruleObject As Rule)


#End Region
#End Region

#Region "Insert/Delete Wrapper Methods"
    ''' <summary>
    ''' Adds the given rule to the end of the list and connects it to rule events
    ''' </summary>
    ''' <param name="ruleObject">The rule object to add</param>
    Public Sub Add(ByVal ruleObject As Rule)

        If ruleObject Is Nothing Then Throw New ArgumentNullException("ruleObject")

        ' The handler is attached before the rule is added, so every rule added here forwards
        ' RuleModified to this set. Remove and RemoveAt detach it; without that, the set would
        ' keep raising events for rules it no longer holds.
        AddHandler ruleObject.RuleModified, AddressOf handlerRuleModified

        ruleObjectList.Add(ruleObject)

        RaiseEvent RuleAdded(Me, ruleObject)

    End Sub

    ''' <summary>
    ''' Removes the given rule from the list and disconnected from events
    ''' </summary>
    ''' <param name="ruleObject">The rule object to remove</param>
    ''' <remarks>If the passed rule is not in the collection, there is no error</remarks>
    Public Sub Remove(ByVal ruleObject As Rule)

        If ruleObject Is Nothing Then Throw New ArgumentNullException("ruleObject")

        RemoveHandler ruleObject.RuleModified, AddressOf handlerRuleModified

        ' If the rule is not in the list, nothing is removed, but RuleRemoved is still raised.
        ruleObjectList.Remove(ruleObject)

        RaiseEvent RuleRemoved(Me, ruleObject)

    End Sub

    ''' <summary>
    ''' Removes a rule at the specified index and disconnects it from rule events
    ''' </summary>
    ''' <param name="index">the index of the rule to remove</param>
    Public Sub RemoveAt(ByVal index As Integer)

        Dim ruleObject As Rule

        ' An out-of-range index throws here, before any handler is detached.
        ruleObject = CType(ruleObjectList(index), Rule)

        RemoveHandler ruleObject.RuleModified, AddressOf handlerRuleModified

        ruleObjectList.RemoveAt(index)

        RaiseEvent RuleRemoved(Me, ruleObject)

    End Sub

    ''' <summary>
    ''' Inserts the rule object representing a
    ''' Rule at a given index into the collection and connects to rule events
    ''' </summary>
    ''' <param name="index">the index to add to</param>
    ''' <param name="ruleObject">the rule object to add</param>
    Public Sub Insert(ByVal index As Integer, ByVal ruleObject As Rule)

        If ruleObject Is Nothing Then Throw New ArgumentNullException("ruleObject")

        AddHandler ruleObject.RuleModified, AddressOf handlerRuleModified

        ' An index equal to Count appends the rule.
        ruleObjectList.Insert(index, ruleObject)

        RaiseEvent RuleAdded(Me, ruleObject)
    End Sub

#End Region

    ''' <summary>
    ''' Find a rule object in the collection!
    ''' </summary>
    ''' <param name="ruleObj">Rule object to find</param>
    ''' <returns>the index of the rule or -1 if not found</returns>
    Public Function IndexOf(ByVal ruleObj As Rule) As Integer
        Return ruleObjectList.IndexOf(ruleObj)
    End Function

#Region "Add/Remove Methods"
    ''' <summary>
    ''' Adds all of the rule objects in ruleSetObject to this instance
    ''' </summary>
    ''' <param name="ruleSetObject">The rule set to add to this one</param>
    ''' <remarks>Will throw an ArgumentNullException if ruleSetObject is nothing. Raises RuleAdded
    ''' for each rule added. Adds a handler for the RuleModified event of the rule.</remarks>
    Public Sub AddSet(ByVal ruleSetObject As RuleSet)

        If ruleSetObject Is Nothing Then Throw New ArgumentNullException("ruleSetObject")

        For i As Integer = 0 To ruleSetObject.Count - 1
            ' Each rule goes through Add, so it gets a handler and its own RuleAdded event. The
            ' same Rule instances end up in both sets; nothing is cloned.
            Me.Add(ruleSetObject(i))
        Next

    End Sub

#End Region

#Region "Serialization Helper Property"
    ''' <summary>
    ''' Setting the value of this 
    ''' array will add each rule in the array to this instance.
    ''' 
    ''' Setting the return value of this property will have no affect on this instance.
    ''' </summary>
    ''' <value>An array of Rule objects representing the contents of this rule set.</value>
    ''' <returns>An array of Rule objects representing the contents of this rule set.</returns>
    ''' <remarks>This property is required to facilitate serialization of this object and his children.</remarks>
    <Xml.Serialization.XmlArrayItem(IsNullable:=False)> _
    Public Property RuleArray() As Rule()
        Get
            'Convert the rule objects in this object to an array of rule objects

            'Make an array list of the collection
            Dim arrayList As New ArrayList(Me.ruleObjectList)

            ' The getter returns a new array, so changes to that array do not reach this set.
            Return CType(arrayList.ToArray(GetType(Rule)), Rule())
        End Get
        Set(ByVal value As Rule())

            Dim i As Integer

            'Hook in the event handlers for each added rule
            For i = 0 To value.Length - 1
                ' The setter replaces the whole list rather than appending to it. Handlers on the
                ' previous rules are left attached. A Nothing array, or a Nothing element, throws
                ' here.
                AddHandler value(i).RuleModified, AddressOf handlerRuleModified
            Next i

            'Create a new arraylist
            ruleObjectList = ArrayList.Synchronized(New ArrayList(value))

        End Set
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' Count reflects how many items are stored in this 
    ''' ruleset.
    ''' </summary>
    ''' <returns>Returns the number of rules in this ruleset</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return ruleObjectList.Count
        End Get
    End Property


    ''' <summary>
    ''' This is an indexed accessor for the items of this ruleset
    ''' It can be used as follows:
    ''' x = MyRuleSet[y] will use the get portion of the accessor
    ''' MyRuleSet[x] = y will use the set portion of the accessor
    ''' Care should be taken when using this, as it can damage the 
    ''' synchronization of a synchronized ruleset, for example.
    ''' </summary>
    ''' <param name="index">The index of the accessor (rule) to retrieve</param>
    ''' <returns>The rule object at the requested index</returns>
    ''' <remarks>Raises an ArgumentOutOfRangeException if the index is invalid</remarks>
    Default Public Property Item(ByVal index As Integer) As Rule
        Get
            ' The getter checks the range itself. The setter relies on the list's own check and
            ' attaches no handler, so a rule stored through it does not forward RuleModified.
            If Not (index >= 0 And index <= ruleObjectList.Count - 1) Then
                Throw New ArgumentOutOfRangeException("index")
            End If

            Return CType(ruleObjectList(index), Rule)
        End Get
        Set(ByVal Value As Rule)
            ruleObjectList(index) = Value
        End Set
    End Property

#End Region

#Region "Constructors and Clone Method"

    ''' <summary>
    ''' RuleSet() Constructor
    ''' </summary>
    Public Sub New()

        ruleObjectList = ArrayList.Synchronized(New ArrayList(50))

    End Sub

    ''' <summary>
    ''' Clone makes a deep copy of all the rule objects
    ''' </summary>
    ''' <returns>the cloned object</returns>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone

        Dim aClone As New RuleSet()
        Dim i As Integer
        Dim ruleObject As Rule

        For i = 0 To ruleObjectList.Count - 1
            ruleObject = CType(ruleObjectList(i), Rule)
            ' Clones are put straight into the list, bypassing Add. No RuleAdded is raised, and no
            ' clone is connected to RuleModified until ConnectRuleEvents is called.
            aClone.ruleObjectList.Add(ruleObject.Clone())
        Next i

        Return aClone

    End Function

#End Region

#Region "Property to determine if a explicit definition for a given variable exists"
    ''' <summary>
    ''' If V shows up in the LHS, we do not allow it to show up in the RHS
    ''' </summary>
    ''' <returns>True if this rule set has a rule with the param identifier in the complicated side</returns>
    ReadOnly Property ExplicitDefinitionExists(ByVal V As Variable) As Boolean
        Get
            Dim x As Integer = 0
            ExplicitDefinitionExists = False

            While x < Me.ruleObjectList.Count And Not ExplicitDefinitionExists
                'Find out if it is in a LHS - (V=RHS); if it is and RHS has V
                'then it is not a good rule.
                If TypeOf Me.ruleObjectList(x).TranslatedObject Is Expression Then
                    Dim xp As Expression = CType(Me.ruleObjectList(x).TranslatedObject, Expression)
                    ' A match on either the explicit left side or the explicit right side counts,
                    ' and the search stops at the first match.
                    If AssortedRoutines.SGMatch2(V, xp.ExplicitLeft) OrElse _
                     AssortedRoutines.SGMatch2(V, xp.ExplicitRight) Then
                        ExplicitDefinitionExists = True
                    End If
                End If
                x = x + 1
            End While

        End Get
    End Property

    ''' <summary>
    ''' This is the same search as the Variable overload, but it matches an expression.
    ''' </summary>
    ReadOnly Property ExplicitDefinitionExists(ByVal E As Expression) As Boolean
        Get
            Dim x As Integer = 0
            ExplicitDefinitionExists = False

            While x < Me.ruleObjectList.Count And Not ExplicitDefinitionExists
                'Find out if it is in a LHS - (V=RHS); if it is and RHS has V
                'then it is not a good rule.
                If TypeOf Me.ruleObjectList(x).TranslatedObject Is Expression Then
                    Dim xp As Expression = CType(Me.ruleObjectList(x).TranslatedObject, Expression)
                    If AssortedRoutines.SGMatch2(E, xp.ExplicitLeft) OrElse _
                     AssortedRoutines.SGMatch2(E, xp.ExplicitRight) Then
                        ExplicitDefinitionExists = True
                    End If
                End If
                x = x + 1
            End While

        End Get
    End Property

#End Region

#Region "Get difference from another rule version"
    ''' <summary>
    ''' Finds all of the rules that have been changed in some fashion (move, edit, remove, add) in
    ''' this ruleset object compared to the otherRuleSet object. These changes can then be 
    ''' applied back to the otherRuleSet object by calling the ApplyChanges method of otherRuleSet 
    ''' and passing in the array of rule versions returned by this call to Difference.
    ''' </summary>
    ''' <param name="otherRuleSet">The ruleset to make comparissons with</param>
    ''' <returns>An array of RuleVersionInfo's describing the changes that have been made</returns>
    ''' <remarks></remarks>
    Public Function Difference(ByVal otherRuleSet As RuleSet) As RuleVersionInfo()

        ' The first pass walks otherRuleSet. A rule whose ID is absent here becomes Delete, a rule
        ' whose ID is present but which is not Equal becomes Modify, and a rule found at a
        ' different index becomes Move. The second pass records each rule here with no ID in
        ' otherRuleSet as Add. For example, with other {A,B} and this {B,C}: A gives Delete (0,
        ' -1), B gives Move (1, 0), and C gives Add (-1, 1).
        Dim differenceArray As New ArrayList()
        Dim thisRule, otherRule As Rule
        Dim i, otherIndex As Integer
        Dim changed, match As Boolean
        Dim currentChange As RuleVersionInfo

        If Not otherRuleSet Is Nothing Then

            For i = 0 To otherRuleSet.Count - 1

                otherRule = otherRuleSet.Item(i)
                changed = False

                otherIndex = -1

                For y As Integer = 0 To Me.Count - 1
                    thisRule = Me.Item(y)
                    If otherRule.ID.Equals(thisRule.ID) Then
                        otherIndex = y
                        ' The scan exits only on a changed rule. For an unchanged rule it
                        ' continues, so with duplicate IDs otherIndex ends at the last match.
                        If Not (otherRule.Equals(thisRule)) Then
                            changed = True
                            Exit For
                        End If
                    End If
                Next

                ' A Modify also records both indices, even when the position changed too.
                If i <> otherIndex Or otherIndex = -1 Or changed Then

                    currentChange = New RuleVersionInfo()

                    currentChange.Rule = otherRule

                    If otherIndex = -1 Then
                        currentChange.Type = RuleVersionInfo.ChangeType.Delete
                    ElseIf changed Then
                        currentChange.Type = RuleVersionInfo.ChangeType.Modify
                    Else
                        currentChange.Type = RuleVersionInfo.ChangeType.Move
                    End If

                    currentChange.OriginalIndex = i
                    currentChange.NewIndex = otherIndex

                    differenceArray.Add(currentChange)
                End If

            Next

        End If

        For i = 0 To Me.Count - 1

            thisRule = Me.Item(i)
            match = True

            ' If otherRuleSet is Nothing, every rule here is reported as Add.
            If Not otherRuleSet Is Nothing Then
                For y As Integer = 0 To otherRuleSet.Count - 1
                    otherRule = otherRuleSet.Item(y)
                    If otherRule.ID.Equals(thisRule.ID) Then
                        match = False
                        Exit For
                    End If
                Next
            End If

            If match Then
                currentChange = New RuleVersionInfo()
                currentChange.Type = RuleVersionInfo.ChangeType.Add
                currentChange.Rule = thisRule
                currentChange.NewIndex = i
                currentChange.OriginalIndex = -1
                differenceArray.Add(currentChange)
            End If

        Next

        Return CType(differenceArray.ToArray(GetType(RuleVersionInfo)), RuleVersionInfo())

    End Function

#End Region

#Region "Applies a given set of changes to the rule set"
    ''' <summary>
    ''' Applies the changes represented in changeList to this ruleset.
    ''' </summary>
    ''' <param name="changeList">An array of changes to apply to this ruleset</param>
    ''' <remarks>Throws an ArgumentNullException if changeList is Nothing</remarks>
    Public Sub ApplyChanges(ByVal changeList As RuleVersionInfo())

        If changeList Is Nothing Then Throw New ArgumentNullException("changeList")

        Dim rules As New SortedDictionary(Of Guid, Rule)
        Dim sortedChangeList As RuleVersionInfo()
        Dim moves As List(Of RuleVersionInfo)

        'Hash the current rules
        For i As Integer = 0 To ruleObjectList.Count - 1
            ' Rules are keyed by ID. A duplicate ID in this set makes Add throw ArgumentException
            ' before any change is applied.
            rules.Add(CType(ruleObjectList(i).ID, Guid), CType(ruleObjectList(i), Rule))
        Next

        'Collect all of the moves and push them to the end of the list
        'sort the list so that all of the moves happen last
        Dim changes As New List(Of RuleVersionInfo)
        moves = New List(Of RuleVersionInfo)

        For i As Integer = 0 To changeList.Length - 1
            If changeList(i).Type = RuleVersionInfo.ChangeType.Move Then
                moves.Add(changeList(i))
            Else
                changes.Add(changeList(i))
            End If
        Next
        ' Moves are put last so their indices refer to the list after all removals, insertions and
        ' edits are done.
        changes.AddRange(moves)
        sortedChangeList = changes.ToArray

        'Now apply the changes in order (with moves last)
        For i As Integer = 0 To sortedChangeList.Length - 1
            Dim change As RuleVersionInfo = sortedChangeList(i)
            Dim orig As Rule
            Select Case change.Type
                ' Given the result of Me.Difference(other), an Add names a rule that is here but
                ' not in other, and it is removed. The ID must exist here, or the lookup throws
                ' KeyNotFoundException.
                Case RuleVersionInfo.ChangeType.Add
                    orig = rules(change.Rule.ID)
                    Remove(orig)
                Case RuleVersionInfo.ChangeType.Delete
                    ' A Delete puts the rule back at its index in the compared set. Adding to the
                    ' dictionary throws if that ID is already here.
                    rules.Add(change.Rule.ID, change.Rule)
                    Insert(change.OriginalIndex, change.Rule)
                Case RuleVersionInfo.ChangeType.Modify
                    orig = rules(change.Rule.ID)
                    ' Only PlainText is copied; the existing rule instance and its other fields
                    ' stay.
                    orig.PlainText = change.Rule.PlainText
                Case RuleVersionInfo.ChangeType.Move
                    orig = rules(change.Rule.ID)
                    ' OriginalIndex is the position in the compared set. The rule moves there from
                    ' where it is now, which earlier moves may have changed.
                    If Me.IndexOf(orig) <> change.OriginalIndex Then
                        Me.MoveRule(Me.IndexOf(orig), change.OriginalIndex)
                    End If
            End Select
        Next

    End Sub
#End Region

#Region "Equals definition"
    ''' <summary>
    ''' The equals method will do a comparison to the given instance and therefore
    ''' check for object equality. It will first do a duck test to see the obj can 
    ''' be converted to the same type as this instance, then it will proceed with 
    ''' the compare.
    ''' </summary>
    ''' <param name="obj">The given ruleset object to compare to.</param>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        Dim mine, theirs As RuleSet

        If obj Is Nothing Then Return False

        'Attempt to convert to proper type - if we don't have an object of
        'the same type, simply return false
        If obj.GetType IsNot GetType(RuleSet) Then Return False
        theirs = CType(obj, RuleSet)

        mine = Me

        'If the counts don't match, then we can simply exit
        If theirs.Count <> mine.Count Then Return False

        'For each rule in mine, make sure that the rule at the same index
        'in theirs is equal to it!
        For i As Integer = 0 To mine.Count - 1
            ' Order matters: the same rules at different positions are not equal.
            If Not mine.Item(i).Equals(theirs.Item(i)) Then Return False
        Next

        Return True

    End Function


#End Region

#Region "Methods that do not delete or add rules, just move them or modify them"
    ''' <summary>
    ''' Move a rule from one index to another
    ''' </summary>
    ''' <param name="currentIndex">Original index of object to move</param>
    ''' <param name="newIndex">New index of object</param>
    ''' <remarks>Raises an ArgumentOutOfRangeException if indices are invalid. Raises the RuleModified
    ''' event of the source RuleSet</remarks>
    Public Sub MoveRule(ByVal currentIndex As Integer, ByVal newIndex As Integer)

        ' Both indices must lie within the current list. newIndex is applied after the removal, so
        ' moving 0 to 2 in {A,B,C} gives {B,C,A}.
        If currentIndex < 0 Or currentIndex > ruleObjectList.Count - 1 Then
            Throw New ArgumentOutOfRangeException("originalIndex")
        End If

        If newIndex < 0 Or newIndex > ruleObjectList.Count - 1 Then
            Throw New ArgumentOutOfRangeException("newIndex")
        End If

        Dim ruleObject As Rule

        ruleObject = CType(ruleObjectList(currentIndex), Rule)

        ruleObjectList.RemoveAt(currentIndex)
        ruleObjectList.Insert(newIndex, ruleObject)

        ' A move raises this set's RuleModified; it does not raise RuleAdded or RuleRemoved.
        RaiseEvent RuleModified(Me, ruleObject)

    End Sub
#End Region

#Region "Connects handlers to rule events"

    ''' <summary>
    ''' Adds a handler to the RuleModified event for all
    ''' the rules currently in the ruleset.
    ''' <remarks>
    ''' This is only
    ''' really useful as a cleanup maneuver if this object
    ''' has been serialized and deserialized, because when an object
    ''' of this type is deserialized it is no longer connected to the
    ''' rules that it contains in terms of Rule Events.
    ''' </remarks>
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ConnectRuleEvents()
        Dim i As Integer
        For i = 0 To ruleObjectList.Count - 1
            ' Calling this on rules that are already connected adds a second handler, and
            ' RuleModified is then raised twice per change.
            AddHandler CType(ruleObjectList(i), Rule).RuleModified, AddressOf handlerRuleModified
        Next i

    End Sub

#End Region

#Region "Changes to the rules of this set"
    ''' <summary>
    ''' Propagates the event from one of the rules to this ruleset
    ''' </summary>
    ''' <param name="ruleObject">the rule object that was modified</param>
    Private Sub handlerRuleModified(ByVal ruleObject As Rule)
        RaiseEvent RuleModified(Me, ruleObject)
    End Sub

#End Region

#Region "Serialization Constructor and GetData"

    ''' <summary>
    ''' Rules restored here are not connected to RuleModified until ConnectRuleEvents is called.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ruleObjectList = ArrayList.Synchronized(info.GetValue("ruleObjectList", GetType(ArrayList)))
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' This stores the synchronized wrapper; the serialization constructor wraps the list again
        ' when it is loaded.
        info.AddValue("ruleObjectList", ruleObjectList)
    End Sub

#End Region

End Class

<Serializable()> _
Public Class RuleVersionInfo
    ''' <summary>
    ''' The numbers are stored when a RuleVersionInfo is serialized, so renumbering changes the
    ''' meaning of saved data.
    ''' </summary>
    Enum ChangeType
        Add = 0
        Modify = 1
        Delete = 2
        Move = 3
    End Enum
    Public Type As ChangeType
    Public Rule As Rule
    Public OriginalIndex As Integer
    Public NewIndex As Integer

    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        If obj Is Nothing Then Return False
        If Not TypeOf obj Is RuleVersionInfo Then Return False

        Dim other As RuleVersionInfo = CType(obj, RuleVersionInfo)

        ' Or evaluates every comparison. Type and both indices must match before the rules are
        ' compared, and Rule must be set on this instance or the call throws.
        If Type <> other.Type Or OriginalIndex <> other.OriginalIndex Or _
            NewIndex <> other.NewIndex Then Return False

        Return Rule.Equals(other.Rule)

    End Function
End Class
