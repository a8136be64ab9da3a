''' <summary>
''' Keeps a table of function records that ties each FunctionList value to the names accepted for
''' it, a syntax template and a help line, and answers lookups both ways. The constructor fills the
''' table through CreateFnList, which builds each record with MakeFnRecord and, for functions with
''' aliases, a QuickList of names. FunctionValue turns a name into its enum value via the string
''' FindRecord, and functionString turns an enum value back into the first name of its record via
''' the enum FindRecord. Both lookups scan in insertion order and stop at the first match, so the
''' order in CreateFnList decides which record wins.
''' </summary>
Public Class FunctionBuilder
    ''' <summary>
    ''' Operation codes resolved from names; unknown is the result for a name with no record, and
    ''' only members that CreateFnList gives a record can be mapped back to a name.
    ''' </summary>
    Public Enum FunctionList
        equals
        plus
        minus
        product
        div
        power
        [and]
        [or]
        [xor]
        greaterthan
        greaterthanequal
        lessthan
        lessthenequals
        notequals

        absolute
        arctan
        cosine
        exponent
        [integer]
        log
        sign
        sine
        squareroot
        tangent
        [not]
        log10
        remainder
        [mod]
        ampersand

        day
        month
        year
        hour
        minute
        second


        [if]
        sort
        assign
        [in]
        sum

        findelement
        pv
        fv
        pmt
        rate
        term

        pct
        npv
        irr
        avg
        item
        min
        max

        element
        union
        db
        sl

        repeat
        grow
        accum
        last
        amort
        chg
        pctchg
        transpose
        [between]

        count
        [dim]
        fix
        add
        wavg
        thru
        round
        reverse
        reallocate
        except
        subtotal
        dateadd
        datediff
        append
        transfer
        align
        unique

        truncate
        compound
        asVariable

        excel
        sql
        unknown
    End Enum

    ''' <summary>
    ''' One table entry: the enum value, its accepted names, and the syntax and help text kept for
    ''' it.
    ''' </summary>
    Public Class FunctionBuilderRecord
        ''' <summary>
        ''' The value FunctionValue returns for any of this record's names, and the key the enum
        ''' FindRecord compares.
        ''' </summary>
        Public fnEnum As FunctionList
        ''' <summary>
        ''' List of name strings; the first entry is the name functionString returns, and every
        ''' entry is matched by FunctionValue. Both MakeFnRecord overloads leave at least one entry,
        ''' which functionString relies on when it reads index 0.
        ''' </summary>
        Public FnNames As ArrayList
        ''' <summary>
        ''' Usage template with angle-bracketed placeholders; square brackets mark optional
        ''' arguments and a bar separates alternative forms, as in the amort record.
        ''' </summary>
        Public fnSyntax As String
        ''' <summary>
        ''' Short description of the function; the lookups in this class never read it or fnSyntax.
        ''' </summary>
        Public fnHelp As String
    End Class

    ''' <summary>
    ''' Holds FunctionBuilderRecord objects in the order CreateFnList adds them; nothing here
    ''' removes or reorders them, and both FindRecord overloads depend on that order when a value
    ''' appears more than once.
    ''' </summary>
    Private FList As New ArrayList

    ''' <summary>
    ''' Each instance builds its own table, so lookups work as soon as construction ends.
    ''' </summary>
    Public Sub New()
        CreateFnList()
    End Sub

    ''' <summary>
    ''' Default property, so builder("sin") gives FunctionList.sine; a name found in no record
    ''' yields FunctionList.unknown rather than Nothing.
    ''' </summary>
    Default Public ReadOnly Property FunctionValue(ByVal OpString As String) As FunctionList
        Get
            Dim Result As FunctionBuilderRecord = FindRecord(OpString)
            ' No alias matched; for example FunctionValue("sinus") finds nothing and returns
            ' unknown.
            If Result Is Nothing Then Return FunctionList.unknown
            Return Result.fnEnum
        End Get
    End Property

    ''' <summary>
    ''' Reverse lookup: functionString(FunctionList.arctan) gives "atn" because QuickList put atn
    ''' before arctan; an enum value with no record, such as unknown, gives String.Empty.
    ''' </summary>
    Public ReadOnly Property functionString(ByVal FnNum As FunctionList) As String
        Get
            Dim Result As FunctionBuilderRecord = FindRecord(FnNum)
            If Result Is Nothing Then Return String.Empty
            ' FnNames is an ArrayList of Object, so the first element is converted to String on
            ' return.
            Return Result.FnNames(0)
        End Get
    End Property

    ''' <summary>
    ''' Linear scan by enum value; returns the first record added for that value, or Nothing, which
    ''' both properties turn into their own not-found results.
    ''' </summary>
    Private Function FindRecord(ByVal FnNum As FunctionList) As FunctionBuilderRecord
        Dim i As Integer
        For i = 0 To FList.Count - 1
            Dim msrec As FunctionBuilderRecord = CType(FList.Item(i), FunctionBuilderRecord)
            ' An equal enum value ends the scan at once, which is why the earliest record for a
            ' value decides its reported name.
            If msrec.fnEnum = FnNum Then Return msrec
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks every alias of every record with the VB = operator, so case handling follows Option
    ''' Compare; the first record holding the name wins, and Nothing means no alias matched.
    ''' </summary>
    Private Function FindRecord(ByVal FnString As String) As FunctionBuilderRecord
        Dim I, J As Integer
        For I = 0 To FList.Count - 1
            Dim FnRec As FunctionBuilderRecord = CType(FList.Item(I), FunctionBuilderRecord)
            Dim s As String
            For J = 0 To FnRec.FnNames.Count - 1
                s = FnRec.FnNames(J)
                ' Returning from inside the inner loop ends both loops; for "cosine" the scan
                ' reaches the cosine record and matches its second alias.
                If s = FnString Then Return FnRec
            Next
        Next
        'if not found return Nothing
        Return Nothing
    End Function


    ''' <summary>
    ''' Registration order matters: operators, then single-argument functions and date parts, then
    ''' the remaining functions roughly alphabetically; since lookups stop at the first match, an
    ''' earlier record takes precedence over a later one with the same enum value or name.
    ''' </summary>
    Private Sub CreateFnList()

        ' Operator records use the symbol itself as the single name, so FunctionValue("+") gives
        ' FunctionList.plus.
        FList.Add( _
            MakeFnRecord(FunctionList.plus, "+", _
            "<Item1> + <Item2>", "Add two items"))

        FList.Add( _
            MakeFnRecord(FunctionList.minus, "-", _
            "<Item1> - <Item2>", "Subtract two items"))

        FList.Add( _
            MakeFnRecord(FunctionList.product, "*", _
            "<Item1> * <Item2>", "Product of two items"))

        FList.Add( _
            MakeFnRecord(FunctionList.div, "/", _
            "<Item1> / <Item2>", "Divide items"))

        FList.Add( _
            MakeFnRecord(FunctionList.equals, "=", _
            "<Item1> = <Item2>", "Item1 equals Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.power, "^", _
            "<Item1> ^ <Item2>", "Item1 raised to Item2 power"))

        FList.Add( _
            MakeFnRecord(FunctionList.greaterthan, ">", _
            "<Item1> > <Item2>", "Item1 Greater than Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.greaterthanequal, ">=", _
            "<Item1> >= <Item2>", "Item1 Greater than or equal to Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.lessthan, "<", _
            "<Item1> < <Item2>", "Item1 less than Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.lessthenequals, "<=", _
            "<Item1> <= <Item2>", "Item1 less than or equal to Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.notequals, "<>", _
            "<Item1> <> <Item2>", "Item1 not Equal to Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.[and], "and", _
            "<Item1> and <Item2>", "Item1 and Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.[or], "or", _
            "<Item1> or <Item2>", "Item1 or Item2"))

        FList.Add( _
            MakeFnRecord(FunctionList.[xor], "xor", _
            "<Item1> xor <Item2>", "Item1 is true or Item2 is true"))

        FList.Add( _
            MakeFnRecord(FunctionList.absolute, "abs", _
            "abs(<Item>)", "Absolute Value of Item"))

        ' QuickList gives several accepted names; the first, atn, is the one functionString
        ' reports.
        FList.Add( _
            MakeFnRecord(FunctionList.arctan, QuickList("atn", "arctan"), _
            "atn(<Item>)", "Arctangent of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.cosine, QuickList("cos", "cosine"), _
            "cos(<Item>)", "Cosine of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.exponent, QuickList("exp", "exponent"), _
            "exp(<Item>)", "exponent of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.[integer], "int", _
            "int(<Item>)", "integer of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.log, "log", _
            "log(<Item>)", "log of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.sign, QuickList("sgn", "sign"), _
            "sgn(<Item>)", "Sign of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.sine, QuickList("sin", "sine"), _
            "sin(<Item>)", "Sine of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.squareroot, QuickList("sqrt", "squareroot"), _
            "sqrt(<Item>)", "Square Root of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.tangent, QuickList("tan", "tangent"), _
            "tan(<Item>)", "Tangent of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.log10, "log10", _
            "log10(<Item>)", "log base 10 of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.remainder, QuickList("rem", "remainder"), _
            "rem(<Item>)", "Remainder of Item"))

        FList.Add( _
            MakeFnRecord(FunctionList.[mod], "mod", _
            "mod(<Item>)", "Mod of Item"))

        ' The & symbol is registered as an infix operator even though it sits among the
        ' single-argument functions.
        FList.Add( _
            MakeFnRecord(FunctionList.ampersand, "&", _
            "<Item1> & <Item2>", "Append Item2 to Item1"))

        ' Date and time parts take one argument; these records are the first ones for their enum
        ' values, so they are the ones both FindRecord overloads return.
        FList.Add( _
            MakeFnRecord(FunctionList.day, "day", _
            "day(<Date>)", "Day of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.month, "month", _
            "month(<Date>)", "Month of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.year, "year", _
            "year(<Date>)", "Year of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.hour, "hour", _
            "hour(<DateTime>)", "hour of datetime"))

        FList.Add( _
            MakeFnRecord(FunctionList.minute, "minute", _
            "minute(<DateTime>)", "minute of DateTime"))

        FList.Add( _
            MakeFnRecord(FunctionList.second, "second", _
            "second(<DateTime>)", "Second of DateTime"))

        FList.Add( _
            MakeFnRecord(FunctionList.accum, QuickList("accum", "accumulate"), _
            "accum([<StartValue>],<Array>)", "return array of cumulative values"))

        FList.Add( _
            MakeFnRecord(FunctionList.add, "add", _
            "add(<array1>,<array2>)", "add each item it Array2 to each item in array2"))

        FList.Add( _
            MakeFnRecord(FunctionList.align, "align", _
            "align(<AmountArray>,<FromArray>,<ToArray>)", "align amount from A to B"))

        ' Two call forms share one syntax string, separated by a bar; amortize is accepted as a
        ' name but functionString reports amort.
        FList.Add( _
            MakeFnRecord(FunctionList.amort, QuickList("amort", "amortize"), _
            "amort(<Amt>,<Balloon>,<Rate>,<Term>)|amort(<Amt>,<Rate>,<PmtArray>)", "Create amortization table"))

        FList.Add( _
            MakeFnRecord(FunctionList.append, "append", _
            "append(<FromArray>,<ToArray>)", "append FromArray onto ToArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.avg, QuickList("avg", "average"), _
            "avg(<Array>)", "average of items in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.between, QuickList("between", "betw"), _
            "between(<Amt>,<Floor>,<Ceiling>)", "Amt between Floor and Ceiling"))

        FList.Add( _
            MakeFnRecord(FunctionList.chg, QuickList("chg", "change", "delta"), _
            "chg(<Array>)", "Change from item to item in array"))

        FList.Add( _
            MakeFnRecord(FunctionList.count, "count", _
            "count(<Array>)", "count of items in array"))

        FList.Add( _
            MakeFnRecord(FunctionList.dateadd, "dateadd", _
            "dateadd(<Units>,<Date>,<Value>)", "add value to date based on units"))

        FList.Add( _
            MakeFnRecord(FunctionList.datediff, "datediff", _
            "datediff(<Units>,<Date>,<Value>)", "subtract value from date based on units"))

        FList.Add( _
            MakeFnRecord(FunctionList.day, "day", _
            "day(<Date>)", "day of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.db, "db", _
            "db(<Cost>,<Salvage>,<Term>,<Factor>)", "declining value based on factor"))

        FList.Add( _
            MakeFnRecord(FunctionList.[dim], QuickList("dim", "dimension"), _
            "dim(<Array>)", "dimension of array"))

        ' lookup is an alias, so FunctionValue("lookup") gives FunctionList.element.
        FList.Add( _
            MakeFnRecord(FunctionList.element, QuickList("element", "lookup"), _
            "element(<Value>,<SearchArray>,<ReturnArray>)", "find Value in SearchArray and return corresponding value in ReturnArray"))

        ' replace resolves to except, so FunctionValue("replace") gives FunctionList.except.
        FList.Add( _
            MakeFnRecord(FunctionList.except, QuickList("except", "replace"), _
            "except(<Condition>,<InValue>,<WithValue>)", "replace WithValue with WithValue where Condition is true"))

        FList.Add( _
            MakeFnRecord(FunctionList.findelement, "findelement", _
            "findelement(<Item>,<SearchArray>)", "Find Item in SearchArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.fix, "fix", _
            "fix(<Array>,<Dimension>)", "fix array to dimension"))

        FList.Add( _
            MakeFnRecord(FunctionList.grow, "grow", _
            "grow(<Amt>,<Pct>,<Periods>)", "grow Amt by Pct for Periods"))

        FList.Add( _
            MakeFnRecord(FunctionList.hour, "hour", _
            "hour(Date)", "hour of date"))

        ' where is an alias, so FunctionValue("where") also gives FunctionList.[if]; the brackets
        ' mark the third argument as optional.
        FList.Add( _
            MakeFnRecord(FunctionList.[if], QuickList("if", "where"), _
            "if(<Cond>,<TrueValue>[,<FalseValue>])", "if Cond is true, return TrueValue otherwise Return FalseValue"))

        FList.Add( _
            MakeFnRecord(FunctionList.[in], "in", _
            "in(<Value>,<SearchArray>)", "Value is an item in SearchArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.irr, "irr", _
            "irr(<GuessRate>,<CashFlowArray>[,<DateArray>)", "IRR of CashFlowArray based on DateArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.item, "item", _
            "item(<Pos>,<Array>)", "return Item in Array located at position Pos"))

        ' prev and previous map to last, so functionString(FunctionList.last) still returns
        ' "last".
        FList.Add( _
            MakeFnRecord(FunctionList.last, QuickList("last", "previous", "prev"), _
            "last(<array>)", "last item in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.max, QuickList("max", "maximum", "highest"), _
            "max(<Array>)", "highest value in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.min, QuickList("min", "minimum", "lowest"), _
            "min(<Array>)", "lowest value in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.minute, "minute", _
            "minute(<Date>)", "minute of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.month, "month", _
            "month(<Date>)", "Month of date"))

        FList.Add( _
            MakeFnRecord(FunctionList.npv, "npv", _
            "npv(<rate>,<CashFlowArray>[,<DateArray>])", "Net present value of CashFlowArray at Rate based on DateArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.pct, QuickList("pct", "percentage", "percent"), _
            "pct(Array[,IncludeList])", "Each item as Percent of total"))

        FList.Add( _
            MakeFnRecord(FunctionList.pctchg, QuickList("pctchg", "percentchg"), _
            "pctchg(<Array>)", "Percent change from each value in Array"))

        ' pv, fv, pmt, rate and term share the same five-argument layout, differing by leading
        ' name and help text.
        FList.Add( _
            MakeFnRecord(FunctionList.pv, "pv", _
            "pv(<PV>,<Pmt>,<FV>,<Rate>,<Term>)", "Present Value of annuity"))

        FList.Add( _
            MakeFnRecord(FunctionList.fv, "fv", _
            "fv(<PV>,<Pmt>,<FV>,<Rate>,<Term>)", "Future Value of annuity"))

        FList.Add( _
            MakeFnRecord(FunctionList.pmt, "pmt", _
            "pmt(<PV>,<Pmt>,<FV>,<Rate>,<Term>)", "Annuity based on PV"))

        FList.Add( _
            MakeFnRecord(FunctionList.rate, "rate", _
            "rate(<PV>,<Pmt>,<FV>,<Rate>,<Term>)", "Rate of Annuity"))

        FList.Add( _
            MakeFnRecord(FunctionList.term, "term", _
            "term(<PV>,<Pmt>,<FV>,<Rate>,<Term>)", "Term of Annuity"))

        ' The first name is by, so functionString(FunctionList.repeat) gives "by" while the syntax
        ' text shows repeat.
        FList.Add( _
            MakeFnRecord(FunctionList.repeat, QuickList("by", "repeat"), _
            "repeat(<Item>,<Count>)", "repeat item Count times"))

        FList.Add( _
            MakeFnRecord(FunctionList.reverse, "reverse", _
            "reverse(<Array>)", "Reverses items in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.round, "round", _
            "round(<Value>,<Decimals>)", "rounds Value to Decimal"))

        FList.Add( _
            MakeFnRecord(FunctionList.second, "second", _
            "second(<Date>)", "second of Date"))

        FList.Add( _
            MakeFnRecord(FunctionList.sl, "sl", _
            "sl(<Cost>,<Salvage>,<Term>)", "straight line depreciation"))

        FList.Add( _
            MakeFnRecord(FunctionList.sort, "sort", _
            "sort(<SortArray>)", "sorts all Arrays based on first Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.subtotal, "subtotal", _
            "subtotal(<IndicatorArray>,<AmountArray>)", "Subtotal all items in AmountArray by IndicatorArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.sum, "sum", _
            "sum(Array)", "adds items in Array"))

        FList.Add( _
            MakeFnRecord(FunctionList.thru, "thru", _
            "thru(<Start>,<End>)", "returns array of values from Start thru End"))

        ' reallocate and realloc resolve to transfer here, so FunctionValue("realloc") gives
        ' FunctionList.transfer.
        FList.Add( _
            MakeFnRecord(FunctionList.transfer, QuickList("transfer", "reallocate", "realloc"), _
            "transfer(<From>,<To>[,<Amount>],<AmountArray>", "transfer amount from AmountArray to ToArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.transpose, "transpose", _
            "transpose(<Array>)", "Transpose multidimensional array"))

        ' The bar symbol is an alias, so FunctionValue("|") gives FunctionList.union; this bar is
        ' a name, unlike the separator inside the amort syntax.
        FList.Add( _
            MakeFnRecord(FunctionList.union, QuickList("union", "|"), _
            "union(<Item1>,<Item2>)", "Joins arrays and items"))

        FList.Add( _
            MakeFnRecord(FunctionList.unique, QuickList("unique", "distinct"), _
            "unique(<Array>)", "returns array with duplicates removed"))

        FList.Add( _
            MakeFnRecord(FunctionList.wavg, QuickList("wavg", "weightedavg"), _
            "wavg(<ValueArray>,<WeightingArray>)", "weighted average of ValueArray weighted by WeightingArray"))

        FList.Add( _
            MakeFnRecord(FunctionList.year, _
            "", "", ""))

    End Sub
    ''' <summary>
    ''' Builds the alias list for a two-name record; argument order sets which name is reported
    ''' first.
    ''' </summary>
    Private Function QuickList(ByVal Name1 As String, ByVal Name2 As String) As ArrayList
        Dim AL As New ArrayList()
        AL.Add(Name1)
        AL.Add(Name2)
        Return AL
    End Function
    ''' <summary>
    ''' Three-name form of the same helper, used by records such as chg, whose names are chg, change
    ''' and delta.
    ''' </summary>
    Private Function QuickList(ByVal Name1 As String, ByVal Name2 As String, ByVal Name3 As String) As ArrayList
        Dim AL As New ArrayList()
        AL.Add(Name1)
        AL.Add(Name2)
        AL.Add(Name3)
        Return AL
    End Function


    ''' <summary>
    ''' Stores the passed list itself as FnNames, so QuickList's order is kept and the first element
    ''' becomes the reported name.
    ''' </summary>
    Private Function MakeFnRecord(ByVal fnENum As FunctionList, ByVal Names As ArrayList, ByVal fnSyn As String, ByVal fnHelp As String) As FunctionBuilderRecord
        Dim fnr As New FunctionBuilderRecord
        fnr.fnEnum = fnENum
        fnr.FnNames = Names
        fnr.fnSyntax = fnSyn
        fnr.fnHelp = fnHelp
        Return fnr
    End Function

    ''' <summary>
    ''' Single-name overload; wraps the string in a new one-element list so every record exposes
    ''' FnNames the same way and FnNames(0) is present.
    ''' </summary>
    Private Function MakeFnRecord(ByVal fnENum As FunctionList, ByVal Names As String, ByVal fnSyn As String, ByVal fnHelp As String) As FunctionBuilderRecord
        Dim fnr As New FunctionBuilderRecord
        fnr.fnEnum = fnENum
        Dim AL As New ArrayList()
        AL.Add(Names)
        fnr.FnNames = AL
        fnr.fnSyntax = fnSyn
        fnr.fnHelp = fnHelp
        Return fnr
    End Function

End Class
