Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' Starts SchulfixAppSync.exe as the README does, under Mono in a folder of its own with the
' stand-ins beside it and an INI of the test's, and talks to it as the phone does.
Friend Class Programm
    Implements IDisposable

    Public Shared ReadOnly F As String = Chr(164)
    Public Shared ReadOnly S As String = Chr(165)
    Public ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "sfsync-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly Prozess As Process
    Private ReadOnly Ausgabe As New StringBuilder

    Sub New(Optional ByVal strINI As String = "", Optional ByVal strArgumente As String = "")
        Directory.CreateDirectory(Ordner)
        For Each strDatei As String In {"SchulfixAppSync.exe", "libkernel32.so", "schulfix.exe", "schulfix.ini"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strDatei), Path.Combine(Ordner, strDatei))
        Next
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        File.WriteAllText(Path.Combine(Ordner, "SchulfixAppSync.ini"), "[Parameter]" & vbLf & "Port=" & Port & vbLf & strINI)

        Dim info As New ProcessStartInfo("mono", "SchulfixAppSync.exe " & strArgumente)
        info.WorkingDirectory = Ordner
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Encoding.UTF8
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Prozess = Process.Start(info)
        AddHandler Prozess.OutputDataReceived, Sub(o, e)
                                                   SyncLock Ausgabe
                                                       Ausgabe.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        Prozess.BeginOutputReadLine()
        Dim bis As Date = Now.AddSeconds(30)
        Do Until Konsole.Contains("Warte auf Verbindungsaufbau") OrElse Now > bis
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public ReadOnly Property Konsole As String
        Get
            SyncLock Ausgabe
                Return Ausgabe.ToString
            End SyncLock
        End Get
    End Property

    ' The INI line for a server password, in its layout: every tenth character from the 15th on,
    ' a ¼ for a place left empty.
    Public Shared Function ServerPasswort(ByVal strPWD As String) As String
        Dim feld As Char() = New String("x"c, 10 * strPWD.Length + 20).ToCharArray
        For j As Integer = 1 To strPWD.Length + 1
            feld(4 + j * 10) = If(j <= strPWD.Length, strPWD(j - 1), Chr(188))
        Next
        Return "ServerPasswort=" & New String(feld) & vbLf
    End Function

    Public Shared Function Kodieren(ByVal str As String, Optional ByVal n As Integer = 17) As String
        Return String.Concat(str.Select(Function(c) ChrW(AscW(c) Xor n)))
    End Function

    ' One message over HTTP, by POST or by GET ?Schulfix=, coded both ways.
    Public Function Senden(ByVal str As String, Optional ByVal bGet As Boolean = False) As String
        Using wc As New WebClient
            wc.Encoding = Encoding.UTF8
            If bGet Then Return Wiederholen(Function() Kodieren(wc.DownloadString("http://127.0.0.1:" & Port & "/?Schulfix=" & Uri.EscapeDataString(Kodieren(str)))))
            Return Wiederholen(Function() Kodieren(wc.UploadString("http://127.0.0.1:" & Port & "/", Kodieren(str))))
        End Using
    End Function

    ' The console shows the port before the listener starts: a refused connection is tried again.
    Public Shared Function Wiederholen(Of T)(ByVal f As Func(Of T)) As T
        For versuch As Integer = 1 To 100
            Try
                Return f()
            Catch ex As Exception When versuch < 100 AndAlso (TypeOf ex Is SocketException OrElse
                TypeOf ex Is WebException AndAlso CType(ex, WebException).Status = WebExceptionStatus.ConnectFailure)
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    ' Logs in as the stand-in's user, up to the list of tables.
    Public Function Anmelden(Optional ByVal strExp As String = "0", Optional ByVal strUser As String = "Lehrer", Optional ByVal strPWD As String = "geheim") As String
        Senden("sfo_CHK")
        Senden("sfo_USR" & strUser)
        Senden("sfo_PWD" & strPWD)
        Senden("sfo_VSH0")
        Senden("sfo_EXP" & strExp)
        Return Senden("sfo_DBV8600")
    End Function

    ' Walks the tables, sending the rows that are given for a table, up to TBL¤ende; returns their count.
    Public Function TabellenSenden(ByVal zeilen As Dictionary(Of String, String)) As Integer
        Dim n As Integer = 0
        Dim a As String = Senden("TBL_OK")
        Do While a.StartsWith("TBL" & F) AndAlso a <> "TBL" & F & "ende" & F & F
            Dim strTabelle As String = a.Split(CChar(F))(1)
            If zeilen.ContainsKey(strTabelle) Then Senden("sfd_" & zeilen(strTabelle))
            n += 1
            a = Senden("TBL_OK")
        Loop
        Return n
    End Function

    ' From DEL_NEXT to the last EXP_OK; returns every answer on the way.
    Public Function Empfangen() As List(Of String)
        Dim antworten As New List(Of String)
        Do
            antworten.Add(Senden("DEL_NEXT"))
        Loop Until antworten.Last = "EXP" & F & "start"
        Do
            antworten.Add(Senden("EXP_OK"))
        Loop Until antworten.Last = "Daten komplett uebertragen" OrElse antworten.Count > 1000
        Return antworten
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Prozess.HasExited Then Prozess.Kill()
        Prozess.WaitForExit()
        Directory.Delete(Ordner, True)
    End Sub
End Class
