Imports System
Public Class ErrorHandlerForm

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The text is fixed here, so later changes to ErrorHandler properties do not reach an open
    ''' form.
    ''' </summary>
    Public Sub New(ByVal _Location As String, ByVal _Action As String, ByVal _FileRef As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'build the structure of the string which is to be displayed in the textbox
        Dim DisplayString As String = "Location: " & _Location & vbCrLf
        DisplayString = DisplayString & "Action: " & _Action & vbCrLf
        DisplayString = DisplayString & "File: " & _FileRef & vbCrLf

        ' Add any initialization after the InitializeComponent() call.
        ErrorText.Text = DisplayString

    End Sub

    Private Sub OK_Button_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult first makes ShowDialog in ErrorHandler return OK.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
