
' Builds one shared table of rule functions, keyed by Name, when the shared instance is first
' created. GetFunctionByName lowercases the requested name, so only lowercase keys can match; no
' match returns Nothing and a Nothing name throws ArgumentNullException.
Namespace Functions
Public Class FunctionFactory
    Private Sub New()
        Me.functionTable = New Dictionary(Of String, IRuleFunction)()

        Dim fnInfo As New ExcelFunction()
        Me.functionTable.Add(fnInfo.Name, fnInfo)

        Dim sqlFn As New SqlFunction()
        Me.functionTable.Add(sqlFn.Name, sqlFn)
    End Sub


    Private Shared instance As New FunctionFactory()

    Private functionTable As Dictionary(Of String, IRuleFunction)

    Public Shared Function GetFunctionByName(ByVal name As String) As IRuleFunction
        If name Is Nothing Then
            Throw New System.ArgumentNullException("name")
        End If
        Dim result As IRuleFunction = Nothing
        If instance.functionTable.TryGetValue(name.ToLower, result) Then
            Return result
        Else
            Return Nothing
        End If
    End Function


End Class
End Namespace
