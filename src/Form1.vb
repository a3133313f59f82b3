''' <summary>
''' Handlers for a settings form: enabling and masking the password box, and adding or removing a
''' per-user Windows logon entry for the program.
''' </summary>
Public Class Form1
    Private Sub chkNeedPassword_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkNeedPassword.CheckedChanged
        ' Both password controls follow this checkbox.
        txtPassword.Enabled = chkNeedPassword.Checked
        chkPasswordChar.Enabled = chkNeedPassword.Checked
    End Sub

    Private Sub chkRunWithWindows_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRunWithWindows.CheckedChanged
        If chkRunWithWindows.Checked Then
            ' Under the current user's Run key, Windows starts this executable at logon.
            Using key = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run\")
                key.SetValue("SchulfixSmartphoneSync", My.Application.Info.DirectoryPath & "\SchulfixSmartphoneSync.exe")
            End Using

        Else
            Using key = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run\", True)
                ' False avoids an error if the value is already gone.
                key.DeleteValue("SchulfixSmartphoneSync", False)
            End Using
        End If
    End Sub

    Private Sub chkPasswordChar_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPasswordChar.CheckedChanged
        If chkPasswordChar.Checked Then
            ' Nothing clears the mask, so checked shows the password plainly.
            txtPassword.PasswordChar = Nothing
        Else
            txtPassword.PasswordChar = "*"
        End If
    End Sub
End Class
