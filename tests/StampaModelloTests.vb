Imports DllStampaModello
Imports UglyToad.PdfPig

''' <summary>
''' The printing as the example calls it, on a database made from the schema and the placeholder
''' templates. Pages go to TEMP.
''' </summary>
Public Class StampaModelloTests
    ''' <summary>
    ''' Template folder, with files named by number; a test that copies only 1.pdf and 2.pdf expects
    ''' IniziaStampa to return False, so every template it needs must be present.
    ''' </summary>
    Private ReadOnly Modelli As String = Path.Combine(CartellaTest, "Modelli")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes its pages into its own fresh
    ''' TEMP folder and cannot collide with another test.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("TEMP", NuovaCartella())
    End Sub

    ''' <summary>
    ''' A company, its model (ID 1) and months 1 to 3, plus a row for the first quarter that has no
    ''' month.
    ''' </summary>
    Private Function DatabaseCompilato() As String
        ' Rows 1 to 3 carry VP1_MESE 1, 2 and 3 with their VP2 amounts; row 4 has only
        ' VP1_TRIMESTRALE 1, so it belongs to the quarter and to no month.
        Dim File As String = NuovoDatabase()
        Sqlite(File, "INSERT INTO AZIENDE VALUES ('A1', '01234567890', 'RSSMRA80A01H501U');" &
               "INSERT INTO MODELLO (ID, CODICEAZ, ULTIMOMESE, LIQUIDAZIONE_GRUPPO, FIRMA_TESTO, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (1, 'A1', '3', 1, 'Mario Rossi', 1, 1, 0, 123.45);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (2, 'A1', 2, 2, 0, 234.56);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (3, 'A1', 3, 3, 0, 345.67);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_TRIMESTRALE, VP2) VALUES (4, 'A1', 4, 1, 456.78);")
        Return File
    End Function

    ''' <summary>
    ''' Prints months MeseI to MeseF of model 1 as the example does and returns the text of each
    ''' page, without spaces.
    ''' </summary>
    Private Function Stampa(File As String, MeseI As Int16, MeseF As Int16) As List(Of String)
        ' A fresh folder keeps the name Modello.pdf free, so the file opened below is the one just
        ' printed.
        Dim Destinazione As String = NuovaCartella()
        Dim Modello As New clsStampaModello
        ' The wait form is opened before IniziaStampa and closed after StampaDefinitivamente, in
        ' the same order the example uses.
        Modello.ApriFormAttesa()
        Assert.True(Modello.IniziaStampa(Modelli, "1", File, "A1", MeseI, MeseF))
        Modello.StampaDefinitivamente("Modello", Destinazione)
        Modello.ChiudiFormAttesa()
        Using Documento As PdfDocument = PdfDocument.Open(Path.Combine(Destinazione, "Modello.pdf"))
            ' Spaces are stripped because extracted text can split digit runs, and the asserts
            ' compare unbroken runs such as "0112345".
            Return Documento.GetPages().Select(Function(Pagina) Pagina.Text.Replace(" ", "")).ToList()
        End Using
    End Function

    <Fact>
    Public Sub Stampa_UnaPaginaPerMeseConIDatiDellAzienda()
        Dim Testi As List(Of String) = Stampa(DatabaseCompilato(), 1, 3)
        ' Three months give five pages: Testi(1) carries the company data, and Testi(2) to
        ' Testi(4) carry months 1 to 3. For month 1, amount 123.45 appears as "12345" after "01",
        ' giving "0112345".
        Assert.Equal(5, Testi.Count)
        Assert.Contains("RSSMRA80A01H501U20170123456789003X", Testi(1))
        Assert.Contains("MarioRossi", Testi(1))
        Assert.Contains("0112345", Testi(2))
        Assert.Contains("0223456", Testi(3))
        Assert.Contains("0334567", Testi(4))
        Assert.All(Testi, Sub(Testo) Assert.Contains("senzalicenza", Testo))
    End Sub

    <Fact>
    Public Sub IniziaStampa_ModelloMancanteDaFalse()
        Dim Incompleti As String = NuovaCartella()
        IO.File.Copy(Path.Combine(Modelli, "1.pdf"), Path.Combine(Incompleti, "1.pdf"))
        IO.File.Copy(Path.Combine(Modelli, "2.pdf"), Path.Combine(Incompleti, "2.pdf"))
        Assert.False(New clsStampaModello().IniziaStampa(Incompleti, "1", DatabaseCompilato(), "A1", 1, 3))
    End Sub

    <Fact>
    Public Sub StampaDefinitivamente_NomeGiaUsatoDiventaCopia()
        Dim Destinazione As String = NuovaCartella()
        ' The occupied name must survive. Printing months 1 to 1 goes to "Modello- Copia(1).pdf",
        ' whose third page shows 456.78 from the quarter row.
        IO.File.WriteAllText(Path.Combine(Destinazione, "Modello.pdf"), "occupato")
        Dim Stampa As New clsStampaModello
        Assert.True(Stampa.IniziaStampa(Modelli, "1", DatabaseCompilato(), "A1", 1, 1))
        Stampa.StampaDefinitivamente("Modello", Destinazione)

        Assert.Equal("occupato", IO.File.ReadAllText(Path.Combine(Destinazione, "Modello.pdf")))
        Using Documento As PdfDocument = PdfDocument.Open(Path.Combine(Destinazione, "Modello- Copia(1).pdf"))
            Assert.Equal(3, Documento.NumberOfPages)
            Assert.Contains("45678", Documento.GetPage(3).Text.Replace(" ", ""))
        End Using
    End Sub

    <Fact>
    Public Sub Stampa_MeseSenzaRigaHaLaSuaPaginaVuota()
        Dim File As String = DatabaseCompilato()
        ' With month 2's row gone, the page count stays at five, and month 2's page must not show
        ' month 1's amount.
        Sqlite(File, "DELETE FROM MODELLO WHERE ID = 2;")
        Dim Testi As List(Of String) = Stampa(File, 1, 3)
        Assert.Equal(5, Testi.Count)
        Assert.DoesNotContain("12345", Testi(3))
    End Sub

    ''' <summary>
    ''' With TEMP missing no page can be saved: each failure is reported, answered Yes, and the
    ''' printing ends.
    ''' </summary>
    <Fact>
    Public Sub IniziaStampa_PaginaNonSalvataNonBlocca()
        ' TEMP points to a folder that does not exist, so saving any page fails.
        Environment.SetEnvironmentVariable("TEMP", Path.Combine(NuovaCartella(), "mancante"))
        Dim File As String = DatabaseCompilato()
        ' Printing runs on a background thread because the error dialog blocks it; being a
        ' background thread, it cannot keep the test process alive.
        Dim Lavoro As New Threading.Thread(Sub() Call New clsStampaModello().IniziaStampa(Modelli, "1", File, "A1", 1, 1)) With {.IsBackground = True}
        Lavoro.Start()
        ' There are at most six rounds. A round stops the loop if the thread has already ended or
        ' no "Gestione errore" window appears; otherwise it answers the window with Return and
        ' waits one second.
        For Tentativo As Integer = 1 To 6
            If Lavoro.Join(0) Then Exit For
            Dim Finestra As String = AttendiFinestra("Gestione errore")
            If Finestra = "" Then Exit For
            Esegui("xdotool", "windowfocus --sync " & Finestra & " key Return")
            Threading.Thread.Sleep(1000)
        Next
        ' The printing must end within five seconds after the dialogs are answered.
        Assert.True(Lavoro.Join(5000))
    End Sub

    <Fact>
    Public Sub Importi_EValoriSiNo()
        ' CStr follows the current culture's decimal separator. 1234.56 splits into "1234", "5"
        ' and "6", 7.05 splits into "7", "0" and "5", and an empty string gives three empty parts.
        Dim Importo As String = CStr(1234.56)
        Assert.Equal({"1234", "5", "6"}, {RestituisciIntero(Importo), RestituisciDecimale(Importo), RestituisciCentesimo(Importo)})
        Assert.Equal({"7", "0", "5"}, {RestituisciIntero(CStr(7.05)), RestituisciDecimale(CStr(7.05)), RestituisciCentesimo(CStr(7.05))})
        Assert.Equal({"", "", ""}, {RestituisciIntero(""), RestituisciDecimale(""), RestituisciCentesimo("")})
        ' Right alignment pads on the left to width 11, so an empty value becomes eleven spaces.
        Assert.Equal("        999", FormattaADestra("999", 11, 0, True))
        Assert.Equal(Space(11), FormattaADestra("", 11, 0, True))
        ' "True", "-1" and "1" map to "X"; "False", "0" and the empty string map to "".
        Assert.Equal({"X", "X", "X", "", "", ""}, {DaBooleanAX("True"), DaBooleanAX("-1"), DaBooleanAX("1"), DaBooleanAX("False"), DaBooleanAX("0"), DaBooleanAX("")})
    End Sub
End Class
