Imports System.Net.Sockets
Imports System.Text
Imports Xunit

Public Class SocketTests
    Private Shared ReadOnly F As String = Programm.F
    Private Shared ReadOnly S As String = Programm.S

    <Fact>
    Sub GanzeSynchronisationUeberWebSocket()
        ' Protokoll=socket makes the program speak WebSocket on the INI port; user and password
        ' are also passed as command-line arguments.
        Using p As New Programm("Protokoll=socket", "/usr:Lehrer/pwd:geheim"), c As New TcpClient
            ' The connect is retried while the listener is not yet up.
            Programm.Wiederholen(Function()
                                     c.Connect("127.0.0.1", p.Port)
                                     Return True
                                 End Function)
            Dim st As NetworkStream = c.GetStream
            ' The handshake of the draft protocol, with its published example keys and answer.
            Dim anfrage As Byte() = Encoding.ASCII.GetBytes("GET /demo HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & p.Port & vbCrLf &
                "Upgrade: WebSocket" & vbCrLf & "Sec-WebSocket-Key2: 12998 5 Y3 1  .P00" & vbCrLf &
                "Sec-WebSocket-Key1: 4 @1  46546xW%0l 1 5" & vbCrLf & "Origin: http://example.com" & vbCrLf & vbCrLf & "^n:ds[4U")
            st.Write(anfrage, 0, anfrage.Length)
            Dim puffer As New List(Of Byte)
            ' Appends whatever one Read returns; 0 bytes means the server closed the stream, which
            ' is thrown so the test fails instead of looping for ever.
            Dim Lesen = Sub()
                            Dim b(65535) As Byte
                            Dim n As Integer = st.Read(b, 0, b.Length)
                            If n = 0 Then Throw New IO.EndOfStreamException()
                            puffer.AddRange(b.Take(n))
                        End Sub
            Dim strKopf As String = ""
            Do
                Lesen()
                strKopf = Encoding.ASCII.GetString(puffer.ToArray)
            Loop Until strKopf.Contains(vbCrLf & vbCrLf) AndAlso puffer.Count >= strKopf.IndexOf(vbCrLf & vbCrLf) + 20
            Dim ende As Integer = strKopf.IndexOf(vbCrLf & vbCrLf) + 4
            Assert.Equal("8jKS'y:G*Co,Wxa-", Encoding.ASCII.GetString(puffer.ToArray, ende, 16))
            ' Drops the header and the 16 answer bytes, so puffer starts at the first frame.
            puffer.RemoveRange(0, ende + 16)

            ' Messages framed as 0x00 ... 0xFF, one a read.
            Dim Rahmen = Function() As String
                             ' A frame is 0x00, UTF-8 text, 0xFF, with 0x00 at index 0; for bytes
                             ' 00 41 42 FF, i is 3 and the text is the two bytes from index 1.
                             Do While Not puffer.Contains(255)
                                 Lesen()
                             Loop
                             Dim i As Integer = puffer.IndexOf(255)
                             Dim str As String = Encoding.UTF8.GetString(puffer.ToArray, 1, i - 1)
                             ' Removing only through 0xFF keeps any further frame that came in the
                             ' same read.
                             puffer.RemoveRange(0, i + 1)
                             Return Programm.Kodieren(str)
                         End Function
            Dim Senden = Function(str As String) As String
                             ' Text is coded with Kodieren before framing, and Rahmen decodes the
                             ' answer.
                             Dim b As Byte() = {CByte(0)}.Concat(Encoding.UTF8.GetBytes(Programm.Kodieren(str))).Concat({CByte(255)}).ToArray
                             st.Write(b, 0, b.Length)
                             Return Rahmen()
                         End Function

            For Each str As String In {"sfo_CHK", "sfo_USRLehrer", "sfo_PWDgeheim", "sfo_VSH0", "sfo_EXP0"}
                Senden(str)
            Next
            ' The answer to sfo_DBV opens the table walk.
            Assert.Equal("TBL" & F & "start" & F & F, Senden("sfo_DBV8181"))
            Dim a As String = Senden("TBL_OK")
            Do Until a = "TBL" & F & "ende" & F & F
                If a.StartsWith("TBL" & F & "NO" & F) Then Senden("sfd_NO" & F & "1" & F & "7" & S)
                a = Senden("TBL_OK")
            Loop
            a = Senden("schulfix_start")
            ' After schulfix_start the DEL2 messages arrive unasked and are read with Rahmen until
            ' EXP¤start.
            Do Until a = "EXP" & F & "start"
                Assert.StartsWith("DEL2" & F, a)
                a = Rahmen()
            Loop
            Dim antworten As New List(Of String)
            ' The count guard ends the loop if the final message never comes.
            Do Until a = "Daten komplett uebertragen" OrElse antworten.Count > 100
                a = Senden("EXP_OK")
                antworten.Add(a)
            Loop
            Assert.Contains("EXP" & F & "NO" & F & "1" & F & "7", antworten)
            ' The program is expected to end on its own within ten seconds after the sync.
            Assert.True(p.Prozess.WaitForExit(10000))
        End Using
    End Sub
End Class
