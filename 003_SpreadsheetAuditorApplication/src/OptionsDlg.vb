''' <summary>
''' Shows a dialog whose controls edit a QuateVan settings object. Setting Preferences loads a given
''' object into the controls, and reading it writes the control values back into that same object
''' and returns it. OK and Cancel only set DialogResult and close the dialog, so the caller reads
''' Preferences afterwards.
''' </summary>
Public Class OptionsDlg
    Dim P As QuateVan = New QuateVan

    Public Property Preferences() As QuateVan
        Get
            P.DefaultDirectory = InputDefaultDir.Text
            P.DependentsLevel = InputDepLevels.Value
            P.PrecedentsLevel = InputPrecLevels.Value
            P.GroupDependents = InputDepGrp.Checked
            P.GroupPrecedents = InputPrecGrp.Checked
            P.NotifyErrors = InputNotify.Checked
            Return P
        End Get

        Set(value As QuateVan)
            ' A Nothing value is ignored, so the previous object and control values stay in place.
            If value IsNot Nothing Then
                P = value
                InputDefaultDir.Text = P.DefaultDirectory
                InputDepLevels.Value = P.DependentsLevel
                InputPrecLevels.Value = P.PrecedentsLevel
                InputDepGrp.Checked = P.GroupDependents
                InputPrecGrp.Checked = P.GroupPrecedents
                InputNotify.Checked = P.NotifyErrors
            End If
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
