' Stand-in for the desktop program schulfix.exe, which SchulfixAppSync starts to import what the
' phone sent (palm.imp) and to export what goes back (palm.exp), leaving its answer in palm.log.
' It is no database: it knows one user, its PC GUID, its database version and whether it only
' previews from schulfix.ini beside it, and hands the phone's rows back with its own records.
Imports System.IO
Imports System.Text

Module Schulfix
    Private ReadOnly FeldT As String = Chr(164)
    Private ReadOnly SatzT As String = Chr(165)

    Sub Main(ByVal args() As String)
        Dim strPfad As String = AppDomain.CurrentDomain.BaseDirectory
        Dim daten As New Dictionary(Of String, String)
        For Each strZeile As String In File.ReadAllLines(Path.Combine(strPfad, "schulfix.ini"))
            Dim t As Integer = strZeile.IndexOf("="c)
            If t > 0 Then daten(strZeile.Substring(0, t).Trim) = strZeile.Substring(t + 1).Trim
        Next
        ' Under Mono the tab-separated fields arrive as separate arguments; an empty one drops out.
        Dim Feld = Function(i As Integer) If(i < args.Length, args(i), "")

        Dim strLog As String
        Select Case Feld(0)
            Case "/smpp:"
                strLog = If(args.Length > 3 AndAlso args(args.Length - 1) = daten("PCGUID"), "PasswordResetOK", "PasswordResetFAILED")
            Case "/smph:"
                If Feld(1) <> daten("Benutzer") Then
                    strLog = "abweichender Benutzer " & daten("Benutzer")
                ElseIf Feld(2) <> daten("Passwort") Then
                    strLog = "falsches Schulfix-Passwort"
                ElseIf daten("Vorschau") = "1" Then
                    strLog = "nur Import-Vorschau"
                Else
                    Exportieren(strPfad, daten)
                    strLog = "OK"
                End If
            Case Else
                Return
        End Select
        File.WriteAllText(Path.Combine(strPfad, "palm.log"), strLog & vbCrLf, Encoding.Default)
    End Sub

    ' palm.exp: an empty record 0, P_DB (characters 11 to 14 the database version), P_NO, the phone's
    ' rows but for its pictures, then an SB record for each SchNr_Nr.bmp in Smartphone.ns/bilder.
    Private Sub Exportieren(ByVal strPfad As String, ByVal daten As Dictionary(Of String, String))
        Dim saetze As New List(Of String) From {""}
        saetze.Add(String.Join(FeldT, "P_DB", Format(CInt(daten("DBVersion")), "000000000"), daten("DBVersion"), daten("Benutzer"), "0", "", daten("PCGUID"), "1", "1", "0"))
        saetze.Add(String.Join(FeldT, "P_NO", "0", "0.25", "0.25", "1", "1", "2", "1", "2", "0", "0", "0", "1", "1", "0", "0", "0", "0", "1", "2", "0"))

        Dim strImport As String = Path.Combine(strPfad, "palm.imp")
        If File.Exists(strImport) Then
            For Each strSatz As String In File.ReadAllText(strImport, Encoding.Default).TrimEnd(vbCr(0), vbLf(0)).Split(CChar(SatzT))
                Dim strTabelle As String = strSatz.Split(CChar(FeldT))(0)
                If strSatz <> "" AndAlso strTabelle <> "SB" AndAlso strTabelle <> "SB3" Then saetze.Add(strSatz)
            Next
        End If

        Dim strBilder As String = Path.Combine(strPfad, "Smartphone.ns", "bilder")
        If Directory.Exists(strBilder) Then
            For Each strBild As String In Directory.GetFiles(strBilder, "*.bmp")
                Dim teile() As String = Path.GetFileNameWithoutExtension(strBild).Split("_"c)
                If teile.Length = 2 Then saetze.Add(String.Join(FeldT, "SB", teile(0), teile(1)))
            Next
        End If
        File.WriteAllText(Path.Combine(strPfad, "palm.exp"), String.Join(SatzT, saetze), Encoding.Default)
    End Sub
End Module
