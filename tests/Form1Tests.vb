Imports Xunit

' The three check boxes of the settings dialog, on a real Form1 (under Xvfb), not hidden by the status box.
Public Class Form1Tests
    <Fact>
    Sub KontrollkaestchenWirken()
        Using f As New Form1
            ' The status box must not cover any of the three password controls; the control's name
            ' becomes the failure message.
            For Each c As System.Windows.Forms.Control In {f.chkNeedPassword, f.txtPassword, f.chkPasswordChar}
                Assert.False(f.txtStatus.Bounds.IntersectsWith(c.Bounds), c.Name)
            Next
            f.chkNeedPassword.Checked = True
            Assert.True(f.txtPassword.Enabled AndAlso f.chkPasswordChar.Enabled)
            f.chkNeedPassword.Checked = False
            Assert.False(f.txtPassword.Enabled OrElse f.chkPasswordChar.Enabled)

            ' Checked means plain text (PasswordChar 0); unchecked masks with an asterisk.
            f.chkPasswordChar.Checked = True
            Assert.Equal(ChrW(0), f.txtPassword.PasswordChar)
            f.chkPasswordChar.Checked = False
            Assert.Equal("*"c, f.txtPassword.PasswordChar)

            ' The current user's Run key: checking writes a value named SchulfixSmartphoneSync
            ' pointing to the exe, and unchecking removes it, so the test leaves the key as it
            ' found it.
            Const strRun As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run\"
            f.chkRunWithWindows.Checked = True
            Assert.EndsWith("SchulfixSmartphoneSync.exe", CStr(My.Computer.Registry.CurrentUser.OpenSubKey(strRun).GetValue("SchulfixSmartphoneSync")))
            f.chkRunWithWindows.Checked = False
            Assert.Null(My.Computer.Registry.CurrentUser.OpenSubKey(strRun).GetValue("SchulfixSmartphoneSync"))
        End Using
    End Sub
End Class
