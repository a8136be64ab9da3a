#Region "CacheDataItem"

''' ---------------------------------------------------------------------------------------
''' <summary>
''' In-memory representation of an item for use in formula caching
''' </summary>
''' ---------------------------------------------------------------------------------------
<Serializable()> _
Public Class CacheDataItem
    Implements ICloneable


#Region "Fields, Properties et al"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Used as a key stored cache
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Private cacheDataKey As String

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Can contain single or multiple data elements representing the result of the formula
    ''' evaluation.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Private cacheDataArray As CacheDataItemValue()

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Key identifier.  Represents a formula and the parameter values concatenated together.
    ''' Never should be modified outside of the class.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property CacheKey() As String
        Get
            Return cacheDataKey
        End Get
        Set(ByVal Value As String)
            cacheDataKey = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Formula evaluation result
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Property CacheData() As CacheDataItemValue()
        Get
            Return cacheDataArray
        End Get
        Set(ByVal Value As CacheDataItemValue())
            cacheDataArray = Value
        End Set
    End Property
#End Region

#Region "Object Overrides"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Equality override based on member values, not references
    ''' </summary>
    ''' <param name="obj">object to compare to</param>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return (False)
        End If
        If Not (TypeOf obj Is CacheDataItem) Then
            Return (False)
        End If
        Dim lOther As CacheDataItem = DirectCast(obj, CacheDataItem)

        ' The key is compared first with String.Equals, which is ordinal and case-sensitive.
        ' Items with different keys are never equal, whatever their data.
        If Not String.Equals(cacheDataKey, lOther.cacheDataKey) Then
            Return False
        End If

        ' A null array matches only another null array, so an item with an empty array is not
        ' equal to one with no array.
        If cacheDataArray Is Nothing Then
            If lOther.cacheDataArray Is Nothing Then
                Return True
            Else
                Return False
            End If
        Else
            If lOther.cacheDataArray Is Nothing Then
                Return False
            Else
                If cacheDataArray.Length <> lOther.cacheDataArray.Length Then
                    Return False
                End If
                ' Elements are compared pairwise by position, so the same values in a
                ' different order do not match. A null element matches only a null in the same
                ' position. Other elements use CacheDataItemValue.Equals, which compares their
                ' parameter lists rather than references.
                For lCount As Integer = 0 To cacheDataArray.Length - 1
                    If cacheDataArray(lCount) Is Nothing Then
                        If lOther.cacheDataArray(lCount) Is Nothing Then
                            Continue For
                        Else
                            Return False
                        End If
                    Else
                        If cacheDataArray(lCount).Equals(lOther.cacheDataArray(lCount)) Then
                            Continue For
                        Else
                            Return False
                        End If
                    End If
                Next
                Return True
            End If
        End If
    End Function
#End Region

#Region "Interface implementations"
    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a deep copy of this object
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim iDataItem As New CacheDataItem
        iDataItem.cacheDataKey = Me.cacheDataKey
        ' Deep copy: the new array has the same length and each element is cloned, so changing
        ' an element in the copy leaves this item unchanged. The key string is shared, and
        ' strings cannot be changed in place. A null array stays null in the copy.
        If Me.cacheDataArray IsNot Nothing Then
            Dim iData(Me.cacheDataArray.Length - 1) As CacheDataItemValue
            For lCount As Integer = 0 To iData.Length - 1
                If Me.cacheDataArray(lCount) IsNot Nothing Then iData(lCount) = CType(Me.cacheDataArray(lCount).Clone, CacheDataItemValue)
            Next
            iDataItem.cacheDataArray = iData
        End If
        Return iDataItem
    End Function
#End Region

End Class

#End Region
