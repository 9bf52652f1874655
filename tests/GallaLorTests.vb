Imports System.IO.Compression

''' <summary>
''' GallaLor runs as a user starts it, under the display; xdotool types the file name into Mono's
''' file dialog. The zip component holds no licence, so both jobs end at its refusal.
''' </summary>
Public Class GallaLorTests

    ''' <summary>
    ''' Starts GallaLor, chooses File in the dialog, waits for the refusal and runs Verifica; the
    ''' program must still be open.
    ''' </summary>
    Private Sub FinoAlRifiuto(Argomenti As String, Dialogo As String, File As String, Verifica As Action)
        Using GallaLor As Process = Avvia("GallaLor.exe", Argomenti)
            Try
                Dim Finestra As String = AttendiFinestra(Dialogo)
                Assert.NotEqual("", Finestra)
                Esegui("xdotool", "windowfocus --sync " & Finestra)
                Esegui("xdotool", "type --delay 20 """ & File & """")
                Esegui("xdotool", "key Return")
                Assert.NotEqual("", AttendiFinestra("Controllo:"))
                Verifica()
                Assert.False(GallaLor.HasExited)
            Finally
                GallaLor.Kill()
            End Try
        End Using
    End Sub

    Private Function NuoviDati() As String
        Dim Dati As String = NuovaCartella()
        IO.File.WriteAllText(Path.Combine(Dati, "DatiNet.mdb"), "dati")
        SaveSetting("Fatturazione", "Costanti", "Connessione", Dati)
        SaveSetting("Fatturazione", "Costanti", "RETE", "")
        SaveSetting("Fatturazione", "Costanti", "UltimoBKP", "mai")
        Return Dati
    End Function

    <Fact>
    Public Sub Backup_SenzaLicenzaNonScriveLArchivio()
        NuoviDati()
        Dim Archivio As String = Path.Combine(NuovaCartella(), "copia.zip")
        FinoAlRifiuto("F", "Save As", Archivio, Sub()
                                                    Assert.False(IO.File.Exists(Archivio))
                                                    Assert.Equal("mai", GetSetting("Fatturazione", "Costanti", "UltimoBKP"))
                                                End Sub)
    End Sub

    <Fact>
    Public Sub Ripristino_SenzaLicenzaLasciaIDati()
        Dim Dati As String = NuoviDati()
        Dim Archivio As String = Path.Combine(NuovaCartella(), "copia.zip")
        ZipFile.CreateFromDirectory(Dati, Archivio)
        FinoAlRifiuto("F RIPRISTINO", "Open", Archivio, Sub()
                                                          Assert.Equal({Path.Combine(Dati, "DatiNet.mdb")}, Directory.GetFiles(Dati))
                                                          Assert.Single(Directory.GetDirectories(Path.GetDirectoryName(Dati), Path.GetFileName(Dati) & "*"))
                                                      End Sub)
    End Sub
End Class
