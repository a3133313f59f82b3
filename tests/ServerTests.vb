Imports System.IO
Imports Xunit

' Password reset, preview, error answers, sync log and console view, against the running program.
Public Class ServerTests
    Private Shared ReadOnly F As String = Programm.F
    Private Shared ReadOnly S As String = Programm.S

    <Fact>
    Sub PasswortReset()
        ' NachSyncBeenden=0, where SyncTests uses 1 and waits for the exit; here both resets go to
        ' the same running instance.
        Using p As New Programm("NachSyncBeenden=0")
            For Each strGUID As String In {"{6F1C2A80-3B5D-4E7A-9C11-2D4E5F607182}", "{00000000-0000-0000-0000-000000000000}"}
                p.Senden("sfo_CHK")
                p.Senden("sfo_USRLehrer")
                p.Senden("sfo_PWDgeheim")
                Assert.Equal(If(strGUID.StartsWith("{6F"), "PasswordResetOK", "PasswordResetFAILED"), p.Senden("sfo_GUI" & strGUID))
            Next
        End Using
    End Sub

    <Fact>
    Sub NurVorschau()
        Using p As New Programm()
            Dim strINI As String = Path.Combine(p.Ordner, "schulfix.ini")
            File.WriteAllText(strINI, File.ReadAllText(strINI).Replace("Vorschau=0", "Vorschau=1"))
            p.Anmelden()
            Assert.StartsWith("VORSCHAU" & F, p.Senden("schulfix_start"))
        End Using
    End Sub

    <Fact>
    Sub FehlerAntworten()
        Using p As New Programm()
            p.Anmelden(strUser:="Fremder")
            Assert.Equal("FEHLER" & F & "USR" & F & "ungültiger Benutzer" & F & "Lehrer", p.Senden("schulfix_start"))
            ' A second login on the same process, now with the right user but a wrong password.
            p.Anmelden(strPWD:="falsch")
            Assert.Equal("FEHLER" & F & "PWD" & F & "ungültiges Benutzer-Passwort" & F, p.Senden("schulfix_start"))
            ' After the failed sync a fresh sfo_CHK asks for the user again; a second CHK straight
            ' after it is answered as a double sync.
            Assert.Equal("sfo_USR", p.Senden("sfo_CHK"))
            Assert.Equal("sfo_DOPPELSYNC", p.Senden("sfo_CHK"))
        End Using
    End Sub

    ' SyncLogDaten writes the received rows alone; SyncLogAlles every message, with the passwords masked.
    <Fact>
    Sub SyncLog()
        Dim strZeile As String = "NO" & F & "1" & F & "7" & S
        For Each strINI As String In {"SyncLogDaten=1", "SyncLogAlles=1"}
            Using p As New Programm(Programm.ServerPasswort("Tafel") & strINI)
                ' The server password travels after sfo_CHK, coded by Kodieren with 25, not the
                ' default 17.
                p.Senden("sfo_CHK" & Programm.Kodieren("Tafel", 25))
                p.Senden("sfo_USRLehrer")
                p.Senden("sfo_PWDgeheim")
                p.Senden("sfd_" & strZeile)
                Dim strLog As String = File.ReadAllText(Path.Combine(p.Ordner, "SchulfixAppSync.log"))
                Assert.Contains("Programmstart", strLog)
                If strINI = "SyncLogDaten=1" Then
                    ' SyncLogDaten: the log ends with the row alone, without its sfd_ prefix.
                    Assert.EndsWith(vbLf & strZeile, strLog)
                Else
                    ' SyncLogAlles: the messages are appended one after another with no separator,
                    ' and both the coded server password and the user password are left out.
                    Assert.EndsWith(vbLf & "sfo_CHKsfo_USRLehrersfo_PWDsfd_" & strZeile, strLog)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Sub KonsolenAnsicht()
        For Each strAnsicht As String In {"", "daten", "alles"}
            Using p As New Programm(Programm.ServerPasswort("Tafel") & "Ansicht=" & strAnsicht)
                p.Senden("sfo_CHK" & Programm.Kodieren("Tafel", 25))
                p.Senden("sfo_USRLehrer")
                p.Senden("sfd_NO" & F & "1" & F & "7" & S)
                p.Senden("TBL_OK")
                ' Console lines arrive asynchronously through OutputDataReceived, so the test
                ' waits before reading them.
                Threading.Thread.Sleep(500)
                Dim strKonsole As String = p.Konsole
                Select Case strAnsicht
                    Case ""
                        ' The default view prints a dotted OK line per message and no content, so
                        ' the user name must not appear.
                        Assert.Contains(vbLf & "............ OK", strKonsole.Replace(vbCr, ""))
                        Assert.DoesNotContain("Lehrer", strKonsole)
                    Case "daten"
                        ' The daten view shows the server password as one X per character and the
                        ' row's table name as XX.
                        Assert.Contains("CHKXXXXX" & vbLf, strKonsole.Replace(vbCr, ""))
                        Assert.Contains("USRLehrer", strKonsole)
                        Assert.Contains("XX" & F & "1" & F & "7", strKonsole)
                    Case "alles"
                        ' The alles view shows each message as received, prefixes included.
                        Assert.Contains("sfo_USRLehrer", strKonsole)
                        Assert.Contains("sfd_NO" & F & "1" & F & "7", strKonsole)
                End Select
            End Using
        Next
    End Sub
End Class
