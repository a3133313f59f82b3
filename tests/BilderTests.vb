Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

''' <summary>
''' Pictures in both directions: bitmaps in Smartphone.ns/bilder are expected to reach the phone as
''' JPEG, and JPEG pictures from the phone are expected to land in the import folder.
''' </summary>
Public Class BilderTests
    Private Shared ReadOnly F As String = Programm.F
    Private Shared ReadOnly S As String = Programm.S

    Private Shared Sub BmpAnlegen(ByVal p As Programm, ParamArray namen() As String)
        For Each strName As String In namen
            Using b As New Bitmap(4, 4)
                b.Save(Path.Combine(p.Ordner, "Smartphone.ns", "bilder", strName & ".bmp"), ImageFormat.Bmp)
            End Using
        Next
    End Sub

    Private Shared Function JpegBase64() As String
        Using b As New Bitmap(4, 4), m As New MemoryStream
            b.Save(m, ImageFormat.Jpeg)
            Return Convert.ToBase64String(m.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' Reads the decoded image's RawFormat GUID, so a test can tell JPEG from BMP whatever the file
    ''' extension says.
    ''' </summary>
    Private Shared Function Format(ByVal daten As Byte()) As Guid
        Using m As New MemoryStream(daten), b As Image = Image.FromStream(m)
            Return b.RawFormat.Guid
        End Using
    End Function

    ' The pictures that reached the phone, as "SchNr_Nr", and how many came in each answer.
    Private Shared Function Bilder(ByVal antworten As List(Of String), ByRef maxJeAntwort As Integer) As List(Of String)
        Dim liste As New List(Of String)
        For Each a As String In antworten
            ' An SB answer record splits on F into EXP, SB, SchNr, Nr and the Base64 picture,
            ' which is why indexes 2 to 4 are read.
            Dim saetze = a.Split(CChar(S)).Where(Function(z) z.StartsWith("EXP" & F & "SB" & F)).ToList
            ' maxJeAntwort keeps the largest number of picture records found in one answer;
            ' callers start it at 0.
            maxJeAntwort = Math.Max(maxJeAntwort, saetze.Count)
            For Each z As String In saetze
                Dim teile() As String = z.Split(CChar(F))
                ' Every picture sent back must be a JPEG, although the desktop file is a BMP.
                Assert.Equal(ImageFormat.Jpeg.Guid, Format(Convert.FromBase64String(teile(4))))
                liste.Add(teile(2) & "_" & teile(3))
            Next
        Next
        Return liste
    End Function

    <Fact>
    Sub BilderGehenInBeideRichtungen()
        Using p As New Programm()
            BmpAnlegen(p, "5_1", "5_2")
            p.Anmelden()
            ' The phone sends picture 5_1 as an SB row, while 5_2 exists only on the desktop.
            p.TabellenSenden(New Dictionary(Of String, String) From {{"SB", "SB" & F & "5" & F & "1" & F & JpegBase64() & F & S}})
            Assert.Equal("DEL2" & F & "start", p.Senden("schulfix_start"))
            Dim n As Integer
            Assert.Equal({"5_2"}, Bilder(p.Empfangen(), n))
            Dim strBilder As String = Path.Combine(p.Ordner, "Smartphone.ns", "bilder")
            ' The phone's picture is expected under import with its SchNr_Nr name, stored as JPEG.
            Assert.Equal(ImageFormat.Jpeg.Guid, Format(File.ReadAllBytes(Path.Combine(strBilder, "import", "5_1.jpg"))))
            Assert.False(File.Exists(Path.Combine(strBilder, "5_1.bmp")))
        End Using
    End Sub

    ' sfo_EXP 3: records and pictures packed several to an answer, SB deleted as DEL3, the phone's
    ' SB3 pictures not sent back; a picture whose name leaves the import folder is not saved.
    <Fact>
    Sub PackenSB3UndOrdnerpruefung()
        Using p As New Programm()
            BmpAnlegen(p, "6_1", "6_2", "6_3", "6_4")
            p.Anmelden("3")
            p.TabellenSenden(New Dictionary(Of String, String) From {
                {"NO", "NO" & F & "6" & F & "1" & S},
                {"SB", "SB" & F & "../x" & F & "1" & F & JpegBase64() & F & S},
                {"SB3", "SB3" & F & "6" & F & "3" & F & JpegBase64() & F & S}})
            p.Senden("schulfix_start")
            Dim antworten As List(Of String) = p.Empfangen()
            Assert.Contains(antworten, Function(a) a.StartsWith("DEL3" & F & "SB" & F))
            ' The answer that carries P_DB also holds the NO row after a record separator, so
            ' records are packed several to one answer.
            Assert.Contains(antworten, Function(a) a.StartsWith("EXP" & F & "P_DB") AndAlso a.Contains(S & "EXP" & F & "NO" & F & "6" & F & "1"))
            Dim n As Integer
            ' The order of the pictures across answers is not fixed, so the list is sorted before
            ' it is compared.
            Assert.Equal({"6_1", "6_2", "6_4"}, Bilder(antworten, n).OrderBy(Function(b) b))
            ' n above 1 means at least one answer carried two or more pictures.
            Assert.True(n > 1)
            Assert.Empty(Directory.GetFiles(p.Ordner, "x_1.jpg", SearchOption.AllDirectories))
        End Using
    End Sub
End Class
