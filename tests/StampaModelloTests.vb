Imports DllStampaModello
Imports UglyToad.PdfPig

''' <summary>
''' The printing as the example calls it, on a database made from the schema and the placeholder
''' templates. Pages go to TEMP.
''' </summary>
Public Class StampaModelloTests
    Private ReadOnly Modelli As String = Path.Combine(CartellaTest, "Modelli")

    Public Sub New()
        Environment.SetEnvironmentVariable("TEMP", NuovaCartella())
    End Sub

    ''' <summary>
    ''' A company, its model (ID 1) and months 1 to 3, plus a row for the first quarter.
    ''' </summary>
    Private Function DatabaseCompilato() As String
        Dim File As String = NuovoDatabase()
        Sqlite(File, "INSERT INTO AZIENDE VALUES ('A1', '01234567890', 'RSSMRA80A01H501U');" &
               "INSERT INTO MODELLO (ID, CODICEAZ, ULTIMOMESE, LIQUIDAZIONE_GRUPPO, FIRMA_TESTO, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (1, 'A1', '3', 1, 'Mario Rossi', 1, 1, 0, 123.45);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (2, 'A1', 2, 2, 0, 234.56);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (3, 'A1', 3, 3, 0, 345.67);" &
               "INSERT INTO MODELLO (ID, CODICEAZ, VP_MOD_N, VP1_MESE, VP1_TRIMESTRALE, VP2) VALUES (4, 'A1', 4, 0, 1, 456.78);")
        Return File
    End Function

    <Fact>
    Public Sub Stampa_UnaPaginaPerMeseConIDatiDellAzienda()
        Dim Destinazione As String = NuovaCartella()
        Dim Stampa As New clsStampaModello
        Stampa.ApriFormAttesa()
        Assert.True(Stampa.IniziaStampa(Modelli, "1", DatabaseCompilato(), "A1", 1, 3))
        Stampa.StampaDefinitivamente("Modello", Destinazione)
        Stampa.ChiudiFormAttesa()

        Using Documento As PdfDocument = PdfDocument.Open(Path.Combine(Destinazione, "Modello.pdf"))
            Assert.Equal(5, Documento.NumberOfPages)
            Dim Testi As List(Of String) = Documento.GetPages().Select(Function(Pagina) Pagina.Text.Replace(" ", "")).ToList()
            Assert.Contains("RSSMRA80A01H501U20170123456789003X", Testi(1))
            Assert.Contains("MarioRossi", Testi(1))
            Assert.Contains("0112345", Testi(2))
            Assert.Contains("0223456", Testi(3))
            Assert.Contains("0334567", Testi(4))
            Assert.All(Testi, Sub(Testo) Assert.Contains("senzalicenza", Testo))
        End Using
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
    Public Sub Importi_EValoriSiNo()
        Dim Importo As String = CStr(1234.56)
        Assert.Equal({"1234", "5", "6"}, {RestituisciIntero(Importo), RestituisciDecimale(Importo), RestituisciCentesimo(Importo)})
        Assert.Equal({"7", "0", "5"}, {RestituisciIntero(CStr(7.05)), RestituisciDecimale(CStr(7.05)), RestituisciCentesimo(CStr(7.05))})
        Assert.Equal({"", "", ""}, {RestituisciIntero(""), RestituisciDecimale(""), RestituisciCentesimo("")})
        Assert.Equal("        999", FormattaADestra("999", 11, 0, True))
        Assert.Equal(Space(11), FormattaADestra("", 11, 0, True))
        Assert.Equal({"X", "X", "X", "", "", ""}, {DaBooleanAX("True"), DaBooleanAX("-1"), DaBooleanAX("1"), DaBooleanAX("False"), DaBooleanAX("0"), DaBooleanAX("")})
    End Sub
End Class
