' Logs an error as one line "Location, Action, FileReference" and, when asked, shows it in a modal
' ErrorHandlerForm. Both happen inside the constructor, so creating an ErrorHandler is the whole
' act of reporting. Write appends to the given log file, falls back to SSAError.Log in the
' directory of FileReference, and shows a message box if both writes fail.
Imports System
Imports System.IO
Imports System.IO.File
Public Class ErrorHandler


    Private lclLogFileName As String
    Private lclLocation As String
    Private lclAction As String
    Private lclFileRef As String
    Private lclShowMsg As Boolean

    Public Sub New(ByVal _LogFileName As String, ByVal _Location As String, ByVal _Action As String, _
                        ByVal _FileRef As String, ByVal _ShowDialog As Boolean)
        lclLogFileName = _LogFileName
        lclLocation = _Location
        lclAction = _Action
        lclFileRef = _FileRef
        lclShowMsg = _ShowDialog

        ' The fields must be set before Write, since it reads them through the properties.
        Write()
        If _ShowDialog = True Then ShowDialogMessage()

    End Sub

    ''' <summary>
    ''' Changing a property after construction affects only later calls to Write, as the constructor
    ''' has already logged.
    ''' </summary>
    Public Property Location() As String
        Get
            Return lclLocation
        End Get
        Set(ByVal Value As String)
            lclLocation = Value
        End Set
    End Property

    Public Property Action() As String
        Get
            Return lclAction
        End Get
        Set(ByVal Value As String)
            lclAction = Value
        End Set
    End Property

    Public Property FileReference() As String
        Get
            Return lclFileRef
        End Get
        Set(ByVal Value As String)
            lclFileRef = Value
        End Set
    End Property

    Public Sub Write()
        Try
            ' Create an instance of StreamWriter to write text to a file; it is closed even when
            ' the write fails.
            Using sw As New StreamWriter(lclLogFileName, True)
                ' Add some text to the file.
                sw.WriteLine(Location & ", " & Action & ", " & FileReference)
            End Using
        Catch ex As Exception
            Try
                ' Fallback log beside the referenced file, holding the same line.
                Dim ErrorFileLoc As String = System.IO.Path.GetDirectoryName(FileReference) + "\SSAError.Log"
                ' Create an instance of StreamWriter to write text to a file.
                Using sw As New StreamWriter(ErrorFileLoc, True)
                    ' Add some text to the file.
                    sw.WriteLine(Location & ", " & Action & ", " & FileReference)
                End Using
            Catch ex2 As Exception
                Dim DisplayMsg As String = "The Error Log could not be created and returned this message: " & ex2.Message & vbCr
                DisplayMsg = DisplayMsg & "Original Error: " & Location & "," & Action & "," & FileReference
                MsgBox(DisplayMsg, MsgBoxStyle.Critical, "Auditor Error")
            End Try
        End Try

    End Sub

    Private Sub ShowDialogMessage()
        Dim dlgErrorForm As ErrorHandlerForm = New ErrorHandlerForm(Location, Action, FileReference)
        dlgErrorForm.ShowDialog()
        ' A form shown with ShowDialog is not disposed when closed, so it is disposed here.
        dlgErrorForm.Dispose()
    End Sub


End Class
