' Runs a SQL statement over an OLE DB connection and turns the result table into a ParameterArray
' of typed values, with one inner array per column. Every read of asParameterArray or CacheData
' opens a new connection and runs the query again; the class stores no rows itself. CacheData
' wraps the result under a key made from the connection string and the SQL, for a caller-side
' cache. Failures are not thrown: they are kept in lclEx, and hasError, asParameterArray,
' CacheData and VariableList check it.
Imports System.Xml.Serialization
Imports System.Data.OleDb
Public Class SQLReader

    'This class is mainly a way to make ODBC/SQL requests with caching capability. 

    Private lclConn As String = String.Empty
    Private lclSQLString As String = String.Empty
    ''' <summary>
    ''' Holds the failure from the latest ProcessSQLData call, and Nothing when that call succeeded
    ''' or no read has run yet.
    ''' </summary>
    Private lclEx As Exception = Nothing

    ''' <summary>
    ''' Holds the column names of the latest successful read; a failed read leaves the old list in
    ''' place, but VariableList hides it while hasError is true.
    ''' </summary>
    Private VarList As New ArrayList


    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only stores the two strings; nothing is opened until a property that reads data is used.
    ''' </summary>
    Public Sub New(ByVal Connection As String, ByVal SQL As String)
        lclConn = Connection
        lclSQLString = SQL
    End Sub

    Public Property ConnectionString() As String
        Get
            Return lclConn
        End Get
        Set(ByVal value As String)
            lclConn = value
        End Set
    End Property

    Public Property SQLString() As String
        Get
            Return lclSQLString
        End Get
        Set(ByVal value As String)
            lclSQLString = value

        End Set
    End Property

    ''' <summary>
    ''' Each get runs the query again, so two reads in a row cost two round trips.
    ''' </summary>
    Public ReadOnly Property asParameterArray() As ParameterArray
        Get
            Dim array As ParameterArray = ProcessSQLData(lclConn, lclSQLString)

            ' A query that returns no columns gives Nothing without setting an error, so callers
            ' need to check for Nothing as well as hasError.
            If hasError Then Return Nothing

            Return array
        End Get
    End Property

    Public ReadOnly Property CacheData() As CacheDataItem
        Get
            Dim values() As CacheDataItemValue = Nothing
            Dim array As ParameterArray = ProcessSQLData(lclConn, lclSQLString)
            If hasError Then
                Return Nothing
            End If

            ' This fails when the query produced no columns (array is Nothing), so that case also
            ' returns Nothing.
            If TypeOf array Is ParameterArray Then
                ReDim values(0)
                values(0) = New CacheDataItemValue
                values(0).ValueArray = array
                Dim S As CacheDataItem = New CacheDataItem

                ' The key is plain concatenation: for example, connection "Provider=X;" and SQL
                ' "SELECT 1" give "Provider=X;SELECT 1".
                S.CacheKey = CacheKey
                S.CacheData = values
                Return S
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CacheKey() As String
        Get
            Return lclConn & lclSQLString
        End Get
    End Property

    Public ReadOnly Property hasError() As Boolean
        Get
            If lclEx Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property Exception() As System.Exception
        Get
            Return lclEx
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing after a failed read rather than the column names of an earlier read.
    ''' </summary>
    Public ReadOnly Property VariableList() As System.Collections.ArrayList
        Get
            If Not hasError Then Return VarList
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Reads from the lclConn and lclSQLString fields and returns Nothing on any failure, after
    ''' recording it in lclEx.
    ''' </summary>
    Private Function ProcessSQLData(ByVal connStr As String, ByVal sqlStatement As String) As ParameterArray
        ' An error from an earlier read is cleared, so a corrected query reads again.
        lclEx = Nothing
        Try



            Dim Conn As New OleDbConnection(lclConn)
            ' Records whether Open succeeded, so the OleDbException handler calls Close only on a
            ' connection that was opened.
            Dim blnOpenA As Boolean = False
            Try
                Conn.Open()
                blnOpenA = True

                Dim Cmd As OleDbCommand = Conn.CreateCommand
                Cmd.CommandText = lclSQLString

                'We will use a Data Adapter to create a data table in memory.
                'will return it when complete
                Dim DtA As New OleDbDataAdapter(Cmd)
                Dim Pary As ParameterArray
                Dim tbl As New DataTable
                ' Loads the whole result into memory before any conversion takes place.
                DtA.Fill(tbl)
                DtA.Dispose()
                Cmd.Dispose()

                Pary = FillArrayfromTable(tbl)

                ' The variable list is replaced only on this success path, after the values have
                ' been converted without error.
                VarList = PopulateVariableList(tbl)

                Conn.Close()


                Return Pary


            Catch exA As OleDbException
                ' When Open itself failed, there is nothing to close, so only the error is stored.
                If blnOpenA = False Then


                    lclEx = exA
                    Return Nothing

                End If
                Conn.Close()
                lclEx = exA
                Return Nothing

            Finally
                ' Any other failure, such as a value that cannot be converted, closes it too.
                Conn.Dispose()
            End Try


        Catch ex As Exception


            ' Catches non-OLE DB failures, such as a bad connection string passed to the
            ' OleDbConnection constructor or a cast that fails in FillArrayfromTable.
            lclEx = ex
            Return Nothing

        End Try

    End Function

    Private Function PopulateVariableList(ByVal tbl As DataTable) As ArrayList
        Dim A As New ArrayList
        For i As Integer = 0 To tbl.Columns.Count - 1
            A.Add(tbl.Columns(i).ColumnName)
        Next
        Return A
    End Function

    ''' <summary>
    ''' Builds the result column by column: a table with 2 columns and 3 rows gives 2 inner arrays
    ''' of 3 values each, and the row order is kept within each column.
    ''' </summary>
    Private Function FillArrayfromTable(ByVal Tbl As DataTable) As ParameterArray
        Dim X As Object
        Dim StoreVal As New ParameterArray
        For j As Integer = 0 To Tbl.Columns.Count - 1
            Dim A As New ParameterArray
            For i As Integer = 0 To Tbl.Rows.Count - 1


                X = Tbl.Rows(i)(j)

                ' Nulls become an SGNull placeholder instead of being skipped, so index i means
                ' the same row in every column.
                If X Is System.DBNull.Value OrElse TypeOf (X) Is System.DBNull OrElse X Is Nothing Then
                    A.Add(New GalteNor.RulesBase.SGNull(False))
                    Continue For
                End If


                If TypeOf (X) Is System.Data.SqlTypes.SqlInt16 Or TypeOf (X) Is System.Data.SqlTypes.SqlInt32 Or TypeOf (X) Is System.Data.SqlTypes.SqlInt64 Or TypeOf (X) Is Int16 Or TypeOf (X) Is Int64 Or TypeOf (X) Is Int32 Or TypeOf (X) Is Short Or TypeOf (X) Is System.Int32 Or TypeOf (X) Is Long Then
                    ' Integer kinds are stored as Long.
                    Dim LngA As Long = CType(X, Long)

                    ' For example, an Int16 value of 5 is stored as 5L.
                    A.Add(LngA)


                ElseIf TypeOf (X) Is System.Data.SqlTypes.SqlDouble Or TypeOf (X) Is System.Data.SqlTypes.SqlMoney Or TypeOf (X) Is System.Data.SqlTypes.SqlSingle Or TypeOf (X) Is Double Or TypeOf (X) Is Single Or TypeOf (X) Is System.Data.SqlTypes.SqlDecimal Or TypeOf (X) Is Decimal Then
                    ' Decimal and currency kinds keep their fractions as Double.
                    Dim dblA As Double = CType(X, Double)

                    ' Values with more precision than Double holds are rounded here.
                    A.Add(dblA)



                ElseIf TypeOf (X) Is System.Data.SqlTypes.SqlDateTime Or TypeOf (X) Is System.DateTime Then
                    Dim dt As System.DateTime = CType(X, System.DateTime)

                    A.Add(dt)


                ElseIf TypeOf (X) Is System.Data.SqlTypes.SqlBoolean Or TypeOf (X) Is Boolean Then
                    Dim Bl As Boolean = CType(X, Boolean)

                    A.Add(Bl)


                Else
                    ' Any other value is turned into text, has its operator characters replaced
                    ' and is wrapped in a Variable; for example, "a+b(c)" becomes the Variable
                    ' "a_b_c_".
                    Dim S As String = replaceOperators(CType(X, String))
                    Dim Var As New GalteNor.RulesBase.Variable(S)
                    A.Add(Var)


                End If

            Next

            StoreVal.Add(A)
        Next

        ' A single-column result is returned as that column's own array rather than nested, so
        ' callers get different shapes depending on the column count.
        Select Case StoreVal.Count
            Case 0
                Return Nothing
            Case 1
                Return StoreVal.Item(0)
            Case Else
                Return StoreVal

        End Select

    End Function

    ''' <summary>
    ''' Replaces each character in the set with an underscore, so the returned text holds none of
    ''' those operator characters.
    ''' </summary>
    Private Function replaceOperators(ByVal S As String) As String

        Dim T As String = S
        For Each c As Char In "(){}[]*/+-=<>^,"

            T = T.Replace(c, "_")
        Next
        Return T
    End Function
End Class
