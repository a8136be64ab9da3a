' Keeps window placement and display preferences in public fields, each seeded with a default, and
' moves them to and from a file through BinaryFormatter. Save copies the fields into the nested
' serializable PreferencesFileStream and writes it. Load reads one back, with PreferencesBinder
' refusing every other type, and copies its values over the fields. A missing or unreadable file
' leaves the current values as they were.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Public Class QuateVan
    Public WindowLeft As Integer = 100
    Public WindowTop As Integer = 100
    Public WindowWidth As Integer = 1100
    Public WindowHeight As Integer = 600
    Public WindowMaximized As Boolean = False
    Public PrecedentsLevel As Integer = 3
    Public DependentsLevel As Integer = 3
    Public RngDisplayCurrent As Boolean = False
    Public RngDisplayRefs As Boolean = False
    Public NotifyErrors As Boolean = True
    Public DefaultDirectory As String = ""
    Public SmallIcons As Boolean = False
    Public GroupDependents As Boolean = False
    Public GroupPrecedents As Boolean = True
    ''' <summary>
    ''' Does nothing when the file is absent. The copy-back runs only after Deserialize returns, so
    ''' a failed read leaves every field unchanged, and the Catch hides the error.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)
        If File.Exists(FileName) Then
            Dim fs As FileStream = New FileStream(FileName, FileMode.Open)
            Dim f As BinaryFormatter = New BinaryFormatter()
            f.Binder = New PreferencesBinder()
            Try
                Dim ps As PreferencesFileStream = New PreferencesFileStream
                ' The binder is consulted during this call. An unexpected type name raises
                ' SerializationException, which the Catch below absorbs.
                ps = f.Deserialize(fs)
                fs.Close()

                Me.WindowLeft = ps.WindowLeft
                Me.WindowHeight = ps.WindowHeight
                Me.WindowTop = ps.WindowTop
                Me.WindowWidth = ps.WindowWidth
                Me.WindowMaximized = ps.WindowMaximized
                Me.PrecedentsLevel = ps.PrecedentsLevel
                Me.DependentsLevel = ps.DependentsLevel
                Me.NotifyErrors = ps.NotifyErrors
                Me.DefaultDirectory = ps.DefaultDirectory
                Me.SmallIcons = ps.SmallIcons
                Me.GroupDependents = ps.GroupDependents
                Me.GroupPrecedents = ps.GroupPrecedents
            Catch ex As Exception
                ' An error occured, ignore it and use defaults
            End Try
            ' Reached on both the success and failure paths, so the stream is released even after
            ' a failed read.
            fs.Close()
        End If
    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites any existing file. A write that fails part way leaves a truncated
    ''' file, which Load later cannot read, so the fields keep their current values.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        ' Create a file stream from the preferences
        Dim ps As New PreferencesFileStream
        ps.WindowLeft = Me.WindowLeft
        ps.WindowHeight = Me.WindowHeight
        ps.WindowTop = Me.WindowTop
        ps.WindowWidth = Me.WindowWidth
        ps.WindowMaximized = Me.WindowMaximized
        ps.DependentsLevel = Me.DependentsLevel
        ps.PrecedentsLevel = Me.PrecedentsLevel
        ps.NotifyErrors = Me.NotifyErrors
        ps.DefaultDirectory = Me.DefaultDirectory
        ps.SmallIcons = Me.SmallIcons
        ps.GroupDependents = Me.GroupDependents
        ps.GroupPrecedents = Me.GroupPrecedents

        ' Write the file
        Dim fs As FileStream = New FileStream(FileName, FileMode.Create)
        Dim f As BinaryFormatter = New BinaryFormatter()
        ' The file is closed even when the write fails.
        Try
            f.Serialize(fs, ps)
        Finally
            fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Its defaults match QuateVan's fields. The field names identify the data in the file, so
    ''' renaming one here stops files already saved from being read.
    ''' </summary>
    <Serializable()> Private Class PreferencesFileStream
        Public WindowLeft As Integer = 100
        Public WindowTop As Integer = 100
        Public WindowWidth As Integer = 1100
        Public WindowHeight As Integer = 600
        Public WindowMaximized As Boolean = False
        Public PrecedentsLevel As Integer = 3
        Public DependentsLevel As Integer = 3
        Public NotifyErrors As Boolean = True
        Public DefaultDirectory As String = ""
        Public SmallIcons As Boolean = False
        Public GroupDependents As Boolean = False
        Public GroupPrecedents As Boolean = True
    End Class

    ' Only the preferences type may be read back from the file
    Private Class PreferencesBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Only the full type name is compared, and the assembly name is ignored. For this
            ' nested class that name ends in "QuateVan+PreferencesFileStream".
            If typeName = GetType(PreferencesFileStream).FullName Then
                Return GetType(PreferencesFileStream)
            End If
            Throw New SerializationException("Unexpected type in preferences file.")
        End Function
    End Class

End Class
