<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Folders, databases and windows for the tests: a database is made from Dati2017.sql with
''' sqlite3, as the README makes one.
''' </summary>
Module Aiuti
    Public ReadOnly CartellaTest As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function NuovaCartella() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "iva" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Public Function Esegui(Programma As String, Argomenti As String, Optional Ingresso As String = "") As String
        Dim Info As New ProcessStartInfo(Programma, Argomenti) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using Processo As Process = Process.Start(Info)
            Processo.StandardInput.Write(Ingresso)
            Processo.StandardInput.Close()
            Dim Uscita As String = Processo.StandardOutput.ReadToEnd()
            Processo.WaitForExit()
            Return Uscita.Trim()
        End Using
    End Function

    Public Function Sqlite(File As String, Sql As String) As String
        Return Esegui("sqlite3", """" & File & """", Sql)
    End Function

    Public Function NuovoDatabase() As String
        Dim File As String = Path.Combine(NuovaCartella(), "Dati2017.mdb")
        Sqlite(File, IO.File.ReadAllText(Path.Combine(CartellaTest, "Dati2017.sql")))
        Return File
    End Function

    ''' <summary>
    ''' Starts one of the programs under Mono, as the README does.
    ''' </summary>
    Public Function Avvia(Programma As String, Argomenti As String) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(CartellaTest, Programma) & """ " & Argomenti) With {.UseShellExecute = False}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Waits up to 30 seconds for a window whose title is exactly Titolo.
    ''' </summary>
    Public Function AttendiFinestra(Titolo As String) As String
        For Tentativo As Integer = 1 To 60
            Dim Trovata As String = Esegui("xdotool", "search --onlyvisible --name ""^" & Titolo & "$""")
            If Trovata <> "" Then Return Trovata.Split(ControlChars.Lf)(0)
            Threading.Thread.Sleep(500)
        Next
        Return ""
    End Function
End Module
