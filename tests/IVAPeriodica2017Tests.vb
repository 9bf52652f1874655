Imports System.Net
Imports System.Reflection
Imports System.ServiceModel
Imports IVAPeriodica2017

''' <summary>
''' A contract for the client channel; the call's answer is never used, because the test looks only
''' at the request that reaches the listener.
''' </summary>
<ServiceContract>
Public Interface IServizioProva
    <OperationContract>
    Function Saluta() As String
End Interface

Public Class IVAPeriodica2017Tests

    <Fact>
    Public Sub Avvio_ConverteIlDatabaseEMostraLeOpzioni()
        ' The program is started against a new database built from Dati2017.sql, and seeing the
        ' options window shows that Main got past the conversion; the process is then killed.
        Dim File As String = NuovoDatabase()
        SaveSetting("IVAPeriodica2017", "Costanti", "Connessione", File)
        Using Programma As Process = Avvia("IVAPeriodica2017.exe", "")
            Try
                Assert.NotEqual("", AttendiFinestra("Opzioni avanzate per Dike 6"))
            Finally
                Programma.Kill()
            End Try
        End Using
        Dim Schema As String = Sqlite(File, ".schema")
        For Each Tabella As String In {"PROGRESSIVOINVIO", "OPZIONI", "FILECREATI", "RICEVUTE"}
            Assert.Contains("CREATE TABLE " & Tabella & " (", Schema)
        Next
        Assert.Contains("ENTRATELMF TEXT (255)", Schema)
        Assert.Contains("PROGRESSIVOINVIO Long, INVIODAPROGRAMMA BIT)", Schema)
        Dim Versione As Version = GetType(frmDike6).Assembly.GetName().Version
        Dim Rilascio As String = Format(Versione.Major, "000") & "|" & Format(Versione.Minor, "000") & "|" & Format(Versione.Revision, "000")
        Assert.Equal(Rilascio, Sqlite(File, "SELECT * FROM _RELEASE;"))

        ' Main's connection belongs to the killed process, so the shared Base is opened again here
        ' to run Conversioni a second time in the test's own process.
        Base = New ADODB.Connection
        Base.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & File)
        ' The second pass on a converted file must return True and leave both the schema and the
        ' _RELEASE row exactly as they were.
        Assert.True(Conversioni())
        Base.Close()
        Assert.Equal(Schema, Sqlite(File, ".schema"))
        Assert.Equal(Rilascio, Sqlite(File, "SELECT * FROM _RELEASE;"))
    End Sub

    Private Sub Clic(Opzione As RadioButton)
        ' Runs the control's protected OnMouseClick through reflection as a left click at 5,5, so
        ' that handlers of the radio button's mouse click run just as they do for a user.
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Opzione, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    <Fact>
    Public Sub Dike6_CaricaIlComandoEConfermaLaScelta()
        ' A stored "SH_FR" must select OptRemota, and clicking optSC must turn the command into
        ' "SH_F"; the second half starts from a free command that selects neither option.
        SaveSetting("IVAPeriodica2017", "Costanti", "ComandoDike6", "SH_FR")
        Dim Finestra As New frmDike6
        Finestra.Show()
        Assert.True(Finestra.OptRemota.Checked)
        Assert.False(Finestra.optSC.Checked)
        Clic(Finestra.optSC)
        Assert.Equal("SH_F", Finestra.txtComando.Text)
        Finestra.cmdOk.PerformClick()
        ' Lets the window's queued messages run before the setting is read back.
        Application.DoEvents()
        Assert.Equal("SH_F", GetSetting("IVAPeriodica2017", "Costanti", "ComandoDike6"))

        SaveSetting("IVAPeriodica2017", "Costanti", "ComandoDike6", "dike6 /firma")
        Finestra = New frmDike6
        Finestra.Show()
        Assert.False(Finestra.OptRemota.Checked)
        Assert.False(Finestra.optSC.Checked)
        Assert.Equal("dike6 /firma", Finestra.txtComando.Text)
        Clic(Finestra.OptRemota)
        Assert.Equal("SH_FR", Finestra.txtComando.Text)
        Finestra.cmdOk.PerformClick()
        Application.DoEvents()
        Assert.Equal("SH_FR", GetSetting("IVAPeriodica2017", "Costanti", "ComandoDike6"))
    End Sub

    <Fact>
    Public Sub GestioneERRORE_SenzaMessaggioScriveNelLogERispondeN()
        ' A new folder makes the log start empty, so it holds only the two lines written here.
        PathAllegati = NuovaCartella()
        Assert.Equal("N", GestioneERRORE(91, "Variabile oggetto non impostata", "Prova1", True))
        Assert.Equal("N", GestioneERRORE(5, "Argomento non valido", "Prova2", True))
        Dim Righe As String() = IO.File.ReadAllLines(Path.Combine(PathAllegati, "IVAPeriodica2017.txt"))
        Assert.Equal(2, Righe.Length)
        Assert.StartsWith("Errore nr.91, Variabile oggetto non impostata Prova1  try:True ", Righe(0))
        Assert.StartsWith("Errore nr.5, Argomento non valido Prova2", Righe(1))
    End Sub

    <Fact>
    Public Sub BasicAuthentication_AggiungeLIntestazioneAllaChiamata()
        ' Binding port 0 asks the system for a free port, which is released again so that
        ' HttpListener can take it.
        Dim Libera As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Libera.Start()
        Dim Indirizzo As String = "http://127.0.0.1:" & CType(Libera.LocalEndpoint, IPEndPoint).Port & "/"
        Libera.Stop()
        Using Ascoltatore As New HttpListener
            Ascoltatore.Prefixes.Add(Indirizzo)
            Ascoltatore.Start()
            ' The wait for a request starts before the call, so that the listener is already
            ' waiting when the request arrives.
            Dim Richiesta = Ascoltatore.GetContextAsync()
            Dim Fabbrica As New ChannelFactory(Of IServizioProva)(New BasicHttpBinding, New EndpointAddress(Indirizzo))
            Fabbrica.Endpoint.Behaviors.Add(New BasicAuthenticationBehavior("user", "pw"))
            Dim Canale As IServizioProva = Fabbrica.CreateChannel()
            ' The call runs on another task because it blocks until the answer; its error is
            ' swallowed, since the 500 reply makes it fail.
            Dim Chiamata = Threading.Tasks.Task.Run(Sub()
                                                        Try
                                                            Canale.Saluta()
                                                        Catch ex As Exception
                                                        End Try
                                                    End Sub)
            Assert.True(Richiesta.Wait(20000))
            ' The header must be the Basic scheme: the Base64 of the user and the password joined
            ' by a colon.
            Assert.Equal("Basic dXNlcjpwdw==", Richiesta.Result.Request.Headers("Authorization"))
            ' Answering with 500 ends the client call, so that Chiamata can finish.
            Richiesta.Result.Response.StatusCode = 500
            Richiesta.Result.Response.Close()
            Chiamata.Wait(20000)
            Fabbrica.Abort()
        End Using
    End Sub
End Class
