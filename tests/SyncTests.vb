Imports System.IO
Imports Xunit

Public Class SyncTests
    Private Shared ReadOnly F As String = Programm.F
    Private Shared ReadOnly S As String = Programm.S

    <Fact>
    Sub GanzeSynchronisationUeberHttp()
        ' NachSyncBeenden=1: the program is expected to exit after the sync, as the last assert
        ' checks.
        Using p As New Programm("NachSyncBeenden=1")
            ' Anmelden returns the answer to sfo_DBV, which opens the table walk.
            Assert.Equal("TBL" & F & "start" & F & F, p.Anmelden())
            Dim zeilen As String = "NO" & F & "1" & F & "7" & F & "2" & S & "NO" & F & "1" & F & "8" & F & "3" & S
            Dim notiz As String = "CL" & F & "1" & F & "1" & F & "1" & F & "2" & F & "3.1.2026" & F & "Heft SB3 fehlt"
            ' 42 is the number of tables offered before TBL¤ende; the note's free text contains
            ' SB3 and must still come back whole.
            Assert.Equal(42, p.TabellenSenden(New Dictionary(Of String, String) From {{"CL", notiz & S}, {"NO", zeilen}}))
            Assert.Equal("DEL2" & F & "start", p.Senden("schulfix_start"))
            Dim antworten As List(Of String) = p.Empfangen()
            Assert.Contains("EXP" & F & "NO" & F & "1" & F & "7" & F & "2", antworten)
            Assert.Contains("EXP" & F & "NO" & F & "1" & F & "8" & F & "3", antworten)
            Assert.Contains("EXP" & F & notiz, antworten)
            Assert.True(p.Prozess.WaitForExit(10000))
        End Using
    End Sub

    <Fact>
    Sub ServerPasswortAusDerIniWirdGeprueft()
        Using p As New Programm(Programm.ServerPasswort("Tafel"))
            ' "Tafe", a prefix of the server password, must be refused.
            Assert.Equal("FEHLER" & F & "PWD" & F & "ungültiges Server-Passwort!" & F, p.Senden("sfo_CHK" & Programm.Kodieren("Tafe", 25)))
            p.Senden("sfo_USRLehrer")
            p.Senden("sfo_PWDgeheim")
            ' After the refused CHK the sync itself must fail too.
            Assert.StartsWith("FEHLER" & F, p.Senden("schulfix_start"))
            ' The right password sent by GET ?Schulfix= is accepted, and the program asks for the
            ' user.
            Assert.Equal("sfo_USR", p.Senden("sfo_CHK" & Programm.Kodieren("Tafel", 25), bGet:=True))
        End Using
    End Sub
End Class
