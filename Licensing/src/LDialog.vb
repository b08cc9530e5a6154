''' <summary>
''' Takes a license key from a text box and hands it to EasyLicensing.save_key; OK does nothing on
''' blank text. Both buttons disable themselves before closing, so one click cannot trigger the
''' action twice.
''' </summary>
Public Class LDialog

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        On Error Resume Next
        If Trim(Me.TextBox1.Text) <> "" Then
            Me.OK_Button.Enabled = False
            Me.Cancel_Button.Enabled = False
            ' Errors are swallowed inside save_key, so the dialog still returns OK when the key
            ' was not stored.
            EasyLicensing.save_key(TextBox1.Text)
            Me.DialogResult = Windows.Forms.DialogResult.OK
            TextBox1.Text = ""
            Me.Close()
        End If
        Err.Clear()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        On Error Resume Next
        Me.OK_Button.Enabled = False
        Me.Cancel_Button.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Err.Clear()
        Me.Close()
    End Sub

End Class
