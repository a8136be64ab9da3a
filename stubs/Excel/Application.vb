' A stand-in for Microsoft Excel, which can't be had here: only the members the project calls, doing
' the work through the ClosedXML package. See the README.
Imports System.Runtime.InteropServices

Public Enum XlWindowState
    xlMinimized = -4140
    xlNormal = -4143
End Enum

Public Enum XlFileFormat
    xlXMLSpreadsheet = 46
End Enum

''' <summary>
''' The running "Excel": its open workbooks, the active one and a few window settings that have
''' nothing to show here.
''' </summary>
<ProgId("Excel.Application"), ComVisible(True)>
Public Class Application
    Private lclWorkbooks As New Workbooks(Me)

    Public Property Visible As Boolean
    Public Property WindowState As XlWindowState = XlWindowState.xlNormal
    Public Property DisplayAlerts As Boolean = True
    Friend Property ActiveWorkbookValue As Workbook

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return lclWorkbooks
        End Get
    End Property

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return ActiveWorkbookValue
        End Get
    End Property

    ''' <summary>
    ''' The sheets of the active workbook.
    ''' </summary>
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return ActiveWorkbook.Worksheets
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return ActiveWorkbook.ActiveSheet
        End Get
    End Property

    ''' <summary>
    ''' Closes every workbook without saving.
    ''' </summary>
    Public Sub Quit()
        For Each W As Workbook In lclWorkbooks.ToArray
            W.Close(False)
        Next
    End Sub
End Class

Public Class Workbooks
    Inherits List(Of Workbook)
    Private lclApplication As Application

    Friend Sub New(ByVal App As Application)
        lclApplication = App
    End Sub

    ''' <summary>
    ''' 1-based, as in Excel.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As Workbook
        Get
            Return MyBase.Item(Index - 1)
        End Get
    End Property

    ''' <summary>
    ''' Reads .xlsx and .xlsm (and their templates); any other file raises an error, as Excel does
    ''' for a file it cannot open. The opened workbook becomes the active one.
    ''' </summary>
    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
        Dim FullName As String = IO.Path.GetFullPath(Filename)
        Select Case IO.Path.GetExtension(FullName).ToLower
            Case ".xlsx", ".xlsm", ".xltx", ".xltm"
            Case Else
                Throw New COMException("Excel cannot open the file '" & IO.Path.GetFileName(FullName) & "': this file format is not supported.")
        End Select
        If Not IO.File.Exists(FullName) Then Throw New IO.FileNotFoundException("'" & FullName & "' could not be found.", FullName)
        Dim W As New Workbook(lclApplication, FullName)
        Add(W)
        lclApplication.ActiveWorkbookValue = W
        Return W
    End Function
End Class
