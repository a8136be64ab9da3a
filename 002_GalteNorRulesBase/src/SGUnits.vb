' Keeps a table of units of measure for lengths, masses, times, areas, volumes and money, and a
' routine that maps abbreviations and plurals to the table's canonical names. Each UnitDefn stores
' how many of its unit make one base unit of its type: foot, pound, second, square foot, quart and
' dollar each have factor 1. CreateDataArray has to fill UnitList before any entry can be read.
' Any name that StandardText does not recognise comes back as "Unknown", which is not the UnitText
' of any entry.
Option Strict On
Public Class SGUnits


    ''' <summary>
    ''' Classifies each table entry so that only units of the same kind share a base unit.
    ''' </summary>
    Public Enum UnitClassType
        length 'displayed in feet
        mass 'displayed in pounds
        time 'amount of time
        area 'displayed in sq ft
        volume
        monetary
        Unknown
    End Enum


    '*******************************************************************************
    'Define the UnitDefn Object used to hold the static after they are created
    Private UnitList() As UnitDefn

    ''' <summary>
    ''' One row of the unit table; the three fields are set once by the constructor.
    ''' </summary>
    Private Class UnitDefn         'Holds the data for specific unit of measure

        Public UnitText As String    'String format of unit       
        ''' <summary>
        ''' Count of this unit per one base unit, so a value converts from unit A to unit B as value
        ''' * conv(B) / conv(A); for example, 3 ft to inches is 3 * 12 / 1 = 36.
        ''' </summary>
        Public UnitConv As Double    'conversion factor to base unit
        Public UnitType As UnitClassType     'is the unit a length, mass, or time units

        Public Sub New(ByVal Text As String, ByVal Conv As Double, ByVal UType As UnitClassType)
            Me.UnitText = Text
            Me.UnitConv = Conv
            Me.UnitType = UType
        End Sub

    End Class

    ''' <summary>
    ''' Rebuilds UnitList from scratch on each call, grouping entries by type in index order.
    ''' </summary>
    Private Sub CreateDataArray()


        ' ReDim gives 40 slots, indices 0 to 39, which the last entry (euro) fills.
        ReDim Me.UnitList(39)

        'Length
        UnitList(0) = New UnitDefn("millimeter", 304.8, UnitClassType.length)
        ' Lengths use the foot as base, so each factor is the number of that unit in one foot, for
        ' example 30.48 cm.
        UnitList(1) = New UnitDefn("centimeter", 30.48, UnitClassType.length)
        UnitList(2) = New UnitDefn("meter", 0.3048, UnitClassType.length)
        UnitList(3) = New UnitDefn("kilometer", 0.0003048, UnitClassType.length)
        UnitList(4) = New UnitDefn("inch", 12, UnitClassType.length)
        UnitList(5) = New UnitDefn("foot", 1, UnitClassType.length)
        UnitList(6) = New UnitDefn("yard", 0.3333333333, UnitClassType.length)
        UnitList(7) = New UnitDefn("mile", 0.0001894, UnitClassType.length)

        'Mass
        UnitList(8) = New UnitDefn("milligram", 453592.4, UnitClassType.mass)
        ' Masses use the pound as base, so a kilogram entry of 0.4535924 means one pound is that
        ' many kilograms.
        UnitList(9) = New UnitDefn("gram", 453.5924, UnitClassType.mass)
        UnitList(10) = New UnitDefn("kilogram", 0.4535924, UnitClassType.mass)
        UnitList(11) = New UnitDefn("ounce", 16, UnitClassType.mass)
        UnitList(12) = New UnitDefn("troyounce", 14.583333, UnitClassType.mass)
        UnitList(13) = New UnitDefn("pound", 1, UnitClassType.mass)
        ' A 2000-pound ton gives 1/2000 ton per pound.
        UnitList(14) = New UnitDefn("ton", 1 / 2000, UnitClassType.mass)

        'Time   
        UnitList(15) = New UnitDefn("second", 1, UnitClassType.time)
        ' Times use the second as base; a month is 31536000 / 12 = 2628000 s and a quarter is
        ' three of those, 7884000 s.
        UnitList(16) = New UnitDefn("minute", 1 / 60, UnitClassType.time)
        UnitList(17) = New UnitDefn("hour", 1 / 3600, UnitClassType.time)
        UnitList(18) = New UnitDefn("day", 1 / 86400, UnitClassType.time)
        UnitList(19) = New UnitDefn("week", 1 / 604800, UnitClassType.time)
        UnitList(20) = New UnitDefn("month", 1 / 2628000, UnitClassType.time)
        UnitList(21) = New UnitDefn("quarter", 1 / 7884000, UnitClassType.time)
        UnitList(22) = New UnitDefn("year", 1 / 31536000, UnitClassType.time)
        UnitList(23) = New UnitDefn("decade", 1 / 315360000, UnitClassType.time)
        UnitList(24) = New UnitDefn("century", 1 / 3153600000, UnitClassType.time)
        ' Factors assume a 365-day year of 31536000 s; StandardText maps no input to "century" or
        ' "millenium".
        UnitList(25) = New UnitDefn("millenium", 1 / 31536000000, UnitClassType.time)

        'Area
        UnitList(26) = New UnitDefn("acre", 0.00002295684, UnitClassType.area)
        ' Areas use the square foot as base; a square mile is 5280 * 5280 = 27878400 sq ft.
        UnitList(27) = New UnitDefn("squarefoot", 1, UnitClassType.area)
        UnitList(28) = New UnitDefn("squaremile", 1 / 27878400, UnitClassType.area)

        'volume    
        UnitList(29) = New UnitDefn("milliliter", 946.353, UnitClassType.volume)
        ' Volumes use the quart as base, so a gallon is 1/4 and a pint is 2.
        UnitList(30) = New UnitDefn("liter", 0.946353, UnitClassType.volume)
        UnitList(31) = New UnitDefn("fluidounce", 32, UnitClassType.volume)
        UnitList(32) = New UnitDefn("pint", 2, UnitClassType.volume)
        UnitList(33) = New UnitDefn("quart", 1, UnitClassType.volume)
        UnitList(34) = New UnitDefn("gallon", 1 / 4, UnitClassType.volume)
        UnitList(35) = New UnitDefn("cubicfoot", 0.03342014, UnitClassType.volume)

        'monetary
        UnitList(36) = New UnitDefn("dollar", 1, UnitClassType.monetary)
        ' Only dollar carries a positive factor; the other currencies store -1.
        UnitList(37) = New UnitDefn("yen", -1, UnitClassType.monetary)
        UnitList(38) = New UnitDefn("britishpound", -1, UnitClassType.monetary)
        UnitList(39) = New UnitDefn("euro", -1, UnitClassType.monetary)

    End Sub


    ''' <summary>
    ''' Matches the whole string exactly, with no trimming, so " ft" or "ft." returns "Unknown". A
    ''' Nothing input compares as an empty string and also falls through to "Unknown".
    ''' </summary>
    Private Function StandardText(ByVal S As String) As String

        Select Case S
            Case "mm", "millimeter", "millimeters" : Return "millimeter"
            Case "cm", "centimeter", "centimeters" : Return "centimeter"
            Case "m", "meter", "meters" : Return "meter"
            Case "km", "kilometer", "kilometers" : Return "kilometer"
            Case "in", "inch", "inches" : Return "inch"
            Case "ft", "foot", "feet" : Return "foot"
            Case "yard", "yd", "yds", "yards" : Return "yard"
            Case "mile", "mi", "miles" : Return "mile"
            Case "milligram", "mg", "milligrams" : Return "milligram"
            Case "gram", "g", "grams" : Return "gram"
            Case "kg", "kilogram", "kilos", "kilograms" : Return "kilogram"
            Case "oz", "ounce", "ounces" : Return "ounce"
            ' Only spaced or abbreviated forms are listed here, so the canonical "troyounce"
            ' passed back in returns "Unknown".
            Case "troy oz", "troy ounce", "tr oz", "tr ounce", "troy ounces" : Return "troyounce"
            Case "pound", "lb", "lbs", "pounds" : Return "pound"
            Case "ton", "tons" : Return "ton"
            Case "sec", "second", "secs", "seconds" : Return "second"
            Case "min", "minute", "mins", "minutes" : Return "minute"
            Case "hour", "hr", "hours", "hrs" : Return "hour"
            Case "day", "dy", "days" : Return "day"
            Case "wk", "week", "weeks" : Return "week"
            Case "mo", "month", "mos", "months" : Return "month"
            Case "qtr", "quarter", "qtrs", "quarters" : Return "quarter"
            Case "yr", "year", "yrs", "years" : Return "year"
            Case "dec", "decade", "decades" : Return "decade"
            Case "acre", "acres" : Return "acre"
            Case "sq ft", "sqft", "squarefoot", "square foot", "square feet", "squarefeet" : Return "squarefoot"
            Case "ml", "milliliter", "milliliters" : Return "milliliter"
            Case "l", "liter", "liters" : Return "liter"
            Case "fl oz", "floz", "fluidounce", "fluid ounce", "fluid ounces" : Return "fluidounce"
            Case "pint", "pints" : Return "pint"
            Case "qt", "quart", "qts", "quarts" : Return "quart"
            Case "gal", "gallon", "gals", "gallons" : Return "gallon"
            Case "c ft", "cubic ft", "cubic foot", "cubic feet" : Return "cubicfoot"
            Case "$", "dollar", "dollars" : Return "dollar"
            ' "y" alone means yen, while the yard and year abbreviations are "yd" and "yr".
            Case "y", "yen" : Return "yen"
            Case "br pound", "british pound" : Return "britishpound"
            Case "euro", "euros" : Return "euro"
            ' The returned text matches the UnitClassType member name Unknown, but it is not the
            ' UnitText of any table entry.
            Case Else : Return "Unknown"
        End Select

    End Function


End Class
