Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Net.Sockets
''' <summary>
''' Runs a console sync server that sits beside a desktop executable in the same folder. It reads
''' its settings from an INI file, then waits for a phone over HTTP (HttpListener) or a raw
''' TCP/WebSocket connection and drives a request-by-request protocol whose messages are XOR-encoded
''' with Kodieren and split by FeldT and SatzT. A sync runs in this order: sfo_ login and option
''' steps, then table schemas sent to the phone while its sfo_ data chunks are collected into an
''' import file, then a desktop run through Schulfix_Starten whose log is classified, and finally
''' the desktop's export records and images sent back one acknowledgment at a time. All progress
''' lives in module-level fields (indexes, flags, buffers), so each handler depends on earlier steps
''' having set them.
''' </summary>
Module Module1

    ''' <summary>
    ''' strImportFile, strExportFile and strSchulfixLogFile are the three exchange files in the
    ''' program folder; Main fills them, the sfo_CHK handlers delete them at the start of a sync and
    ''' the final export step deletes them again. strUser and strPWD hold the phone's sfo_USR and
    ''' sfo_PWD values and travel onward only inside the command line built by Schulfix_Starten.
    ''' </summary>
    Public strImportFile, strExportFile, strSchulfixLogFile, strLogFile, strUser, strPWD As String
    ''' <summary>
    ''' Set from a "/usr:" command-line argument; when it is not empty, the socket server relaunches
    ''' the desktop executable with it and AufrufPwd after a completed export and then ends.
    ''' </summary>
    Public AufrufUsr As String = ""
    ''' <summary>
    ''' Console echo mode from the INI key "Ansicht". In HTTP mode, "" prints progress dots, "daten"
    ''' masks data and passwords, and any other value, including "alles", prints requests unchanged.
    ''' In socket mode only "alles" is left unmasked.
    ''' </summary>
    Private strAnsicht As String
    ''' <summary>
    ''' Server password. Main reads the raw INI value and replaces it with the characters picked
    ''' from every tenth position. The handlers compare the phone's value with KodierenPWD of it,
    ''' and Schulfix_Starten passes it on unencoded.
    ''' </summary>
    Private strPWD_PC As String
    ''' <summary>
    ''' Collects the payload of each data chunk (without its four-character prefix) until the last
    ''' TBL_OK, when it is written to strImportFile and emptied; sfo_DBV also empties it at the
    ''' start of each data round.
    ''' </summary>
    Public strImportDaten As String = ""
    Public strPfad As String = ""
    ''' <summary>
    ''' bNurVorschau is set by sfo_VSH and again by the desktop's "Vorschau" result; while it is
    ''' True the EXP_OK handlers send no records. bNurExportieren is True when the sfo_EXP value is
    ''' "1".
    ''' </summary>
    Public bNurVorschau, bNurExportieren As Boolean
    ''' <summary>
    ''' True when the sfo_EXP value is "2" or "3" (HTTP mode only). The EXP_OK handler then packs
    ''' several records or images, joined by SatzT, into one response as long as it stays under maxL
    ''' characters.
    ''' </summary>
    Public bExportKomprimieren As Boolean
    Public AufrufPwd As String = ""
    ''' <summary>
    ''' Index of the next schema in arrExportTabellen to send on TBL_OK. Once it passes UBound,
    ''' every schema has been sent; the next TBL_OK writes the import file and resets it to 0.
    ''' </summary>
    Public ImportIndex As Integer = 0
    ''' <summary>
    ''' Shared cursor: during DEL_NEXT it walks arrExportTabellen, during EXP_OK it walks
    ''' arrImportDaten. Each phase resets it to 0 when it ends, so the next phase starts at the
    ''' beginning.
    ''' </summary>
    Public ExportIndex As Integer = 0
    Private INIFile As String
    ''' <summary>
    ''' Phone database version from sfo_DBV. Val of it picks which column lists go into
    ''' arrExportTabellen, so a non-numeric value counts as 0.
    ''' </summary>
    Public strDBVersion As String = ""
    Public strBildPfad As String = ""
    Public strBildPfadImport As String = ""
    ''' <summary>
    ''' Records read from strExportFile after the desktop run, split at SatzT; these are what the
    ''' EXP_OK handlers send to the phone, one index per request.
    ''' </summary>
    Public arrImportDaten() As String
    ''' <summary>
    ''' Next position in arrBilder to send. The OK handlers start it at 1 because ReDim arrBilder(0)
    ''' leaves arrBilder(0) empty.
    ''' </summary>
    Public ExportIndexBilder As Integer = 0
    ''' <summary>
    ''' First index in arrImportDaten after the last non-empty record that does not start with "SB".
    ''' In HTTP mode, records from here on are treated as image records: their names go into
    ''' arrBilder instead of being sent as text.
    ''' </summary>
    Public StartBilderIndex As Integer = 0
    ''' <summary>
    ''' Image file names of the form "SchNr_Nr.bmp" still to be sent; element 0 stays empty and
    ''' every name is added with ReDim Preserve.
    ''' </summary>
    Public arrBilder(0) As String
    Public strSchulfixPfad As String
    ''' <summary>
    ''' Field separator inside a record; SatzT separates records. Both are single characters, so
    ''' field and record text must not contain them.
    ''' </summary>
    Public FeldT As String = Chr(164)
    Public SatzT As String = Chr(165)
    ''' <summary>
    ''' One entry per table: table tag, FeldT, then the quoted column list. The index order fixes
    ''' the order of TBL schemas on import and of DEL2/DEL3 messages before export. The HTTP OK
    ''' handler may replace entries 0, 1, 14, 15 and 16 after reading the desktop's export.
    ''' </summary>
    Public arrExportTabellen() As String
    ''' <summary>
    ''' Text after the "abweichender Benutzer" log line, sent to the phone and printed as the list
    ''' of allowed users.
    ''' </summary>
    Public strUserSerie As String

    Private bLogAlles As Boolean = False
    Private bLogDaten As Boolean = False
    ''' <summary>
    ''' Set by the first sfo_CHK and cleared by the terminal outcomes. While it is set, another
    ''' sfo_CHK is answered with sfo_DOPPELSYNC instead of starting a second sync.
    ''' </summary>
    Private bSyncLaeuft As Boolean = False
    ''' <summary>
    ''' Guard in Schulfix_Starten: True only between Process.Start and the child's exit; a call
    ''' during that time returns "WARTEN" without launching.
    ''' </summary>
    Private bSchulfixLaeuft As Boolean = False
    ''' <summary>
    ''' Upper bound, in characters, for a packed response in compressed export: an extra record or
    ''' image is appended only if the combined length stays below 64000.
    ''' </summary>
    Private maxL As Integer = 64000
    Private strVersion As String = ""
    ''' <summary>
    ''' From the INI key NachSyncBeenden (default "1"); when True, the HTTP server ends the process
    ''' right after the final "Daten komplett uebertragen" message.
    ''' </summary>
    Private bEndeNachSync As Boolean = True

    ''' <summary>
    ''' Set by sfo_GUI and cleared by each sfo_CHK in HTTP mode. When it is not empty,
    ''' Schulfix_Starten uses the "/smpp:" switch and appends this value as a fifth field.
    ''' </summary>
    Private strPasswortResetGUID As String = ""


    ''' <summary>
    ''' ANSI profile API: copies the value, or lpDefault when the key is missing, into the caller's
    ''' buffer and returns the number of characters copied, without the terminating null.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Pre-fills a buffer of BufferSize spaces so the API has room to write, then keeps only the
    ''' first 'length' characters. Example: Port=13000 returns 5, so "13000" is returned. A missing
    ''' key returns DefaultValue, and values longer than BufferSize - 1 come back cut short.
    ''' </summary>
    Public Function GetINIString(ByVal INIFile As String, ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "", Optional ByVal BufferSize As Integer = 1024) As String

        Dim length As Integer
        Dim lpReturnedString As String = Space(BufferSize)

        length = GetPrivateProfileString(Section, Key, DefaultValue, lpReturnedString, BufferSize, INIFile)
        GetINIString = Left$(lpReturnedString, length)

    End Function

    ''' <summary>
    ''' Startup: checks the folder, prepares the image folders, reads the command line and INI,
    ''' decodes the server password, prints the connection data and then hands control to the HTTP
    ''' or socket server, which loops until the process ends.
    ''' </summary>
    Sub Main()
        ' Version string used in the message box title, the log header and, in socket mode, to
        ' choose the NM column list.
        strVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        strPfad = System.AppDomain.CurrentDomain.BaseDirectory
        ' Every path below is built by plain concatenation, so the base folder must end with a
        ' backslash.
        If Right(strPfad, 1) <> "\" Then strPfad &= "\"
        Dim strSchulfixFile As String = strPfad & "schulfix.exe"
        Dim strINIFile As String = strPfad & "SchulfixAppSync.ini"


        ' Dir returns "" when the file is absent. The program then ends with End before any
        ' listener is opened, since Schulfix_Starten launches that executable from this folder.
        If Dir(strSchulfixFile) = "" Then
            MsgBox("Das SchulfixAppSync-Programm muss im Schulfix-Programmverzeichnis gespeichert und ausgeführt werden!" & vbNewLine & vbNewLine & "Ansonsten ist keine Synchronisation möglich.", MsgBoxStyle.Exclamation, "SchulfixAppSync: " & strVersion)
            End
        End If

        ' Both image folders are created up front: Base64ToImage writes phone images into the
        ' import subfolder, and the export step reads .bmp files from the parent folder.
        strBildPfad = (strPfad & "Smartphone.ns\bilder\").Replace("\"c, Path.DirectorySeparatorChar)
        strBildPfadImport = strBildPfad & "import" & Path.DirectorySeparatorChar
        If Directory.Exists(strBildPfad) = False Then Directory.CreateDirectory(strBildPfad)
        If Directory.Exists(strBildPfadImport) = False Then Directory.CreateDirectory(strBildPfadImport)

        Dim strCommand As String
        ' Command() returns the argument text without the program name. Splitting at "/" turns
        ' "/usr:u1 /pwd:x1" into "", "usr:u1 " and "pwd:x1". Mid(x, 5) then drops the
        ' four-character tag, and a space before the next slash stays part of the value.
        strCommand = Command()
        If strCommand <> "" Then
            Dim iCount As Integer
            Dim Arguments() As String
            Dim x As String
            Arguments = Split(strCommand, "/")

            For iCount = LBound(Arguments) To UBound(Arguments)
                x = Arguments(iCount)
                ' Only the "usr:" and "pwd:" tags are recognised; any other argument is ignored.
                Select Case Left(x, 4)
                    Case "usr:"
                        AufrufUsr = Mid(x, 5)
                    Case "pwd:"
                        AufrufPwd = Mid(x, 5)
                End Select
            Next
        End If


        If Not strPfad.EndsWith("\") Then
            strPfad &= "\"
        End If

        ' The exchange files with the desktop executable: this program writes the import file, and
        ' the desktop run writes the export file and the log that Schulfix_Starten classifies.
        strSchulfixPfad = strPfad & "schulfix.exe"
        strImportFile = strPfad & "palm.imp"
        strExportFile = strPfad & "palm.exp"
        strSchulfixLogFile = strPfad & "palm.log"
        strLogFile = strPfad & "SchulfixAppSync.log"
        ' The program's own log is deleted at every start; the log writers later only append, so
        ' the file covers the current run only.
        DateiLöschen(strLogFile)

        strAnsicht = GetINIString(strINIFile, "Parameter", "Ansicht", "")

        ' All settings live in section "Parameter". Any Protokoll value other than "socket"
        ' selects the HTTP server, and only the socket server converts Port to a number.
        Dim strPort As String = GetINIString(strINIFile, "Parameter", "Port", "13000")
        Dim strProtokoll As String = GetINIString(strINIFile, "Parameter", "Protokoll", "http")
        strPWD_PC = GetINIString(strINIFile, "Parameter", "ServerPasswort")
        ' Each flag is True only for the exact text "1"; with neither log flag set, no log file is
        ' written.
        If GetINIString(strINIFile, "Parameter", "SyncLogDaten", "0") = "1" Then bLogDaten = True Else bLogDaten = False
        If GetINIString(strINIFile, "Parameter", "SyncLogAlles", "0") = "1" Then bLogAlles = True Else bLogAlles = False
        If GetINIString(strINIFile, "Parameter", "NachSyncBeenden", "1") = "1" Then bEndeNachSync = True Else bEndeNachSync = False

        ' The stored server password carries one real character per ten: positions 15, 25, 35 and
        ' so on. Len / 10 is rounded to an Integer, so a 40-character value gives i = 4 and reads
        ' positions 15, 25, 35 and 45. A position past the end yields "" and adds nothing, and
        ' characters that KodierenPWD turns into Chr(165) are dropped.
        Dim i As Integer = Len(strPWD_PC) / 10
        Dim strP As String = "", strT As String
        For j As Integer = 1 To i
            strT = Mid(strPWD_PC, 5 + (j * 10), 1)
            If KodierenPWD(strT) <> Chr(165) Then strP &= strT
        Next
        strPWD_PC = strP

        ' Lists the host's IP addresses only for display; the joined text is printed and passed
        ' on, but never used to bind a listener.
        Dim IPHost As IPAddress() = Dns.GetHostByName(Dns.GetHostName()).AddressList
        Dim ipadd As IPAddress
        Dim strIPAddresse As String = ""

        For Each ipadd In IPHost
            strIPAddresse &= "  " & ipadd.ToString
        Next

        bNurVorschau = False
        bNurExportieren = False
        bExportKomprimieren = False

        strUser = ""
        strPWD = ""
        Dim strComputer As String = Environ("ComputerName")

        Console.WriteLine("Version: " & strVersion)
        Console.WriteLine(" ")
        Console.WriteLine("Desktop-PC-IP: " & strIPAddresse)
        Console.WriteLine("Desktop-PC-Name: " & strComputer)
        Console.WriteLine("Port: " & strPort)
        Console.WriteLine(" ")
        Console.WriteLine("Warte auf Verbindungsaufbau vom Smartphone... ")

        ' Each server runs its own endless loop; Main returns only if the chosen server leaves it.
        If strProtokoll = "socket" Then
            Main_socket(strPort, strIPAddresse, strCommand)
        Else
            Main_http(strPort, strIPAddresse, strCommand)
        End If

    End Sub

    ''' <summary>
    ''' HTTP server. Each request carries one Kodieren-encoded message, either in the "Schulfix"
    ''' query parameter of a GET or as the whole body of any other method, and gets at most one
    ''' encoded reply through SendData. The message prefix selects the handler, and the handlers
    ''' advance the module fields, so the phone has to follow the order that the replies announce.
    ''' </summary>
    Public Sub Main_http(ByVal strPort As String, ByVal strIP As String, ByVal strCommand As String)

        ' Cached desktop result for this server. Its non-empty start value stops a schulfix_start
        ' that arrives before a successful sfo_CHK from launching the desktop executable; that
        ' request falls to Case Else. sfo_CHK clears it, and the first launch stores its result,
        ' so repeated schulfix_start requests reuse it.
        Dim strSchulfixAntwort As String = "8181"
        ' True from the first DEL_NEXT until the final export message; while it is True,
        ' schulfix_start and sfo_GUI requests get no reply body.
        Dim bBildSend As Boolean = False
        ' Set when the sfo_EXP value is "3". SB3 records from the phone then mark images the
        ' export must skip, and the SB table is cleared with DEL3 instead of DEL2.
        Dim bBildSB3 As Boolean = False

        ' Starts as a lone FeldT, and each key is appended followed by FeldT, so every key is
        ' enclosed by separators and InStr(strArten, FeldT & key & FeldT) matches whole keys only.
        ' Example: with "12_7" stored, a lookup for "2_7" fails.
        Dim strArten As String = FeldT

        ' Namespace prefix for http.sys - applications should use something different if running in "Network Service" (e.g. NT AUTHORITY\NETWORK SERVICE)
        ' https://msdn.microsoft.com/en-us/library/windows/desktop/aa364698(v=vs.85).aspx
        Dim strPrefix As String = "http://*:" & strPort & "/"


        ' The "*" host in the prefix accepts requests for any host name on this port.
        Dim listener As New System.Net.HttpListener
        listener.Prefixes.Add(strPrefix)

        Dim objWriter As StreamWriter

        If Not System.Net.HttpListener.IsSupported Then
            Console.WriteLine("SchulfixAppSync benötigt mindestens Windows XP SP2, Server 2003, oder höher")
            Exit Sub
        End If

        ' Writes a start banner to the log; failures while writing are ignored.
        If bLogDaten Or bLogAlles Then
            objWriter = New StreamWriter(strLogFile, True, System.Text.Encoding.Default)
            Try
                objWriter.WriteLine("+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++")
                objWriter.WriteLine("SchulfixAppSync " & strVersion & " Programmstart: " & Now)
                objWriter.WriteLine("+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++")
                objWriter.Close()
            Catch
            End Try
        End If


        Try
            ' An HttpListenerException from Start lands in the outer Catch and ends the server.
            listener.Start() ' https://msdn.microsoft.com/en-us/library/system.net.httplistener.start(v=vs.80).aspx

            Dim response As HttpListenerResponse = Nothing
            ImportIndex = 0
            ExportIndex = 0
            ExportIndexBilder = 0

            Dim request As String = Nothing
            Dim response_string As String = ""
            bNurVorschau = False
            bNurExportieren = False
            bExportKomprimieren = False
            strUser = ""
            strPWD = ""

            ' One request is handled per pass. GetContext blocks until the next request, so
            ' requests are served strictly one after another and a long desktop run delays all
            ' others.
            Do While True ' loop taken from original docs and modified slightly so we can throw away buffered responses to avoid a flood
                Try
                    Dim context As HttpListenerContext = listener.GetContext()

                    ' The query value is turned back into bytes with the ANSI code page and read
                    ' again as UTF-8; a missing parameter leaves request as Nothing. Other methods
                    ' take the whole body.
                    If UCase(context.Request.HttpMethod) = "GET" Then
                        request = context.Request.QueryString.Item("Schulfix")
                        If Not IsNothing(request) Then
                            Dim x() As Byte = Encoding.Default.GetBytes(request)
                            request = Encoding.UTF8.GetString(x)
                        End If
                    Else
                        Dim r As New System.IO.StreamReader(context.Request.InputStream)
                        request = r.ReadToEnd()
                    End If
                    If IsNothing(request) Then request = ""
                    ' Kodieren is its own inverse, so the same call decodes this request and,
                    ' below, encodes every reply.
                    request = Kodieren(request)

                    ' With SyncLogAlles every request is appended, but for sfo_CHK and sfo_PWD
                    ' only the seven-character tag, which keeps the passwords out of the file.
                    ' With only SyncLogDaten, the data chunks are appended without their prefix
                    ' and the bare "sfd_fertig" marker is skipped. Write, not WriteLine, puts
                    ' entries back to back.
                    If bLogDaten Or bLogAlles Then
                        Try
                            objWriter = New StreamWriter(strLogFile, True, System.Text.Encoding.Default)
                            If bLogAlles Then
                                If Left(request, 7) = "sfo_CHK" Or Left(request, 7) = "sfo_PWD" Then
                                    objWriter.Write(Left(request, 7))
                                Else
                                    objWriter.Write(request)
                                End If
                            Else
                                If Left(request, 4) = "sfd_" Then
                                    If request = "sfd_fertig" Then
                                    Else
                                        objWriter.Write(Mid(request, 5))
                                    End If
                                End If
                            End If
                            objWriter.Close()
                        Catch
                        End Try
                    End If


                    ' Console echo. Mode "" strips everything up to the first "_" and shows "..."
                    ' for every message except "OK", which shows "... OK". Mode "daten" overwrites
                    ' the first two characters of records with "XX" and masks CHK/PWD values:
                    ' "sfo_PWDgeheim" becomes "PWDXXXXXX".
                    Dim str As String = request
                    Select Case strAnsicht
                        Case ""
                            str = Mid(str, InStr(str, "_") + 1)
                            If InStr(str, FeldT) > 0 Then
                                str = "..."
                            Else
                                If str = "OK" Then
                                    str = "... OK"
                                Else
                                    str = "..."
                                End If

                            End If
                        Case "alles"
                        Case "daten"
                            str = Mid(str, InStr(str, "_") + 1)
                            If InStr(str, FeldT) > 0 Then
                                Mid(str, 1, 2) = "XX"
                            Else
                                Select Case Left(str, 3)
                                    Case "CHK", "PWD"
                                        For i As Integer = 4 To Len(str)
                                            Mid(str, i, 1) = "X"
                                        Next
                                End Select
                            End If
                    End Select
                    ' Dots are written without a line break so that progress shows on one line.
                    If str = "..." Then
                        Console.Write(str)
                    Else
                        Console.WriteLine(str)
                    End If
                    ' Captured before any handler runs, so the Finally block closes this response
                    ' even when a handler throws or sends nothing.
                    response = context.Response

                    ' Data chunk. An "sfd_fertig" marker found after position 1 is cut off
                    ' together with the two characters before it: in "sfd_ABCxysfd_fertig" the
                    ' marker is at 10, so Left(request, 7) = "sfd_ABC". The search runs twice to
                    ' strip a second marker. Only chunks that had no marker and are not exactly
                    ' "sfd_fertig" add their text after the prefix to strImportDaten.
                    If Left(request, 4) = "sfd_" Then
                        Dim FlagFertig As Boolean = False
                        Dim z As Integer = InStr(request, "sfd_fertig", CompareMethod.Binary)
                        If z >= 2 Then
                            request = Left(request, z - 3)
                            FlagFertig = True
                        End If
                        z = InStr(request, "sfd_fertig", CompareMethod.Binary)
                        If z >= 2 Then
                            request = Left(request, z - 3)
                            FlagFertig = True
                        End If
                        If request = "sfd_fertig" Or FlagFertig Then
                        Else
                            strImportDaten &= Mid(request, 5)
                        End If
                        ' Every chunk, including the end marker, gets the same TBL/daten
                        ' acknowledgment.
                        response_string = Kodieren("TBL" & FeldT & "daten" & FeldT & "" & FeldT & "")
                        SendData(response_string, response)
                    ElseIf Left(request, 4) = "sfo_" Then
                        Dim tstr As String = Left(request, 7)
                        Select Case tstr
                            Case "sfo_CHK"
                                ' A request while a sync is already running (bSyncLaeuft) is
                                ' refused without touching that sync's state.
                                If bSyncLaeuft Then
                                    response_string = Kodieren("sfo_DOPPELSYNC")
                                    SendData(response_string, response)
                                Else
                                    ' The flag is set before the password test and cleared again
                                    ' when the test fails.
                                    bSyncLaeuft = True
                                    strPasswortResetGUID = ""
                                    Dim strPWD_Schirm As String = Mid(request, 8)
                                    ' The phone sends the server password already passed through
                                    ' KodierenPWD, so it is compared with the encoded form. For
                                    ' example, the password "a" (code 97) must arrive as "x" (97
                                    ' Xor 25 = 120).
                                    If strPWD_Schirm <> KodierenPWD(strPWD_PC) Then
                                        response_string = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Server-Passwort!" & FeldT & "")
                                        SendData(response_string, response)
                                        Console.WriteLine("ungültiges Server-Passwort vom Smartphone empfangen...")
                                        bSyncLaeuft = False
                                    Else
                                        ' Clearing the cached answer lets this sync launch the
                                        ' desktop executable once. Deleting the exchange files
                                        ' keeps results of an earlier run from being read, and Dir
                                        ' then warns if the import file survived.
                                        strSchulfixAntwort = ""
                                        DateiLöschen(strImportFile)
                                        DateiLöschen(strExportFile)
                                        DateiLöschen(strSchulfixLogFile)
                                        If Dir(strImportFile) <> "" Then
                                            Console.WriteLine("lokale Import-Datei konnte nicht gelöscht werden!")
                                        End If

                                        response_string = Kodieren("sfo_USR")
                                        SendData(response_string, response)
                                    End If
                                End If
                                request = ""
                            Case "sfo_USR"
                                strUser = Mid(request, 8)
                                response_string = Kodieren("sfo_PWD")
                                SendData(response_string, response)
                            Case "sfo_PWD"
                                strPWD = Mid(request, 8)
                                response_string = Kodieren("sfo_VSH")
                                SendData(response_string, response)
                            Case "sfo_VSH"
                                bNurVorschau = Mid(request, 8) = "1"
                                response_string = Kodieren("sfo_EXP")
                                SendData(response_string, response)
                            Case "sfo_EXP"
                                bNurExportieren = Mid(request, 8) = "1"
                                ' sfo_EXP value: "1" only sets bNurExportieren, "2" packs
                                ' responses, and "3" packs responses and turns on SB3 handling;
                                ' any other value turns all three off.
                                bExportKomprimieren = (Mid(request, 8) = "2" Or Mid(request, 8) = "3")
                                bBildSB3 = (Mid(request, 8) = "3")
                                response_string = Kodieren("sfo_DBV")
                                SendData(response_string, response)
                            ' Password-reset request: stores the value and jumps straight to
                            ' WeiterSync inside the schulfix_start branch, so the desktop
                            ' executable runs with the "/smpp:" switch without a separate
                            ' schulfix_start message.
                            Case "sfo_GUI"
                                strPasswortResetGUID = Mid(request, 8)
                                GoTo WeiterSync
                            ' Starts the data round: resets indexes and buffers and rebuilds the
                            ' 42 schemas. The column lists depend on Val of the phone version:
                            ' exactly 8181 gets the shorter P_DB, P_NO and NM lists, and below
                            ' 8550 the NL and NL_NN lists lack strRes2. Example: "8400" gives the
                            ' longer P_DB and P_NO but NL without strRes2.
                            Case "sfo_DBV"
                                strDBVersion = Mid(request, 8)
                                ImportIndex = 0
                                ExportIndex = 0
                                ExportIndexBilder = 0
                                strImportDaten = ""
                                strArten = FeldT


                                ' Indexes 0 to 41, every one filled below; the index order, not
                                ' the order of these statements, is the order in which TBL_OK and
                                ' DEL_NEXT walk the tables.
                                arrExportTabellen = New String(41) {}
                                If Val(strDBVersion) = 8181 Then
                                    arrExportTabellen(0) = "P_DB" & FeldT & "'PCDBVers','DBMin','User','lngDate','MobileGUID','PCGUID','bModul','bCL'"
                                    arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL'"
                                    arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys'"
                                Else
                                    arrExportTabellen(0) = "P_DB" & FeldT & "'PCDBVers','DBMin','User','lngDate','MobileGUID','PCGUID','bModul','bCL','S1TwipsPerPixelX'"
                                    arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL','bE4_als_G1_ausgeben'"
                                    arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys','strRes1','Status'"
                                End If
                                If Val(strDBVersion) < 8550 Then
                                    arrExportTabellen(14) = "NL" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"
                                    arrExportTabellen(16) = "NL_NN" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"
                                Else
                                    arrExportTabellen(14) = "NL" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','strRes2','Status'"
                                    arrExportTabellen(16) = "NL_NN" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','strRes2','Status'"
                                End If
                                arrExportTabellen(2) = "P_WV" & FeldT & "'Tage','wvGrund'"
                                arrExportTabellen(3) = "P_FZ" & FeldT & "'VorgabeEU','fzGrund','TageMit0'"
                                arrExportTabellen(4) = "SJ" & FeldT & "'Schuljahr','sjBeginn','sjEnde'"
                                arrExportTabellen(5) = "SC" & FeldT & "'SchNr','Name1','PLZ','Ort','GUID','IMPSchNr'"
                                arrExportTabellen(6) = "CL_TX" & FeldT & "'SchNr','Nr','Bezeichnung','strRes1','lngRes1','strRes2','Status'"
                                arrExportTabellen(7) = "CL" & FeldT & "'SchNr','TX_Nr','Nr','Wert','Datum','Bemerkung','Status'"
                                arrExportTabellen(8) = "NS" & FeldT & "'SchNr','Datum'"
                                arrExportTabellen(9) = "NU" & FeldT & "'SchNr','Klasse','Datum'"
                                arrExportTabellen(10) = "NR" & FeldT & "'SchNr','Nr'"
                                arrExportTabellen(11) = "NN" & FeldT & "'SchNr','Klasse','Gruppe','Fach','NotenNr','Inhalt','Art','Datum','Gewicht','LehrerNr','SchluesselNr','Bem1','Bem2','Bem3','BenDurch','BenGewicht','NSmitProzent','lngRes2','strRes1','Status'"
                                arrExportTabellen(12) = "NO" & FeldT & "'SchNr','NotenNr','Nr','Note','PF','Bem1','strRes1','lngRes1','NoSys','NoSysNote','Status'"
                                arrExportTabellen(13) = "ZE" & FeldT & "'SchNr','Nr','optKlasse','Fach','Jahreszeugnis','Note','Status'"
                                arrExportTabellen(17) = "LE" & FeldT & "'SchNr','Nr','Nachname','Vorname'"
                                arrExportTabellen(18) = "NY" & FeldT & "'SchNr','System'"
                                arrExportTabellen(19) = "NX" & FeldT & "'SchNr','Klasse','System'"
                                arrExportTabellen(20) = "TA" & FeldT & "'SchNr','Art','Gewicht','Kuerzel'"
                                arrExportTabellen(21) = "FA" & FeldT & "'SchNr','Fach'"
                                arrExportTabellen(22) = "WV" & FeldT & "'SchNr','Nr','Zaehler','Datum','Grund','Erledigt','Grund2','Dat_Mitteilung','lngRes','strRes','Dat_Erledigt','lngRes2','strRes2','Status'"
                                arrExportTabellen(23) = "TX_WV" & FeldT & "'SchNr','strRes1'"
                                arrExportTabellen(24) = "FZ" & FeldT & "'SchNr','Nr','lngRes2','vonDatum','bisDatum','Entschuldigt','Tage','Stunden','strRes2','Grund','Frei1','Dat_Entschuldigt','KZ','Schulstunde','Gruppe','Fach','Status'"
                                arrExportTabellen(25) = "TX_FZ" & FeldT & "'SchNr','strRes1'"
                                arrExportTabellen(26) = "DA" & FeldT & "'SchNr','Nr','Memo','Status'"
                                arrExportTabellen(27) = "KL" & FeldT & "'SchNr','Klasse','Nr','Nachname','Vorname','Geschlecht','Strasse','PLZ','Ort','Geburtsdatum','Geburtsort','Eintritt','Austritt','Konfession','Staat','Erziehungsberechtigte','TelPrivat','TelGeschaeft','TelMobil','EMail','Frei1','Frei2','Frei3','Frei4','Frei5','Frei6','Status'"
                                arrExportTabellen(28) = "KLGR" & FeldT & "'SchNr','Klasse','Art'"
                                arrExportTabellen(29) = "GR" & FeldT & "'SchNr','Kuerzel','Nr','Nachname','Vorname','Klasse'"
                                arrExportTabellen(30) = "NG" & FeldT & "'SchNr','Nr','Fach','intGewichtungsArt','Wert1','Wert2','Wert3','Wert4','Wert5'"
                                arrExportTabellen(31) = "UP" & FeldT & "'SchNr','Datum','Stunde','ID','Fach','Thema','RA_Nr','lngRes1','Klasse','Status'"
                                arrExportTabellen(32) = "UZ" & FeldT & "'SchNr','Stunde'"
                                arrExportTabellen(33) = "UP_STD" & FeldT & "'SchNr','strRes1','strRes2'"
                                arrExportTabellen(34) = "RA" & FeldT & "'SchNr','Nr'"
                                arrExportTabellen(35) = "UP_KZ" & FeldT & "'SchNr','lngRes1','strRes1','Farbe1','Farbe'"
                                arrExportTabellen(36) = "UP_TX" & FeldT & "'SchNr','Bezeichnung','Art','Art_Gruppe','Zeilen','Nr','Sort'"
                                arrExportTabellen(37) = "UT" & FeldT & "'SchNr','UP_ID','TX_Nr','Sort','Text','Long','Status'"
                                arrExportTabellen(38) = "KALE" & FeldT & "'Datum','Termin','Status'"
                                arrExportTabellen(39) = "SB" & FeldT & "'SchNr','Nr','Bild','Status'"
                                arrExportTabellen(40) = "S1" & FeldT & "'SchNr','Nr','Klasse','RA_Nr','Bildgroesse','Raumausrichtung','SNr','X','Y','Z','Status'"
                                arrExportTabellen(41) = "SB3" & FeldT & "'SchNr','Nr','Bild','Status'"

                                ' The TBL/start reply opens the schema round, which continues with
                                ' TBL_OK requests.
                                response_string = Kodieren("TBL" & FeldT & "start" & FeldT & "" & FeldT & "")
                                SendData(response_string, response)
                                Console.WriteLine("Daten werden vom Smartphone empfangen...")
                        End Select
                        request = ""
                    ElseIf Left(request, 6) = "TBL_OK" Then
                        If ImportIndex > UBound(arrExportTabellen) Then
                            Dim arrImport() As String
                            If strImportDaten <> "" Then
                                ' arrImport is split from the full data first, so images are still
                                ' decoded, while the written file keeps only the text before the
                                ' first SB3 record. SatzT is prefixed so that an SB3 record at the
                                ' very start also matches. In "A" & SatzT & "SB3…" the match is at
                                ' 3 and Left(…, 2) keeps "A" & SatzT; at the start the match is 1
                                ' and nothing is kept. FileMode.Create replaces an old file.
                                Dim fsExportMode As New FileStream(strImportFile, FileMode.Create)
                                Dim swExport As New StreamWriter(fsExportMode, Encoding.Default)
                                arrImport = strImportDaten.Split(CChar(SatzT))
                                Dim lngP3 As Long = InStr(SatzT & strImportDaten, SatzT & "SB3" & FeldT, CompareMethod.Binary)
                                If lngP3 > 0 Then strImportDaten = Left(strImportDaten, lngP3 - 1)

                                swExport.WriteLine(strImportDaten)
                                swExport.Close()
                                strImportDaten = ""
                            Else
                                ReDim arrImport(0)
                            End If
                            ' Images are processed only when there are at least two records; a
                            ' single record or no data gives UBound 0.
                            If UBound(arrImport) > 0 Then
                                If Not Directory.Exists(strBildPfad) Then
                                    Directory.CreateDirectory(strBildPfad)
                                End If
                                If Not Directory.Exists(strBildPfadImport) Then
                                    Directory.CreateDirectory(strBildPfadImport)
                                End If
                                For z As Long = LBound(arrImport) To UBound(arrImport)
                                    ' "SB" records are decoded and saved by Base64ToImage. With
                                    ' bBildSB3 set, each SB3 record adds its "SchNr_Nr" key
                                    ' (fields 1 and 2) to strArten, so that the export leaves
                                    ' those images out.
                                    If Left(arrImport(z), 3) = "SB" & FeldT Then
                                        Base64ToImage(arrImport(z).ToString)
                                    End If
                                    If Left(arrImport(z), 3) = "SB3" And bBildSB3 Then
                                        Dim arrB() As String = arrImport(z).Split(CChar(FeldT))
                                        Dim strNR As String = arrB(1) & "_" & arrB(2)
                                        strArten &= strNR & FeldT
                                    End If
                                Next
                            End If


                            ' ImportIndex goes back to 0, so a later round starts with the first
                            ' schema again.
                            response_string = Kodieren("TBL" & FeldT & "ende" & FeldT & "" & FeldT & "")
                            SendData(response_string, response)
                            Console.WriteLine("Daten komplett vom Smartphone empfangen...")
                            ImportIndex = 0
                        Else
                            ' The schema message is "TBL" & FeldT & entry; the counter shows "(1 /
                            ' 42) " after the first one.
                            response_string = "TBL" & FeldT & arrExportTabellen(ImportIndex)
                            response_string = Kodieren(response_string)
                            ImportIndex = ImportIndex + 1
                            Console.Write("(" & ImportIndex.ToString & " / " & (UBound(arrExportTabellen) + 1).ToString & ") ")
                            SendData(response_string, response)
                        End If
                        request = ""
                    ElseIf Left(request, 8) = "DEL_NEXT" Then
                        If IsNothing(arrExportTabellen) Then
                            Continue Do
                        End If
                        If ExportIndex > UBound(arrExportTabellen) Then
                            response_string = "EXP" & FeldT & "start"
                            ExportIndex = 0
                        Else
                            response_string = Trim(arrExportTabellen(ExportIndex))
                            If response_string <> "" Then
                                If Left(response_string, 3) = "SB" & FeldT And bBildSB3 Then
                                    response_string = "DEL3" & FeldT & response_string
                                Else
                                    response_string = "DEL2" & FeldT & response_string
                                End If
                                ExportIndex = ExportIndex + 1
                                Console.WriteLine("(" & ExportIndex.ToString & " / " & (UBound(arrExportTabellen) + 1).ToString & ") ")
                            Else
                                response_string = "EXP" & FeldT & "start"
                                ExportIndex = 0
                            End If
                        End If
                        ' Marks the export as under way, which silences schulfix_start until the
                        ' final message.
                        bBildSend = True
                        response_string = Kodieren(response_string)
                        SendData(response_string, response)
                    ElseIf Left(request, 6) = "EXP_OK" Then
                        ' The loop advances ExportIndex itself (i is only the counter) and leaves
                        ' it at UBound + 1: with UBound 10 and StartBilderIndex 8 it visits 8, 9
                        ' and 10 and leaves 11. Each record starting with "SB", including "SB3",
                        ' adds "SchNr_Nr.bmp" built from fields 1 and 2.
                        If ExportIndex = StartBilderIndex Then
                            For i As Integer = ExportIndex To UBound(arrImportDaten)
                                If arrImportDaten(ExportIndex) <> "" Then
                                    Dim strBildDaten As String = arrImportDaten(ExportIndex)
                                    If Left(strBildDaten, 2) = "SB" Then
                                        ReDim Preserve arrBilder(UBound(arrBilder) + 1)
                                        Dim arrBilddaten() As String = strBildDaten.Split(CChar(FeldT))
                                        Dim strBild As String = arrBilddaten(1) & "_" & arrBilddaten(2) & ".bmp"
                                        arrBilder(UBound(arrBilder)) = strBild
                                    End If
                                End If
                                ExportIndex = ExportIndex + 1
                            Next
                        End If
                        If ExportIndex > UBound(arrImportDaten) Then
                            ' Once every image has been sent, or in preview mode, control falls
                            ' through to the final message.
                            If ExportIndexBilder > UBound(arrBilder) Then
                            ElseIf Not bNurVorschau Then
                                If arrBilder(ExportIndexBilder) <> "" Then
                                    Dim strNachricht As String = ""
                                    ' Drops ".bmp" and splits at the first "_": "12_7.bmp" gives
                                    ' SchNr "12" and Nr "7".
                                    Dim strBild As String = Left(arrBilder(ExportIndexBilder), Len(arrBilder(ExportIndexBilder)) - 4)
                                    Dim t As Integer = InStr(strBild, "_")
                                    Dim strSchnr As String = Left(strBild, t - 1)
                                    Dim strNr As String = Mid(strBild, t + 1)
                                    ' Images whose key the phone sent as SB3 are found in strArten
                                    ' and skipped.
                                    Dim i As Long = InStr(strArten, FeldT & strBild & FeldT)

                                    If i <= 0 Then
                                        ' The .bmp is re-encoded as JPEG Base64 and disposed right
                                        ' away so the file is not held open; the message carries
                                        ' SchNr, Nr, the data and a blank trailing field.
                                        If System.IO.File.Exists(strBildPfad & arrBilder(ExportIndexBilder)) Then
                                            Dim bmpImage As Bitmap
                                            bmpImage = New Bitmap(strBildPfad & arrBilder(ExportIndexBilder))
                                            strNachricht = BitmapToBase64(bmpImage)
                                            bmpImage.Dispose()

                                            response_string = "EXP" & FeldT & "SB" & FeldT & strSchnr & FeldT & strNr & FeldT & strNachricht & FeldT & " " & FeldT

                                        Else
                                            response_string = ""
                                        End If
                                    Else
                                        response_string = ""
                                    End If


                                    ' Packing: later images are appended, each after SatzT, while
                                    ' the total stays under maxL, and the scan stops before the
                                    ' last array entry. ExportIndexBilder = j - 1 plus the
                                    ' increment below makes the next request start at j. Example:
                                    ' starting at 1, images 2 and 3 fit and 4 does not, so the
                                    ' next request starts at 4.
                                    If bExportKomprimieren And response_string.Length < maxL Then
                                        Dim j As Long
                                        j = ExportIndexBilder + 1
                                        Do While j < UBound(arrBilder)
                                            If arrBilder(j) <> "" Then
                                                strNachricht = ""
                                                strBild = Left(arrBilder(j), Len(arrBilder(j)) - 4)
                                                t = InStr(strBild, "_")
                                                strSchnr = Left(strBild, t - 1)
                                                strNr = Mid(strBild, t + 1)
                                                Dim k2 As Long = InStr(strArten, FeldT & strBild & FeldT)

                                                If k2 <= 0 Then
                                                    If System.IO.File.Exists(strBildPfad & arrBilder(j)) Then
                                                        Dim bmpImage As Bitmap
                                                        bmpImage = New Bitmap(strBildPfad & arrBilder(j))
                                                        strNachricht = BitmapToBase64(bmpImage)
                                                        bmpImage.Dispose()

                                                        Dim strN As String = SatzT & "EXP" & FeldT & "SB" & FeldT & strSchnr & FeldT & strNr & FeldT & strNachricht & FeldT & " " & FeldT
                                                        If (response_string.Length + strN.Length) < maxL Then
                                                            response_string &= strN
                                                            Console.WriteLine("(Bild: " & (j - 1).ToString & " / " & UBound(arrBilder).ToString & ") ")
                                                            j = j + 1
                                                        Else
                                                            Exit Do
                                                        End If
                                                    Else
                                                        j = j + 1
                                                    End If
                                                Else
                                                    j = j + 1
                                                End If
                                            End If
                                        Loop
                                        ExportIndexBilder = j - 1
                                    End If

                                    ' An empty result still gets an EXP/start reply, so the phone
                                    ' keeps asking.
                                    If response_string <> "" Then
                                        response_string = Kodieren(response_string)
                                    Else
                                        response_string = "EXP" & FeldT & "start"
                                        response_string = Kodieren(response_string)
                                    End If
                                    SendData(response_string, response)
                                    Console.Write("(Bild: " & ExportIndexBilder.ToString & " / " & UBound(arrBilder).ToString & ") ")
                                Else
                                    response_string = "EXP" & FeldT & "start"
                                    response_string = Kodieren(response_string)
                                    SendData(response_string, response)
                                End If
                                ExportIndexBilder = ExportIndexBilder + 1
                                ' Skips the final-message block; ExportWeiter sits at the end of
                                ' this branch.
                                GoTo ExportWeiter
                            End If
                            ' Final message: clears bBildSend and bSyncLaeuft, deletes the
                            ' exchange files and, with bEndeNachSync set, ends the process at
                            ' once.
                            bBildSend = False
                            response_string = Kodieren("Daten komplett uebertragen")
                            SendData(response_string, response)
                            Console.WriteLine("")
                            Console.WriteLine("Daten wurden an das Smartphone übertragen...")
                            Console.WriteLine("")
                            Console.WriteLine("Sie können SchulfixAppSync jetzt beenden.")
                            bSyncLaeuft = False
                            DateiLöschen(strImportFile)
                            DateiLöschen(strExportFile)
                            DateiLöschen(strSchulfixLogFile)
                            ExportIndex = 0
                            If bEndeNachSync Then
                                End
                            End If
                        Else
                            ' Record export; double quotes become apostrophes. In compressed mode,
                            ' the following records up to StartBilderIndex are appended, each as
                            ' SatzT & "EXP" & FeldT & record, while the total stays under maxL,
                            ' and empty records are passed over. ExportIndex = k - 1 plus the
                            ' increment below continues at the first record not sent. In preview
                            ' mode nothing is sent and the index does not advance.
                            If Not bNurVorschau Then
                                If arrImportDaten(ExportIndex) <> "" Then
                                    Dim strNachricht As String = arrImportDaten(ExportIndex)

                                    strNachricht = strNachricht.Replace(Chr(34), "'")

                                    response_string = "EXP" & FeldT & strNachricht

                                    Dim k As Long

                                    If bExportKomprimieren Then
                                        k = ExportIndex + 1
                                        Do While k < StartBilderIndex
                                            If arrImportDaten(k) <> "" Then
                                                Dim strTest As String = SatzT & "EXP" & FeldT
                                                Dim str1 As String = arrImportDaten(k).Replace(Chr(34), "'")
                                                strTest &= str1
                                                If (response_string.Length + strTest.Length) < maxL Then
                                                    response_string &= strTest
                                                    Console.WriteLine("(Send: " & (k - 1).ToString & " / " & (StartBilderIndex - 1).ToString & ") ")
                                                    k = k + 1
                                                Else
                                                    Exit Do
                                                End If
                                            Else
                                                k = k + 1
                                            End If
                                        Loop
                                        ExportIndex = k - 1
                                    End If

                                    Console.Write("(Send: " & ExportIndex.ToString & " / " & (StartBilderIndex - 1).ToString & ") ")
                                    response_string = Kodieren(response_string)
                                    SendData(response_string, response)
                                Else
                                    ' An empty record still gets a reply, and ExportIndex moves
                                    ' past it.
                                    response_string = "EXP" & FeldT & "start"
                                    response_string = Kodieren(response_string)
                                    SendData(response_string, response)
                                End If

                                ExportIndex += 1
                            End If
                        End If
' Target of the image branch's jump; labels are local to their procedure, so the socket server's
' ExportWeiter is a separate label.
ExportWeiter:
                    ElseIf Left(request, 14) = "schulfix_start" Then
                        Console.WriteLine("Synchronisation wird durchgeführt...")
WeiterSync:
                        ' Clears any preview flag from sfo_VSH; only the desktop's "Vorschau"
                        ' result sets it again.
                        bNurVorschau = False

                        ' Launches only while the cache is empty. Schulfix_Starten blocks until
                        ' the desktop executable exits, so this request stays open in the
                        ' meantime.
                        If strSchulfixAntwort = "" Then strSchulfixAntwort = Schulfix_Starten()

                        ' During the export round no reply body is written.
                        If bBildSend Then
                        Else
                            Select Case strSchulfixAntwort
                                ' This result comes only from the bSchulfixLaeuft guard; no reply
                                ' body is written.
                                Case "WARTEN"
                                Case "OK"
                                    ' Reads the export file in the ANSI code page and finds where
                                    ' image records start. Scanning down from the last index to 1,
                                    ' the first non-empty record that does not start with "SB"
                                    ' fixes StartBilderIndex at its index + 1. Example: records
                                    ' 0–3 text, 4–5 "SB…", 6 empty gives StartBilderIndex 4. If no
                                    ' such record is found, the previous value stays.
                                    request = ""
                                    Dim strInput As String = My.Computer.FileSystem.ReadAllText(strExportFile, System.Text.Encoding.Default)
                                    Dim arr() As String = strInput.Split(CChar(SatzT))
                                    arrImportDaten = arr
                                    For i As Long = UBound(arr) To 1 Step -1
                                        If arr(i) <> "" Then
                                            If Left(arr(i), 2) <> "SB" Then
                                                StartBilderIndex = i + 1
                                                Exit For
                                            End If
                                        End If
                                    Next

                                    ' Records 1 and 2 must exist. When record 1 is P_DB, four
                                    ' characters from position 11 are read as the desktop database
                                    ' version, and they override the schema choices made at
                                    ' sfo_DBV: below 8400 the shorter P_DB, P_NO and NM lists;
                                    ' otherwise the longer ones, with NL and NL_NN chosen by the
                                    ' 8550 limit. CDbl throws on non-numeric text.
                                    Dim strZeile As String = arrImportDaten(1).Replace(Chr(34), "'")
                                    If Left(strZeile, 4) = "P_DB" Then
                                        Dim strPCDBVersion As String = Mid(strZeile, 11, 4)
                                        Dim dblDBV As Double = CDbl(strPCDBVersion)
                                        If dblDBV < 8400 Then
                                            arrExportTabellen(0) = "P_DB" & FeldT & "'PCDBVers','DBMin','User','lngDate','MobileGUID','PCGUID','bModul','bCL'"
                                            arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL'"
                                            arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys'"
                                        Else
                                            arrExportTabellen(0) = "P_DB" & FeldT & "'PCDBVers','DBMin','User','lngDate','MobileGUID','PCGUID','bModul','bCL','S1TwipsPerPixelX'"
                                            arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL','bE4_als_G1_ausgeben'"
                                            arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys','strRes1','Status'"
                                            If dblDBV < 8550 Then
                                                arrExportTabellen(14) = "NL" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"
                                                arrExportTabellen(16) = "NL_NN" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"
                                            Else
                                                arrExportTabellen(14) = "NL" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','strRes2','Status'"
                                                arrExportTabellen(16) = "NL_NN" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','strRes2','Status'"
                                            End If

                                        End If
                                    End If
                                    ' A P_NO record with more than 22 fields (UBound > 21) gets
                                    ' the list with the extra bNMS_als_g_ausgeben column.
                                    strZeile = arrImportDaten(2).Replace(Chr(34), "'")
                                    If Left(strZeile, 4) = "P_NO" Then
                                        Dim h = strZeile.Split(CChar(FeldT))
                                        If UBound(h) > 21 Then
                                            arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL','bE4_als_G1_ausgeben','bNMS_als_g_ausgeben'"
                                        End If
                                    End If

                                    ' Fresh image list with its empty slot 0; images are counted
                                    ' from 1, records from 0.
                                    ReDim arrBilder(0)
                                    ExportIndexBilder = 1
                                    ExportIndex = 0

                                    ' bNurVorschau was cleared above and nothing in this case sets
                                    ' it, so the reply here is DEL2/start, which opens the
                                    ' DEL_NEXT round.
                                    If bNurVorschau Then
                                        response_string = "EXP" & FeldT & "start"
                                    Else
                                        response_string = "DEL2" & FeldT & "start"
                                    End If
                                    response_string = Kodieren(response_string)
                                    SendData(response_string, response)

                                ' Password-reset outcomes are passed to the phone as the bare
                                ' result text and end the sync.
                                Case "PasswordResetOK"
                                    response_string = Kodieren(strSchulfixAntwort)
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Passwort-Reset wurde von der PC-Version akzeptiert!")
                                    bSyncLaeuft = False
                                Case "PasswordResetFAILED"
                                    response_string = Kodieren(strSchulfixAntwort)
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Passwort-Reset wurde von der PC-Version NICHT akzeptiert!")
                                    Console.WriteLine("")
                                    Console.WriteLine("Die MOBIL-Daten wurden nicht von diesem PC exportiert!")
                                    bSyncLaeuft = False
                                ' The preview has finished on the desktop side; the flag keeps
                                ' later EXP_OK requests from sending data.
                                Case "Vorschau"
                                    bNurVorschau = True
                                    response_string = Kodieren("VORSCHAU" & FeldT & "" & FeldT & "Es wird nur eine Vorschau auf den Import erstellt" & FeldT & "Es werden keine Daten vom Desktop-PC importiert")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Es wurde nur die Vorschau auf den Import erstellt!")
                                    Console.WriteLine("Es wurden keine Daten am Desktop-PC importiert")
                                    Console.WriteLine("Es wurden keine Daten an das Smartphone gesendet")
                                    Console.WriteLine(" ")
                                    Console.WriteLine("Das Ergebnis sehen Sie in der Schulfix-PC-Version unter 'Auswertungen - Logbuch'")
                                    bSyncLaeuft = False
                                ' Each error outcome sends "FEHLER", a code, a title and a text,
                                ' separated by FeldT, and clears bSyncLaeuft so that a new sfo_CHK
                                ' is accepted.
                                Case "Datenbank gesperrt"
                                    response_string = Kodieren("FEHLER" & FeldT & "DB" & FeldT & "Desktop-PC-Datenbank ist gesperrt!" & FeldT & "Bitte Schulfix am PC beenden und Synchronisation erneut starten!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Desktop-PC-Datenbank ist gesperrt!")
                                    Console.WriteLine("Bitte Schulfix am PC beenden und Synchronisation erneut starten")
                                    bSyncLaeuft = False
                                Case "falsches Schulfix-Passwort"
                                    response_string = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Benutzer-Passwort" & FeldT & "")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("ungültiges Benutzer-Passwort!")
                                    bSyncLaeuft = False
                                Case "falsches Server-Passwort"
                                    response_string = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Server-Passwort!" & FeldT & "")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("ungültiges Server-Passwort vom Smartphone empfangen...")
                                    bSyncLaeuft = False
                                Case "abweichender Benutzer"
                                    response_string = Kodieren("FEHLER" & FeldT & "USR" & FeldT & "ungültiger Benutzer" & FeldT & strUserSerie)
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("ungültiger Benutzer!")
                                    Console.WriteLine("gültige Benutzer sind:")
                                    Console.WriteLine(strUserSerie)
                                    bSyncLaeuft = False
                                Case "falscher Desktop"
                                    response_string = Kodieren("FEHLER" & FeldT & "PC" & FeldT & "abweichender Desktop-PC" & FeldT & "Die Smartphone-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen.")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("abweichender Desktop-PC!")
                                    Console.WriteLine("Die Smartphone-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen.")
                                    bSyncLaeuft = False
                                Case "kein Logbuch"
                                    response_string = Kodieren("FEHLER" & FeldT & "LOG" & FeldT & "Logbuch fehlt" & FeldT & "Es wurde keine Logdatei vom Schulfix-Desktop-Programm zurückgegeben!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Logbuch fehlt!")
                                    Console.WriteLine("Es wurde keine Logdatei vom Schulfix-Desktop-Programm zurückgegeben")
                                    bSyncLaeuft = False
                                Case "Daten-Konvertierungs-Fehler"
                                    response_string = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "Daten-Konvertierungs-Fehler" & FeldT & "Es trat ein Fehler beim Validieren der Import-Daten auf!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Daten-Konvertierungs-Fehler!")
                                    Console.WriteLine("Es trat ein Fehler beim Validieren der Import-Daten auf")
                                    bSyncLaeuft = False
                                Case "Zugriffsberechtigung"
                                    response_string = Kodieren("FEHLER" & FeldT & "RECHTE" & FeldT & "FEHLENDE RECHTE" & FeldT & "Sie haben keine Zugriffsberechtigung für die MOBIL-Funktionen im Schulfix-Desktop-Programm!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Zugriffsrechte-Fehler!")
                                    Console.WriteLine("Sie haben keine Zugriffsberechtigung für die MOBIL-Funktionen im Schulfix-Desktop-Programm!")
                                    bSyncLaeuft = False
                                Case "Abbruch bei Benutzerwechsel"
                                    response_string = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "manueller Sync-Abbruch nach Dialog 'Benutzer-Wechsel'!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Abbruch!")
                                    Console.WriteLine("manueller Sync-Abbruch nach Dialog 'Benutzer-Wechsel'!")
                                    bSyncLaeuft = False
                                Case "Parameter fehlen"
                                    response_string = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "Es wurden noch keine Sync-Parameter in der Schulfix-Desktop-Version eingestellt!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Abbruch!")
                                    Console.WriteLine("Es wurden noch keine Sync-Parameter beim ausgewählten Benutzer in der Schulfix-Desktop-Version eingestellt!")
                                    bSyncLaeuft = False
                                Case "Abbruch auf Wunsch"
                                    response_string = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "Abbruch auf Anwender-Wunsch!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Abbruch!")
                                    Console.WriteLine("Synchronisation wurde aufgrund Anwender-Wunsch abgebrochen!")
                                    bSyncLaeuft = False
                                Case "Lizenz fehlt"
                                    response_string = Kodieren("FEHLER" & FeldT & "LIZENZ" & FeldT & "ABBRUCH" & FeldT & "SchulfixApp-Sync gehoert (noch) nicht zu Ihrem Lizenzumfang!")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("Abbruch!")
                                    Console.WriteLine("SchulfixApp-Sync gehört (noch) nicht zu Ihrem Lizenzumfang!")
                                    bSyncLaeuft = False
                                ' Covers "" (no recognised log line) and the start value "8181"
                                ' when schulfix_start comes before a successful sfo_CHK.
                                Case Else
                                    response_string = Kodieren("FEHLER" & FeldT & "unbehandelter Fehler" & FeldT & "unbehandelter Fehler" & FeldT & "unbehandelter Fehler")
                                    SendData(response_string, response)
                                    Console.WriteLine("")
                                    Console.WriteLine("es ist ein unbehandelter Fehler aufgetreten.")
                                    bSyncLaeuft = False
                            End Select
                        End If
                    End If


                    request = ""
                Catch ex As HttpListenerException
                    ' A listener error for one request is printed, and the loop continues with the
                    ' next request.
                    Console.WriteLine(ex.Message)
                Finally
                    ' Closing the response completes the request, whether or not SendData wrote a
                    ' body.
                    If Not response Is Nothing Then
                        response.Close()
                    End If

                End Try
            Loop

        Catch ex As HttpListenerException
            ' Reached when Start fails or a listener error escapes the loop; the listener is then
            ' closed and the sub returns, which ends Main.
            Console.WriteLine(ex.Message)
        Finally
            listener.Close()
            Console.WriteLine("...")

        End Try


    End Sub
    ''' <summary>
    ''' Always produces JPEG data, whatever format the bitmap was loaded from, and returns it as
    ''' Base64.
    ''' </summary>
    Public Function BitmapToBase64(ByVal image As Bitmap) As String
        Dim m As New MemoryStream
        image.Save(m, ImageFormat.Jpeg)
        BitmapToBase64 = System.Convert.ToBase64String(m.ToArray)
        m.Close()
        m = Nothing
    End Function
    ''' <summary>
    ''' Stores one "SB" record: field 3 is the Base64 image data, and fields 1 and 2 form the file
    ''' name "SchNr_Nr". On Error Resume Next keeps failures such as bad Base64 or missing fields
    ''' from reaching the listener loop.
    ''' </summary>
    Public Sub Base64ToImage(ByVal sData As String)
        On Error Resume Next
        Dim ico As Image = Nothing
        If sData.Length > 0 Then
            Dim arr() As String = sData.Split(CChar(FeldT))
            sData = arr(3)
            Dim arrB() As Byte = Convert.FromBase64String(sData)
            If Not (((arrB Is Nothing)) OrElse (arrB.Length <= 0)) Then
                Dim converter As New ImageConverter
                ico = CType(converter.ConvertFrom(arrB), Image)
                converter = Nothing
                ' Both target paths must resolve inside their folders, so SchNr or Nr values
                ' containing ".." or separators cannot write elsewhere. For example, arr(1) =
                ' "..\x" points from the import folder to its parent and is rejected.
                Dim bPfadeOK As Boolean = PfadImOrdner(strBildPfadImport, strBildPfadImport & arr(1) & "_" & arr(2) & ".jpg") AndAlso PfadImOrdner(strBildPfad, strBildPfad & arr(1) & "_" & arr(2) & ".bmp")
                If bPfadeOK AndAlso ico IsNot Nothing Then
                    ' The old JPEG is removed first, and the new one is saved only if that worked;
                    ' DateiLöschen also returns True when no file existed. The .bmp with the same
                    ' key in the parent folder is then removed, so the export step no longer finds
                    ' it.
                    If DateiLöschen(strBildPfadImport & arr(1) & "_" & arr(2) & ".jpg") Then
                        ico.Save(strBildPfadImport & arr(1) & "_" & arr(2) & ".jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
                        DateiLöschen(strBildPfad & arr(1) & "_" & arr(2) & ".bmp")
                    End If
                End If
                If ico IsNot Nothing Then ico.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Normalises both paths with GetFullPath and accepts the file only if it lies strictly below
    ''' the folder. The separator added to the base stops "bilder2\a.jpg" from counting as inside
    ''' "bilder", and the length test rejects the folder itself. Invalid paths throw and give False,
    ''' and the comparison ignores case.
    ''' </summary>
    Private Function PfadImOrdner(ByVal strOrdner As String, ByVal strDatei As String) As Boolean
        Try
            Dim strBasis As String = Path.GetFullPath(strOrdner)
            If Not strBasis.EndsWith(Path.DirectorySeparatorChar.ToString) Then strBasis &= Path.DirectorySeparatorChar
            Dim strVoll As String = Path.GetFullPath(strDatei)
            Return strVoll.StartsWith(strBasis, StringComparison.OrdinalIgnoreCase) AndAlso strVoll.Length > strBasis.Length
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the desktop executable for one sync and turns its log into a status word. The arguments
    ''' are a switch followed by tab-separated fields; tabs are removed from the phone's user,
    ''' password and reset values so they cannot shift fields. The call blocks until the process
    ''' exits, then reads the log line by line, and the first recognised line decides the result. A
    ''' log with no recognised line gives "", and a missing log gives "kein Logbuch".
    ''' </summary>
    Function Schulfix_Starten() As String
        Dim strReturn As String = ""
        If bSchulfixLaeuft Then
            strReturn = "WARTEN"
            Return strReturn
        End If
        bSchulfixLaeuft = True
        Dim strCMD As String
        If strPasswortResetGUID <> "" Then
            strCMD = "/smpp:" & vbTab & Replace(strUser, vbTab, "") & vbTab & Replace(strPWD, vbTab, "") & vbTab & strPWD_PC & vbTab & Replace(strPasswortResetGUID, vbTab, "")
        Else
            strCMD = "/smph:" & vbTab & Replace(strUser, vbTab, "") & vbTab & Replace(strPWD, vbTab, "") & vbTab & strPWD_PC
        End If

        ' WaitForExit keeps the guard set for the whole run and makes sure the log is complete
        ' before it is read.
        Dim MyProc As Process = Process.Start(strSchulfixPfad, strCMD)
        MyProc.WaitForExit()
        bSchulfixLaeuft = False

        If System.IO.File.Exists(strSchulfixLogFile) Then
            Dim fs As New FileStream(strSchulfixLogFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim sr As New StreamReader(fs, Encoding.Default)

            sr.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim strZeile As String
            While sr.Peek > -1
                strZeile = sr.ReadLine

                If Len(strZeile) > 0 Then
                    ' The checks run per line in this order, and the first match ends the loop.
                    ' "OK" only needs to start the line, so "OK 12" counts as success.
                    Select Case strZeile
                        Case "PasswordResetOK", "PasswordResetFAILED"
                            strReturn = strZeile
                            Exit While
                    End Select
                    If Left(strZeile, 19) = "nur Import-Vorschau" Then
                        strReturn = "Vorschau"
                        Exit While
                    ElseIf Left(strZeile, 2) = "OK" Then
                        strReturn = "OK"
                        Exit While
                    ElseIf strZeile = "Die App-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen." Then
                        strReturn = "falscher Desktop"
                        Exit While
                    ElseIf Left(strZeile, 21) = "abweichender Benutzer" Then
                        ' The user list is the text from position 23, after the 21-character
                        ' marker and one separating character: "abweichender Benutzer u1;u2" gives
                        ' "u1;u2".
                        strUserSerie = Mid(strZeile, 23)
                        strReturn = "abweichender Benutzer"
                        Exit While
                    ElseIf strZeile = "FEHLER Schulfix: Desktop-Datenbank gesperrt!" Then
                        strReturn = "Datenbank gesperrt"
                        Exit While
                    ElseIf strZeile = "Fehler beim Validieren der Import-Daten" Then
                        strReturn = "Daten-Konvertierungs-Fehler"
                        Exit While
                    ElseIf strZeile = "falsches Schulfix-Passwort" Then
                        strReturn = "falsches Schulfix-Passwort"
                        Exit While
                    ElseIf strZeile = "falsches Server-Passwort" Then
                        strReturn = "falsches Server-Passwort"
                        Exit While
                    ElseIf strZeile = "Sie haben keine Zugriffsberechtigung fuer die MOBIL-Funktionen!" Then
                        strReturn = "Zugriffsberechtigung"
                        Exit While
                    ElseIf Left(strZeile, 21) = "HotSync-Abbruch durch" Then
                        strReturn = "Abbruch bei Benutzerwechsel"
                        Exit While
                    ElseIf Left(strZeile, 30) = "Es wurden noch keine Parameter" Then
                        strReturn = "Parameter fehlen"
                        Exit While
                    ElseIf Left(strZeile, 54) = "Synchronisation wurde auf Anwender-Wunsch abgebrochen!" Then
                        strReturn = "Abbruch auf Wunsch"
                        Exit While
                    ElseIf Left(strZeile, 85) = "Die App (iOS/Android)-Funktionen gehören nicht zu Ihrem lizenzierten Funktionsumfang!" Then
                        strReturn = "Lizenz fehlt"
                        Exit While
                    End If
                End If
            End While
            ' Reader and stream are closed only when the loop finishes without an exception.
            sr.Close()
            fs.Close()
        Else
            strReturn = "kein Logbuch"
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Clears attributes such as read-only, then deletes. Returns True whenever the file is absent
    ''' afterwards, including when it never existed. An error jumps to L0, which returns the
    ''' unassigned function value, False.
    ''' </summary>
    Function DateiLöschen(ByVal strFile As String) As Boolean

        On Error GoTo L0
        If System.IO.File.Exists(strFile) Then
            SetAttr(strFile, FileAttribute.Normal)
            System.IO.File.Delete(strFile)
        End If
        Return Not System.IO.File.Exists(strFile)
L0:
        Return DateiLöschen

    End Function

    ''' <summary>
    ''' Xors each character code with 17; applying it twice restores the text, so one function both
    ''' encodes replies and decodes requests. Example: "A" (65) becomes "P" (80) and back. An empty
    ''' input returns Nothing, which VB string comparisons treat like "".
    ''' </summary>
    Function Kodieren(ByVal strZeichen As String) As String
        On Error Resume Next

        Dim intL As Long
        Dim strK As String = Nothing

        For intL = 1 To Len(strZeichen)
            strK &= Chr(17 Xor Asc(Mid$(strZeichen, intL, 1)))
        Next intL
        Return strK

    End Function
    ''' <summary>
    ''' Same scheme with 25, used for the server password. Example: "1" (49) becomes "(" (40).
    ''' </summary>
    Function KodierenPWD(ByVal strZeichen As String) As String
        On Error Resume Next

        Dim intL As Long
        Dim strK As String = Nothing

        For intL = 1 To Len(strZeichen)
            strK &= Chr(25 Xor Asc(Mid$(strZeichen, intL, 1)))
        Next intL
        Return strK

    End Function
    ''' <summary>
    ''' Writes one reply body; a missing response only prints a notice. The headers allow any
    ''' origin, the methods GET, POST and OPTIONS, and the X-Requested-With header, so browser-based
    ''' clients can read the reply.
    ''' </summary>
    Private Sub SendData(ByVal str As String, ByRef response As HttpListenerResponse)
        If response Is Nothing Then
            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("++++++++++++++++++++++++++++++++++++++++++")
            Console.WriteLine("Das Response-Objekt ist nicht mehr gültig!")
            Console.WriteLine("Die Verbindung zum Smartphone ist abgebrochen.")

            Exit Sub
        End If
        ' Construct a response.
        Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(str)

        response.Headers.Add("Access-Control-Allow-Origin", "*")
        response.Headers.Add("Access-Control-Allow-Methods", "GET, POST, OPTIONS")
        response.Headers.Add("Access-Control-Allow-Headers", "X-Requested-With")

        ' Kodieren output can contain character codes above 127, which UTF-8 turns into two bytes
        ' each, so the length comes from the byte buffer, not the string.
        response.ContentLength64 = buffer.Length
        Dim output As System.IO.Stream = response.OutputStream
        ' The response object itself is closed later, in the Finally block of Main_http's loop.
        output.Write(buffer, 0, buffer.Length)
        ' You must close the output stream.
        output.Close()
    End Sub
    ''' <summary>
    ''' Socket variant. A TcpListener on all IPv4 addresses accepts one client at a time and answers
    ''' its WebSocket handshake. Each Read is then treated as one message, framed by a 0x00 byte in
    ''' front and a 0xFF byte at the end, the framing of the early draft WebSocket protocol. The
    ''' handlers mirror Main_http in a simpler form: no cached desktop result, no packed export, no
    ''' SB3 handling, and images come from the .bmp files in the image folder.
    ''' </summary>
    Public Sub Main_socket(ByVal strPort As String, ByVal strIP As String, ByVal strCommand As String)

        ' CInt throws on a non-numeric Port value, before the listener exists.
        Dim Port As Integer = CInt(strPort)
        Dim IPAdress As IPAddress = IPAddress.Parse("0.0.0.0")

        Dim Server As New TcpListener(IPAdress, Port)
        Server.Start()
        Try
            ' Indexes 0 to 1024, so up to 1025 bytes per Read; a longer message is split across
            ' reads, and each part is handled as a message of its own.
            Dim bytes(1024) As Byte
            ' Frame markers: 0x00 is written before and 0xFF after every reply.
            Dim accept As Byte() = {0}
            Dim deny As Byte() = {255}
            Dim data As String = Nothing
            Dim send As Byte()
            Dim client As TcpClient

            Dim i As Integer
            Dim keyNumber1 As UInt32
            Dim keyNumber2 As UInt32

            ImportIndex = 0
            ExportIndex = 0
            ExportIndexBilder = 0
            Dim strAcceptKey As String

            While (True)
                client = Server.AcceptTcpClient()
                Console.WriteLine("verbunden!")
                data = Nothing
                Dim stream As NetworkStream = client.GetStream()

                ' The first Read is taken to hold the whole handshake; the old handshake's eight
                ' challenge bytes must be its last eight bytes.
                i = stream.Read(bytes, 0, bytes.Length)
                Dim request As String = System.Text.Encoding.ASCII.GetString(bytes, 0, i)
                request = request.Replace(vbCr, "").Trim


                ' Header lines after CR removal; lines without ":", such as the request line, are
                ' skipped.
                Dim lines As String() = request.Split(CChar(vbLf))

                request = ""
                Dim origin As String = ""
                Dim key1 As String = ""
                Dim key2 As String = ""

                For j As Integer = 0 To lines.Length() - 1
                    Dim index As Integer = lines(j).IndexOf(":")
                    If index = -1 Then
                        Continue For
                    End If
                    Dim arr As String() = New String(1) {}
                    arr(0) = Left(lines(j), index)
                    arr(1) = Right(lines(j), lines(j).Length - index - 2)
                    Select Case arr(0).ToLower()
                        Case "host"
                            request = arr(1)
                        Case "origin"
                            origin = arr(1)
                        Case "sec-websocket-key1"
                            key1 = arr(1)
                        Case "sec-websocket-key2"
                            key2 = arr(1)
                        ' Standard handshake: the SHA-1 of the key plus the fixed GUID,
                        ' Base64-encoded, is returned as Sec-WebSocket-Accept. The jump then skips
                        ' the old challenge reply and goes to reading messages.
                        Case "sec-websocket-key"
                            key1 = arr(1)
                            Dim GUID As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
                            Dim digest As SHA1 = SHA1.Create()
                            Dim accept_key As [Byte]() = Encoding.UTF8.GetBytes(key1.ToString + GUID)
                            accept_key = digest.ComputeHash(accept_key)
                            strAcceptKey = Convert.ToBase64String(accept_key)
                            Dim you_get As String = "HTTP/1.1 101 Switching Protocols" + vbCr & vbLf + "Upgrade: websocket" + vbCr & vbLf + "Connection: Upgrade" + vbCr & vbLf + "Sec-WebSocket-Accept: " + strAcceptKey + vbCr & vbLf + vbCr & vbLf
                            Dim str_send As [Byte]() = Encoding.UTF8.GetBytes(you_get)
                            stream.Write(str_send, 0, str_send.Length)
                            Console.WriteLine("Das Protokoll, mit dem Ihr Smartphone sendet, wird nicht unterstützt!")
                            GoTo CheckFurtherData
                    End Select
                Next

                ' Key number for the old handshake: all digits of the key form a number, which is
                ' divided by the count of spaces. Example: "4 0 8" gives 408 / 2 = 204. Without
                ' any space the previous connection's value stays, since the variables live
                ' outside the loop.
                Dim strLen1 As String = ""
                Dim wordcount1 As UInt32 = 0
                For j As Integer = 0 To key1.Length() - 1
                    If key1(j) >= "0" And key1(j) <= "9" Then
                        strLen1 = String.Concat(strLen1, key1(j))
                    ElseIf key1(j) = " " Then
                        wordcount1 += 1
                    End If
                Next
                If wordcount1 > 0 Then
                    keyNumber1 = CType(Convert.ToInt64(strLen1) / wordcount1, UInt32)
                End If

                Dim strLen2 As String = ""
                Dim wordcount2 As UInt32 = 0
                For j As Integer = 0 To key2.Length - 1
                    If key2(j) >= "0" And key2(j) <= "9" Then
                        strLen2 = String.Concat(strLen2, key2(j))
                    ElseIf key2(j) = " " Then
                        wordcount2 += 1
                    End If
                Next
                If wordcount2 > 0 Then
                    keyNumber2 = CType(Convert.ToInt64(strLen2) / wordcount2, UInt32)
                End If

                ' 16-byte challenge: both key numbers in big-endian order (the reversal flips
                ' BitConverter's little-endian bytes on Windows), followed by the last eight bytes
                ' read. Its MD5 hash is appended after the blank line that ends the response
                ' headers.
                Dim Array1 As Byte() = New Byte(16 - 1) {}
                Dim array2 As Byte() = BitConverter.GetBytes(keyNumber1)
                Dim array3 As Byte() = BitConverter.GetBytes(keyNumber2)
                Array.Reverse(array2)
                Array.Reverse(array3)
                array2.CopyTo(Array1, 0)
                array3.CopyTo(Array1, 4)
                Array.Copy(bytes, i - 8, Array1, 8, 8)

                Dim md5 As MD5 = New MD5CryptoServiceProvider()
                Dim serverKey1 As Byte() = md5.ComputeHash(Array1)

                Dim shakehand As [Byte]() = Encoding.ASCII.GetBytes("HTTP/1.1 101 WebSocket Protocol Handshake" + vbCr & vbLf + "Upgrade: WebSocket" + vbCr & vbLf + "Connection: Upgrade" + vbCr & vbLf + "Sec-WebSocket-Origin: " + origin + vbCr & vbLf + "Sec-WebSocket-Location: ws://" + request + "/" + vbCr & vbLf + vbCr & vbLf)
                ' New Byte(n + 15) has n + 16 elements: exactly the header bytes plus the 16-byte
                ' digest.
                Dim shakehandPlusServerKey As Byte() = New Byte(shakehand.Length + 15) {}
                shakehand.CopyTo(shakehandPlusServerKey, 0)
                serverKey1.CopyTo(shakehandPlusServerKey, shakehand.Length)
                stream.Write(shakehandPlusServerKey, 0, shakehandPlusServerKey.Length)


' Message loop for this client. A Read that returns 0 means the client closed the connection; the
' client is then closed before the server waits for the next one.
CheckFurtherData:
                ' Read all available data which maybe is the client's request
                i = stream.Read(bytes, 0, bytes.Length)
                Dim datarequest As String = ""
                While (i <> 0)
                    ' Skips the leading 0x00 and the trailing 0xFF of the frame.
                    data = System.Text.Encoding.UTF8.GetString(bytes, 1, i - 2)

                    data = Kodieren(data)
                    Dim str As String = data
                    ' Every mode other than "alles" masks records and CHK/PWD values, like the
                    ' HTTP "daten" mode.
                    Select Case strAnsicht
                        Case "alles"
                        Case Else
                            str = Mid(str, InStr(str, "_") + 1)
                            If InStr(str, FeldT) > 0 Then
                                Mid(str, 1, 2) = "XX"
                            Else
                                Select Case Left(str, 3)
                                    Case "CHK", "PWD"
                                        For x As Integer = 4 To Len(str)
                                            Mid(str, x, 1) = "X"
                                        Next
                                End Select
                            End If
                    End Select

                    Console.WriteLine("Received: {0}", str)

                    ' Same end-marker handling and acknowledgment as in Main_http.
                    If Left(data, 4) = "sfd_" Then
                        Dim FlagFertig As Boolean = False
                        Dim z As Integer = InStr(data, "sfd_fertig", CompareMethod.Binary)
                        If z >= 2 Then
                            data = Left(data, z - 3)
                            FlagFertig = True
                        End If
                        z = InStr(data, "sfd_fertig", CompareMethod.Binary)
                        If z >= 2 Then
                            data = Left(data, z - 3)
                            FlagFertig = True
                        End If

                        If data = "sfd_fertig" Or FlagFertig Then
                        Else
                            strImportDaten &= Mid(data, 5)
                        End If
                        'Datenempfang an Smartphone weiter melden

                        datarequest = Kodieren("TBL" & FeldT & "daten" & FeldT & "" & FeldT & "")
                        send = Encoding.UTF8.GetBytes(datarequest)
                        stream.Write(accept, 0, 1)
                        stream.Write(send, 0, send.Length)
                        stream.Write(deny, 0, 1)
                        data = ""

                    ElseIf Left(data, 4) = "sfo_" Then

                        Dim tstr As String = Left(data, 7)
                        Select Case tstr
                            ' Unlike the HTTP handler, no cached result and no reset value are
                            ' cleared here, because this server keeps neither.
                            Case "sfo_CHK"
                                Dim strPWD_Schirm As String
                                If bSyncLaeuft Then
                                    datarequest = Kodieren("sfo_DOPPELSYNC")
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                    Exit Select
                                End If
                                bSyncLaeuft = True
                                strPWD_Schirm = Mid(data, 8)
                                If strPWD_Schirm <> KodierenPWD(strPWD_PC) Then
                                    datarequest = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Server-Passwort!" & FeldT & "")
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                    Console.WriteLine("ungültiges Passwort vom Smartphone empfangen...")
                                    bSyncLaeuft = False
                                Else
                                    DateiLöschen(strImportFile)
                                    DateiLöschen(strExportFile)
                                    DateiLöschen(strSchulfixLogFile)
                                    If Dir(strImportFile) <> "" Then
                                        Console.WriteLine("lokale Import-Datei konnte nicht gelöscht werden!")
                                    End If
                                    datarequest = Kodieren("sfo_USR")
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                End If
                                data = ""

                            Case "sfo_USR"
                                strUser = Mid(data, 8)
                                datarequest = Kodieren("sfo_PWD")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                            Case "sfo_PWD"
                                strPWD = Mid(data, 8)
                                datarequest = Kodieren("sfo_VSH")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                            Case "sfo_VSH"
                                bNurVorschau = Mid(data, 8) = "1"
                                datarequest = Kodieren("sfo_EXP")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                            ' Only bNurExportieren is taken from the value; packing and SB3
                            ' handling are never turned on here.
                            Case "sfo_EXP"
                                bNurExportieren = Mid(data, 8) = "1"
                                datarequest = Kodieren("sfo_DBV")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)

                            ' Rebuilds the 40 schemas (0 to 39) only for versions up to 8181. For
                            ' a higher version, arrExportTabellen keeps its previous content,
                            ' which is Nothing on the first sync.
                            Case "sfo_DBV"
                                Dim j As Integer
                                strDBVersion = Mid(data, 8)
                                ImportIndex = 0
                                ExportIndex = 0
                                ExportIndexBilder = 0
                                strImportDaten = ""

                                j = Val(strDBVersion)
                                If j <= 8181 Then
                                    arrExportTabellen = New String(39) {}
                                    arrExportTabellen(0) = "P_DB" & FeldT & "'PCDBVers','DBMin','User','lngDate','MobileGUID','PCGUID','bModul','bCL'"
                                    arrExportTabellen(1) = "P_NO" & FeldT & "'bPlusMinus','dblNotePlus','dblNoteMinus','KeyDurchschnitt','bDurchRundenN','intNachkomma','bDurchRundenU','intNachkommaUA','bDurchUA_Gewichten','bbenDurchU_nurSEK','bDurch_Gewicht_Erstellen','dblDurch_Gewicht_HJ1','dblDurch_Gewicht_HJ2','n5abrundenN','n5abrundenU','n5abrundenNK','n5abrundenKL','bDurchRundenKL','intNachkommaKL'"
                                    arrExportTabellen(2) = "P_WV" & FeldT & "'Tage','wvGrund'"
                                    arrExportTabellen(3) = "P_FZ" & FeldT & "'VorgabeEU','fzGrund','TageMit0'"
                                    arrExportTabellen(4) = "SJ" & FeldT & "'Schuljahr','sjBeginn','sjEnde'"
                                    arrExportTabellen(5) = "SC" & FeldT & "'SchNr','Name1','PLZ','Ort','GUID','IMPSchNr'"
                                    arrExportTabellen(6) = "CL_TX" & FeldT & "'SchNr','Nr','Bezeichnung','strRes1','lngRes1','strRes2','Status'"
                                    arrExportTabellen(7) = "CL" & FeldT & "'SchNr','TX_Nr','Nr','Wert','Datum','Bemerkung','Status'"
                                    arrExportTabellen(8) = "NS" & FeldT & "'SchNr','Datum'"
                                    arrExportTabellen(9) = "NU" & FeldT & "'SchNr','Klasse','Datum'"
                                    arrExportTabellen(10) = "NR" & FeldT & "'SchNr','Nr'"
                                    arrExportTabellen(11) = "NN" & FeldT & "'SchNr','Klasse','Gruppe','Fach','NotenNr','Inhalt','Art','Datum','Gewicht','LehrerNr','SchluesselNr','Bem1','Bem2','Bem3','BenDurch','BenGewicht','NSmitProzent','lngRes2','strRes1','Status'"
                                    arrExportTabellen(12) = "NO" & FeldT & "'SchNr','NotenNr','Nr','Note','PF','Bem1','strRes1','lngRes1','NoSys','NoSysNote','Status'"
                                    arrExportTabellen(13) = "ZE" & FeldT & "'SchNr','Nr','optKlasse','Fach','Jahreszeugnis','Note','Status'"
                                    arrExportTabellen(14) = "NL" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"

                                    Dim strVers As String = strVersion
                                    strVers = Replace(strVers, ".", "")
                                    If strVers >= 1400 Then
                                        arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys','strRes1','Status'"
                                    Else
                                        arrExportTabellen(15) = "NM" & FeldT & "'SchNr','NL_Nr','Note','PF','NoSys'"
                                    End If
                                    arrExportTabellen(16) = "NL_NN" & FeldT & "'SchNr','NotenNr','Nr','Name','PF','Art','maxWert','n1','n2','n3','n4','n5','Notenabzug','Fehlerabzug','Fehlerschwelle','lngRes1','Status'"
                                    arrExportTabellen(17) = "LE" & FeldT & "'SchNr','Nr','Nachname','Vorname'"
                                    arrExportTabellen(18) = "NY" & FeldT & "'SchNr','System'"
                                    arrExportTabellen(19) = "NX" & FeldT & "'SchNr','Klasse','System'"
                                    arrExportTabellen(20) = "TA" & FeldT & "'SchNr','Art','Gewicht','Kuerzel'"
                                    arrExportTabellen(21) = "FA" & FeldT & "'SchNr','Fach'"
                                    arrExportTabellen(22) = "WV" & FeldT & "'SchNr','Nr','Zaehler','Datum','Grund','Erledigt','Grund2','Dat_Mitteilung','lngRes','strRes','Dat_Erledigt','lngRes2','strRes2','Status'"
                                    arrExportTabellen(23) = "TX_WV" & FeldT & "'SchNr','strRes1'"
                                    arrExportTabellen(24) = "FZ" & FeldT & "'SchNr','Nr','lngRes2','vonDatum','bisDatum','Entschuldigt','Tage','Stunden','strRes2','Grund','Frei1','Dat_Entschuldigt','KZ','Schulstunde','Gruppe','Fach','Status'"
                                    arrExportTabellen(25) = "TX_FZ" & FeldT & "'SchNr','strRes1'"
                                    arrExportTabellen(26) = "DA" & FeldT & "'SchNr','Nr','Memo','Status'"
                                    arrExportTabellen(27) = "KL" & FeldT & "'SchNr','Klasse','Nr','Nachname','Vorname','Geschlecht','Straße','PLZ','Ort','Geburtsdatum','Geburtsort','Eintritt','Austritt','Konfession','Staat','Erziehungsberechtigte','TelPrivat','TelGeschaeft','TelMobil','EMail','Frei1','Frei2','Frei3','Frei4','Frei5','Frei6','Status'"
                                    arrExportTabellen(28) = "KLGR" & FeldT & "'SchNr','Klasse','Art'"
                                    arrExportTabellen(29) = "GR" & FeldT & "'SchNr','Kuerzel','Nr','Nachname','Vorname','Klasse'"
                                    arrExportTabellen(30) = "NG" & FeldT & "'SchNr','Nr','Fach','intGewichtungsArt','Wert1','Wert2','Wert3','Wert4','Wert5'"
                                    arrExportTabellen(31) = "UP" & FeldT & "'SchNr','Datum','Stunde','ID','Fach','Thema','RA_Nr','lngRes1','Klasse','Status'"
                                    arrExportTabellen(32) = "UZ" & FeldT & "'SchNr','Stunde'"
                                    arrExportTabellen(33) = "UP_STD" & FeldT & "'SchNr','strRes1','strRes2'"
                                    arrExportTabellen(34) = "RA" & FeldT & "'SchNr','Nr'"
                                    arrExportTabellen(35) = "UP_KZ" & FeldT & "'SchNr','lngRes1','strRes1','Farbe1','Farbe'"
                                    arrExportTabellen(36) = "UP_TX" & FeldT & "'SchNr','Bezeichnung','Art','Art_Gruppe','Zeilen','Nr'"
                                    arrExportTabellen(37) = "UT" & FeldT & "'SchNr','UP_ID','TX_Nr','Sort','Text','Long','Status'"
                                    arrExportTabellen(38) = "KALE" & FeldT & "'Datum','Termin','Status'"
                                    arrExportTabellen(39) = "SB" & FeldT & "'SchNr','Nr','Bild','Status'"
                                End If
                                datarequest = Kodieren("TBL" & FeldT & "start" & FeldT & "" & FeldT & "")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Daten werden vom Smartphone empfangen...")
                        End Select
                        data = ""

                    ElseIf Left(data, 6) = "TBL_OK" Then
                        ' Same as Main_http's TBL_OK, except that the whole buffer is written and
                        ' no images are decoded.
                        If ImportIndex > UBound(arrExportTabellen) Then
                            If strImportDaten <> "" Then
                                Dim fsExportMode As New FileStream(strImportFile, FileMode.Create)
                                Dim swExport As New StreamWriter(fsExportMode, Encoding.Default)
                                swExport.WriteLine(strImportDaten)
                                swExport.Close()
                                strImportDaten = ""
                            End If
                            datarequest = Kodieren("TBL" & FeldT & "ende" & FeldT & "" & FeldT & "")
                            send = Encoding.UTF8.GetBytes(datarequest)
                            stream.Write(accept, 0, 1)
                            stream.Write(send, 0, send.Length)
                            stream.Write(deny, 0, 1)
                            Console.WriteLine("Daten komplett vom Smartphone empfangen...")
                            ImportIndex = 0
                        Else
                            datarequest = "TBL" & FeldT & arrExportTabellen(ImportIndex)
                            datarequest = Kodieren(datarequest)
                            send = Encoding.UTF8.GetBytes(datarequest)
                            stream.Write(accept, 0, 1)
                            stream.Write(send, 0, send.Length)
                            stream.Write(deny, 0, 1)
                            ImportIndex = ImportIndex + 1
                            Console.Write("(" & ImportIndex.ToString & " / " & (UBound(arrExportTabellen) + 1).ToString & ") ")
                        End If
                        data = ""

                    ElseIf Left(data, 6) = "EXP_OK" Then
                        ' Export, one message per EXP_OK: records first, then one image per
                        ' request, then the final message. Each .bmp is deleted right after it is
                        ' sent.
                        If ExportIndex > UBound(arrImportDaten) Then
                            If ExportIndexBilder > UBound(arrBilder) Then
                            ElseIf Not bNurVorschau Then
                                If arrBilder(ExportIndexBilder) <> "" Then
                                    Dim strNachricht As String = ""
                                    Dim strBild As String = Left(arrBilder(ExportIndexBilder), Len(arrBilder(ExportIndexBilder)) - 4)
                                    Dim t As Integer = InStr(strBild, "_")
                                    Dim strSchnr As String = Left(strBild, t - 1)
                                    Dim strNr As String = Mid(strBild, t + 1)
                                    Dim bmpImage As Bitmap
                                    ' Unlike the HTTP path, there is no existence check and no
                                    ' strArten lookup; each listed file is sent as it is.
                                    bmpImage = New Bitmap(strBildPfad & arrBilder(ExportIndexBilder))
                                    strNachricht = BitmapToBase64(bmpImage)
                                    datarequest = "EXP" & FeldT & "SB" & FeldT & strSchnr & FeldT & strNr & FeldT & strNachricht & FeldT & " " & FeldT
                                    datarequest = Kodieren(datarequest)
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                    Console.Write("(Bild: " & ExportIndexBilder.ToString & " / " & UBound(arrBilder).ToString & ") ")
                                    bmpImage.Dispose()
                                    DateiLöschen(strBildPfad & arrBilder(ExportIndexBilder))
                                Else
                                    datarequest = "EXP" & FeldT & "start"
                                    datarequest = Kodieren(datarequest)
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                End If
                                ExportIndexBilder = ExportIndexBilder + 1
                                GoTo ExportWeiter
                            End If
                            ' Final message; the server prints its address again and keeps reading
                            ' on this connection.
                            datarequest = Kodieren("Daten komplett uebertragen")
                            send = Encoding.UTF8.GetBytes(datarequest)
                            stream.Write(accept, 0, 1)
                            stream.Write(send, 0, send.Length)
                            stream.Write(deny, 0, 1)
                            Console.WriteLine("")
                            Console.WriteLine("Daten wurden an Smartphone übertragen...")
                            Console.WriteLine("")
                            Console.WriteLine("")
                            Console.WriteLine("Desktop-PC-IP: " & strIP)
                            Console.WriteLine("Port: " & strPort)
                            Console.WriteLine("Warte auf Verbindungsaufbau vom Smartphone... ")
                            DateiLöschen(strImportFile)
                            DateiLöschen(strExportFile)
                            DateiLöschen(strSchulfixLogFile)
                            bSyncLaeuft = False
                            ExportIndex = 0
                            ' With a "/usr:" start argument, the desktop executable is relaunched
                            ' with "/usr=" and "/pwd=" arguments and this process ends.
                            If AufrufUsr <> "" Then
                                strCommand = "/usr=" & AufrufUsr & "/pwd=" & AufrufPwd
                                Process.Start(strSchulfixPfad, strCommand)
                                End
                            End If
                        Else
                            ' Records are sent one per request, including image records, because
                            ' StartBilderIndex is not used here.
                            If Not bNurVorschau Then
                                If arrImportDaten(ExportIndex) <> "" Then
                                    datarequest = "EXP" & FeldT & arrImportDaten(ExportIndex)
                                    datarequest = Kodieren(datarequest)
                                    Console.Write("(Send: " & ExportIndex.ToString & " / " & (UBound(arrImportDaten) - 1).ToString & ") ")
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                Else
                                    datarequest = "EXP" & FeldT & "start"
                                    datarequest = Kodieren(datarequest)
                                    send = Encoding.UTF8.GetBytes(datarequest)
                                    stream.Write(accept, 0, 1)
                                    stream.Write(send, 0, send.Length)
                                    stream.Write(deny, 0, 1)
                                End If
                                ExportIndex += 1
                            End If
                        End If
ExportWeiter:
                    ElseIf Left(data, 14) = "schulfix_start" Then
                        Console.WriteLine("Synchronisation wird durchgeführt...")

                        bNurVorschau = False

                        ' No cached result: every schulfix_start that arrives while no desktop run
                        ' is active launches a new one.
                        Dim strSchulfixAntwort As String = Schulfix_Starten()
                        Select Case strSchulfixAntwort
                            Case "WARTEN"

                            Case "OK"
                                data = ""
                                ' On success, loads the export records and lists every .bmp file
                                ' in the image folder into arrBilder. Since bNurVorschau was
                                ' cleared above, with at least two records it sends DEL2 for every
                                ' non-empty schema back to back within this single step, then
                                ' EXP/start.
                                Dim strInput As String = My.Computer.FileSystem.ReadAllText(strExportFile, System.Text.Encoding.Default)
                                Dim arr() As String = strInput.Split(CChar(SatzT))
                                arrImportDaten = arr
                                ReDim arrBilder(0)
                                If Directory.Exists(strBildPfad) Then
                                    Dim diBilder As New DirectoryInfo(strBildPfad)
                                    Dim arrDateien As FileInfo() = diBilder.GetFiles("*.bmp")
                                    For Each fiBild As FileInfo In arrDateien
                                        ReDim Preserve arrBilder(UBound(arrBilder) + 1)
                                        arrBilder(UBound(arrBilder)) = fiBild.Name
                                    Next
                                End If
                                ExportIndexBilder = 1
                                If Not bNurVorschau Then
                                    If UBound(arrImportDaten) > 0 Then
                                        For t As Integer = LBound(arrExportTabellen) To UBound(arrExportTabellen)
                                            datarequest = Trim(arrExportTabellen(t))
                                            If datarequest <> "" Then
                                                datarequest = "DEL2" & FeldT & datarequest
                                                datarequest = Kodieren(datarequest)
                                                send = Encoding.UTF8.GetBytes(datarequest)
                                                stream.Write(accept, 0, 1)
                                                stream.Write(send, 0, send.Length)
                                                stream.Write(deny, 0, 1)
                                            End If
                                        Next
                                    End If
                                End If
                                datarequest = "EXP" & FeldT & "start"
                                datarequest = Kodieren(datarequest)
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)

                            ' Preview: bNurVorschau stops later EXP_OK requests from sending
                            ' records.
                            Case "Vorschau"
                                bNurVorschau = True
                                datarequest = Kodieren("VORSCHAU" & FeldT & "" & FeldT & "Es wird nur eine Vorschau auf den Import erstellt" & FeldT & "Es werden keine Daten vom Desktop-PC importiert")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Es wird nur eine Vorschau auf den Import erstellt!")
                                Console.WriteLine("Es werden keine Daten vom Desktop-PC importiert")

                            Case "Datenbank gesperrt"
                                datarequest = Kodieren("FEHLER" & FeldT & "DB" & FeldT & "Desktop-PC-Datenbank ist gesperrt!" & FeldT & "Bitte Schulfix am PC beenden und Synchronisation erneut starten!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Desktop-PC-Datenbank ist gesperrt!")
                                Console.WriteLine("Bitte Schulfix am PC beenden und Synchronisation erneut starten")
                                bSyncLaeuft = False
                            Case "falsches Schulfix-Passwort"
                                datarequest = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Benutzer-Passwort" & FeldT & "")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("ungültiges Benutzer-Passwort!")
                                bSyncLaeuft = False
                            Case "falsches Server-Passwort"
                                datarequest = Kodieren("FEHLER" & FeldT & "PWD" & FeldT & "ungültiges Server-Passwort!" & FeldT & "")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("ungültiges Server-Passwort vom Smartphone empfangen...")
                                bSyncLaeuft = False
                            Case "abweichender Benutzer"
                                datarequest = Kodieren("FEHLER" & FeldT & "USR" & FeldT & "ungültiger Benutzer" & FeldT & strUserSerie)
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("ungültiger Benutzer!")
                                Console.WriteLine("gültige Benutzer sind:")
                                Console.WriteLine(strUserSerie)
                                bSyncLaeuft = False
                            Case "falscher Desktop"
                                datarequest = Kodieren("FEHLER" & FeldT & "PC" & FeldT & "abweichender Desktop-PC" & FeldT & "Die Smartphone-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen.")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("abweichender Desktop-PC!")
                                Console.WriteLine("Die Smartphone-Datenbank wurde nicht mit DIESEM Desktop-PC erstellt! Die Synchronisation wird auf Wunsch abgebrochen.")
                                bSyncLaeuft = False
                            Case "kein Logbuch"
                                datarequest = Kodieren("FEHLER" & FeldT & "LOG" & FeldT & "Logbuch fehlt" & FeldT & "Es wurde keine Logdatei vom Schulfix-Desktop-Programm zurückgegeben!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Logbuch fehlt!")
                                Console.WriteLine("Es wurde keine Logdatei vom Schulfix-Desktop-Programm zurückgegeben")
                                bSyncLaeuft = False
                            Case "Daten-Konvertierungs-Fehler"
                                datarequest = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "Daten-Konvertierungs-Fehler" & FeldT & "Es trat ein Fehler beim Validieren der Import-Daten auf!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Daten-Konvertierungs-Fehler!")
                                Console.WriteLine("Es trat ein Fehler beim Validieren der Import-Daten auf")
                                bSyncLaeuft = False
                            Case "Zugriffsberechtigung"
                                datarequest = Kodieren("FEHLER" & FeldT & "RECHTE" & FeldT & "FEHLENDE RECHTE" & FeldT & "Sie haben keine Zugriffsberechtigung für die MOBIL-Funktionen im Schulfix-Desktop-Programm!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Zugriffsrechte-Fehler!")
                                Console.WriteLine("Sie haben keine Zugriffsberechtigung für die MOBIL-Funktionen im Schulfix-Desktop-Programm!")
                                bSyncLaeuft = False
                            Case "Abbruch bei Benutzerwechsel"
                                datarequest = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "manueller Sync-Abbruch nach Dialog 'Benutzer-Wechsel'!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Abbruch!")
                                Console.WriteLine("manueller Sync-Abbruch nach Dialog 'Benutzer-Wechsel'!")
                                bSyncLaeuft = False
                            Case "Parameter fehlen"
                                datarequest = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "Es wurden noch keine Sync-Parameter in der Schulfix-Desktop-Version eingestellt!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Abbruch!")
                                Console.WriteLine("Es wurden noch keine Sync-Parameter beim ausgewählten Benutzer in der Schulfix-Desktop-Version eingestellt!")
                                bSyncLaeuft = False
                            Case "Abbruch auf Wunsch"
                                datarequest = Kodieren("FEHLER" & FeldT & "DATEN" & FeldT & "ABBRUCH" & FeldT & "Abbruch auf Anwender-Wunsch!")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                Console.WriteLine("Abbruch!")
                                Console.WriteLine("Synchronisation wurde aufgrund Anwender-Wunsch abgebrochen!")
                                bSyncLaeuft = False
                            Case Else
                                datarequest = Kodieren("FEHLER" & FeldT & "unbehandelter Fehler" & FeldT & "unbehandelter Fehler" & FeldT & "unbehandelter Fehler")
                                send = Encoding.UTF8.GetBytes(datarequest)
                                stream.Write(accept, 0, 1)
                                stream.Write(send, 0, send.Length)
                                stream.Write(deny, 0, 1)
                                bSyncLaeuft = False
                        End Select
                    End If

                    data = ""


                    ' Blocks until the next message arrives or the client closes.
                    i = stream.Read(bytes, 0, bytes.Length)



                End While
                ' Shutdown and end connection
                client.Close()

            End While

        Catch e As SocketException
            ' A socket error ends the accept loop; Finally stops the listener, and the prompt
            ' below waits for Enter.
            Console.WriteLine("SocketException: {0}", e)
            bSyncLaeuft = False


        Finally
            Server.Stop()


        End Try

        Console.WriteLine(vbCr & "Hit enter to continue....")
        Console.Read()
    End Sub
End Module
