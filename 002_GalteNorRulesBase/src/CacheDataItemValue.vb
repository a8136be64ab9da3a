''' ---------------------------------------------------------------------------------------
''' <summary>
''' A cache data item can be either a single item or a parameter array
''' this class holds both types
''' </summary>
''' ---------------------------------------------------------------------------------------
<Serializable()> _
Public Class CacheDataItemValue
    Implements ICloneable


#Region "Fields, Properties et al"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Can contain one or more data elements. Previously, the serialized version did not
    ''' contain this element in the case of a single element, thus this name.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Private valueDataArray As ParameterArray

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Property holding the data elements
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property Items() As ParameterArray
        Get
            Return valueDataArray
        End Get
        Set(ByVal Value As ParameterArray)
            valueDataArray = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' XML represention of Parameter Array
    ''' </summary>
    ''' <remarks>the XML serializer has problems writing an empty element into a 
    ''' parameter array, therefore, replace with an sgnull obj which writes fine</remarks>
    ''' ---------------------------------------------------------------------------------------
    <Xml.Serialization.XmlIgnore()> _
    Public Property ValueArray() As ParameterArray
        Get
            ' Builds a new list on every call. A null Items yields an empty list. Each null
            ' entry becomes an SGNull so the XML writer has an element to write, for example
            ' Items {a, Nothing} reads back as {a, SGNull}.
            Dim iParamArray As New ParameterArray

            If Not (Me.valueDataArray Is Nothing) Then
                For lCount As Integer = 0 To Me.valueDataArray.Count - 1
                    If Me.valueDataArray(lCount) Is Nothing Then
                        iParamArray.Add(New SGNull)
                    Else
                        iParamArray.Add(Me.valueDataArray(lCount))
                    End If
                Next
            End If
            Return iParamArray
        End Get
        Set(ByVal Value As ParameterArray)
            ' This is the reverse of the getter. The stored list is replaced by a new one with
            ' every SGNull turned back into Nothing, so writing back a value read from
            ' ValueArray restores the original nulls.
            Me.valueDataArray = New ParameterArray
            For lCount As Integer = 0 To Value.Count - 1
                If TypeOf Value(lCount) Is SGNull Then
                    valueDataArray.Add(Nothing)
                Else
                    valueDataArray.Add(Value(lCount))
                End If
            Next
        End Set
    End Property
#End Region

#Region "Object Overrides"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Value comparison
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not (TypeOf obj Is CacheDataItemValue) Then
            Return (False)
        End If
        Dim lOther As CacheDataItemValue = DirectCast(obj, CacheDataItemValue)
        ' Shared Object.Equals treats two null lists as equal and a single null list as
        ' unequal. Otherwise it uses ParameterArray's own Equals.
        Return Object.Equals(valueDataArray, lOther.valueDataArray)
    End Function
#End Region

#Region "Interface implementations"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Clone method for value Conditional semantics
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim iCIValue As New CacheDataItemValue
        ' A null list stays null in the copy instead of becoming empty, so the copy still
        ' compares equal under Equals.
        If Me.valueDataArray IsNot Nothing Then
            iCIValue.valueDataArray = DirectCast(Me.valueDataArray.Clone, ParameterArray)
        End If
        Return iCIValue
    End Function
#End Region

End Class
