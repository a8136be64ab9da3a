''' <summary>
''' The about and registration dialog. It shows the registered user, the key and the install date,
''' and gives back what was typed when OK is pressed, or what it was given otherwise. It judges no
''' key: the main form does.
''' </summary>
Public Class NewAbout
    Private lclUser As String = ""
    Private lclKey As String = ""
    Private lclInstallDate As Date = Today

    Public Property RegisteredUser As String
        Get
            Return lclUser
        End Get
        Set(value As String)
            lclUser = value
            InputUser.Text = value
        End Set
    End Property

    Public Property RegistrationKey As String
        Get
            Return lclKey
        End Get
        Set(value As String)
            lclKey = value
            InputKey.Text = value
        End Set
    End Property

    Public Property InstallDate As Date
        Get
            Return lclInstallDate
        End Get
        Set(value As Date)
            lclInstallDate = value
            InstallDateLabel.Text = "Installed " & Format(value, "Short Date")
        End Set
    End Property

    Private Sub NewAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        VersionLabel.Text = My.Application.Info.ProductName & " Version " & My.Application.Info.Version.ToString
        CopyrightLabel.Text = My.Application.Info.Copyright
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        lclUser = InputUser.Text
        lclKey = InputKey.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
