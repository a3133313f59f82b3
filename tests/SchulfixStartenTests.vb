Imports System.IO
Imports System.Text
Imports Xunit

' Schulfix_Starten itself: each line of palm.log that it knows, and no palm.log at all.
Public Class SchulfixStartenTests
    <Fact>
    Sub LogbuchZeilenWerdenZuAntworten()
        ' A temporary file stands in for palm.log through strSchulfixLogFile.
        Dim strLog As String = Path.GetTempFileName()
        ' /bin/true exits at once without touching the log, so each answer depends only on the
        ' text written just before the call.
        Module1.strSchulfixPfad = "/bin/true"
        Module1.strSchulfixLogFile = strLog
        ' Log text to expected answer; the keys show that extra text after a known phrase is
        ' ignored, and a leading blank line still yields OK, while unknown text gives an empty
        ' answer.
        Dim faelle As New Dictionary(Of String, String) From {
            {"PasswordResetOK", "PasswordResetOK"},
            {"PasswordResetFAILED", "PasswordResetFAILED"},
            {"nur Import-Vorschau erstellt", "Vorschau"},
            {vbCrLf & "OK, 12 Sätze", "OK"},
            {"Die App-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen.", "falscher Desktop"},
            {"abweichender Benutzer Lehrer, Sekretariat", "abweichender Benutzer"},
            {"FEHLER Schulfix: Desktop-Datenbank gesperrt!", "Datenbank gesperrt"},
            {"Fehler beim Validieren der Import-Daten", "Daten-Konvertierungs-Fehler"},
            {"falsches Schulfix-Passwort", "falsches Schulfix-Passwort"},
            {"falsches Server-Passwort", "falsches Server-Passwort"},
            {"Sie haben keine Zugriffsberechtigung fuer die MOBIL-Funktionen!", "Zugriffsberechtigung"},
            {"HotSync-Abbruch durch Benutzerwechsel", "Abbruch bei Benutzerwechsel"},
            {"Es wurden noch keine Parameter eingestellt", "Parameter fehlen"},
            {"Synchronisation wurde auf Anwender-Wunsch abgebrochen!", "Abbruch auf Wunsch"},
            {"Die App (iOS/Android)-Funktionen gehören nicht zu Ihrem lizenzierten Funktionsumfang!", "Lizenz fehlt"},
            {"etwas anderes", ""}}
        Try
            For Each fall In faelle
                File.WriteAllText(strLog, fall.Key & vbCrLf, Encoding.Default)
                Assert.Equal(fall.Value, Module1.Schulfix_Starten())
            Next
            ' After all cases, strUserSerie is expected to still hold the names that followed
            ' "abweichender Benutzer ", although later cases ran after it.
            Assert.Equal("Lehrer, Sekretariat", Module1.strUserSerie)
            File.Delete(strLog)
            Assert.Equal("kein Logbuch", Module1.Schulfix_Starten())
        Finally
            ' Deleting again covers an assert failing before the earlier delete; File.Delete does
            ' not throw for a missing file.
            File.Delete(strLog)
        End Try
    End Sub
End Class
