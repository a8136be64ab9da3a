' Pairs an amount of any type with a unit string and supports display, copying and value
' comparison.
#Region " NumUnit "

<Serializable()> _
Public Class NumUnit
    Implements ICloneable

    Private UnitType As String
    Private Amt As Object

    Public Property Unit() As String
        Get
            Return UnitType
        End Get
        Set(ByVal Value As String)
            UnitType = Value
        End Set
    End Property

    Public Property Amount() As Object
        Get
            Return Amt
        End Get
        Set(ByVal Value As Object)
            Amt = Value
        End Set
    End Property

    ''' <summary>
    ''' For unit "$" and amount 5 the result is "$5"; for unit "kg" and amount 12 it is "12 kg".
    ''' </summary>
    Public Overrides Function ToString() As String
        If UnitType = "$" Then
            Return UnitType & CStr(Amt)
        Else
            Return Amt.ToString & " " & UnitType
        End If
    End Function

    ''' <summary>
    ''' Value-type amounts are copied by assignment and ICloneable ones through Clone; any other
    ''' reference amount becomes Nothing in the copy.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim NU As New NumUnit

        NU.UnitType = Me.UnitType
        If Me.Amt Is Nothing Then
            NU.Amt = Nothing
        ElseIf Me.Amt.GetType.IsValueType Then
            NU.Amt = Me.Amt
        ElseIf TypeOf Me.Amt Is ICloneable Then
            Dim AmtObje As ICloneable = DirectCast(Amt, ICloneable)
            NU.Amt = AmtObje.Clone()
        Else
            NU.Amt = Nothing 'an uncloneable object
        End If
        Return NU
    End Function

    ''' <summary>
    ''' Units are compared with String.Equals, case-sensitive, called on this instance's unit, so it
    ''' must not be Nothing; amounts go through Object.Equals, so two Nothing amounts count as
    ''' equal.
    ''' </summary>
    Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse (Not TypeOf obj Is NumUnit) Then
            Return False
        End If
        Dim other As NumUnit = DirectCast(obj, NumUnit)
        If Not Me.UnitType.Equals(other.UnitType) Then
            Return False
        End If
        Return Object.Equals(Me.Amt, other.Amt)
    End Function
End Class

#End Region
