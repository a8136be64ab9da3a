Imports GalteNor.RulesBase.Evaluation
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

''' <summary>
''' Named variable whose text is matched against variable names from a data source.
''' </summary>
<System.Serializable()> _
Public Class Variable
    'The intended purpose of this class is to be used as a "Named variable"
    'In Execute or Report... e.g. A parameter array with a collection of variable objects populated from
    'a datasource. You can create instances of this variable, and set its text to one of the variable names
    'and pass it as a parameter in an Execute or Report
    Implements System.ICloneable

    Private VarText As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal varTextStr As String)
        VarText = varTextStr
    End Sub
    Public Property Text() As String
        Get
            Return VarText
        End Get
        Set(ByVal value As String)
            VarText = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return If(VarText, String.Empty)
    End Function

    ''' <summary>
    ''' Kept out of XML serialization; returns a new one-item array holding this instance on every
    ''' read.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property ToParameter() As ParameterArray
        Get
            Dim pa As New ParameterArray
            pa.Add(Me)
            Return pa
        End Get
    End Property

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy has the same text but is a different instance.
        Dim v As New Variable()
        v.VarText = Me.VarText
        Return v
    End Function
    ''' <summary>
    ''' Two variables are equal when their text matches, including when both texts are Nothing.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is Variable Then
            Return False
        End If
        Dim v As Variable
        v = CType(obj, Variable)
        Return System.Object.Equals(VarText, v.VarText)
    End Function
    ''' <summary>
    ''' Follows Equals, so equal variables find each other as keys.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If VarText Is Nothing Then Return 0
        Return VarText.GetHashCode
    End Function


End Class
