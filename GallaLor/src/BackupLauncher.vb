''' <summary>
''' Backs up or restores one program's data folder as a zip archive built with Chilkat.Zip, picking
''' the program by the Programma string. AvviaBKP and AvviaRipristino both read the data location
''' from VB registry settings and ask the user for a zip path. Both share one zip object, whose
''' OnPercentDone events advance the progress bar of the frmStart passed in. A restore renames the
''' live folder aside, extracts into a fresh one, and calls RipristinaErrore to swap the original
''' back when the database file is missing. Set Programma first; cancelling a dialog or finishing a
''' run ends the application.
''' </summary>
Module BackupLauncher
    ''' <summary>
    ''' One archive object shared by backup, restore and the overlay archive in the restore path.
    ''' WithEvents routes its OnPercentDone events to zip_OnPercentDone, which only fire once
    ''' EnableEvents is set to True.
    ''' </summary>
    Private WithEvents zip As New Chilkat.Zip()

    ''' <summary>
    ''' Form whose Pbar shows progress. Each entry point assigns it before any zip call, because the
    ''' progress handler reads it on every event.
    ''' </summary>
    Dim FrmA As frmStart
    ''' <summary>
    ''' Program code read by both entry points, such as "F", "P", "PA", "TS", "TS2017", "TS2018",
    ''' "IVAP2017", "CDF2017" or "CU2018". It picks the registry application name for GetSetting and
    ''' SaveSetting. Any other value skips every Case, so the defaults are kept and no UltimoBKP
    ''' value is written.
    ''' </summary>
    Public Programma As String
    ''' <summary>
    ''' Zips the selected program's data folder, recursing into subfolders, into a user-chosen .zip
    ''' file. It then records the start time in the UltimoBKP setting and ends the application. If
    ''' unlocking, appending or writing fails, it shows LastErrorText and returns to the caller
    ''' instead.
    ''' </summary>
    Public Sub AvviaBKP(FormP As frmStart)
        Try
            FrmA = FormP
            FrmA.Pbar.Maximum = 100
            Dim SaveFileDialog1 As New SaveFileDialog
            Dim Versione As String = "000000"
            Dim Connessione As String
            Dim RETE As String
            ' Raw timestamp for the default file name. Short date and short time are joined with
            ' no separator, e.g. "12/03/2018" & "14:05", and the separators are stripped further
            ' down.
            Dim NomeCopia As String = FormatDateTime(Now, DateFormat.ShortDate) & FormatDateTime(Now, DateFormat.ShortTime)
            ' Fallback source folder, used only when Programma matches no Case below. Any matching
            ' Case overwrites it with the registry value, which is "" if the setting is absent.
            Connessione = Application.StartupPath
            Dim PATHDESTINAZIONE As String
            Dim DataBackup As String = Now.ToString
            RETE = ""
            ' Each program keeps its settings under its own registry application name and the
            ' section "Costanti". The stored Connessione is a database file path, so each Case
            ' reduces it to the containing folder that will be zipped.
            Select Case Programma
                Case "F"
                    Versione = GetSetting("Fatturazione", "Costanti", "Versione", "")
                    Connessione = GetSetting("Fatturazione", "Costanti", "Connessione", "")
                    RETE = GetSetting("Fatturazione", "Costanti", "RETE", "")
                Case "P"
                    Versione = GetSetting("Parcellazione", "Costanti", "Versione", "")
                    Connessione = GetSetting("Parcellazione", "Costanti", "Connessione", "")
                    RETE = GetSetting("Parcellazione", "Costanti", "RETE", "")
                Case "PA"
                    Versione = GetSetting("FatturaPA", "Costanti", "Versione", "")
                    Connessione = GetSetting("FatturaPA", "Costanti", "Connessione", "")
                    ' Removing the "\Dati.mdb" file name leaves the folder path, e.g.
                    ' "C:\Prog\Dati.mdb" becomes "C:\Prog". If the stored path names a different
                    ' file, Replace leaves it unchanged.
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                    RETE = ""
                Case "TS"
                    Versione = GetSetting("TesseraSanitariaMA", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                    RETE = ""
                Case "TS2017"
                    Versione = GetSetting("TesseraSanitariaMA2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA2017", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                    RETE = ""

                Case "TS2018"
                    Versione = GetSetting("TesseraSanitariaMA2018", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA2018", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                    RETE = ""

                Case "IVAP2017"
                    Versione = GetSetting("IVAPeriodica2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("IVAPeriodica2017", "Costanti", "Connessione", "")
                    ' These two programs store "\Dati2017.mdb" instead, so that is the suffix
                    ' removed.
                    Connessione = Replace(Connessione, "\Dati2017.mdb", "")
                    RETE = ""
                Case "CDF2017"
                    Versione = GetSetting("TrasmissioneDatiFatture2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("TrasmissioneDatiFatture2017", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati2017.mdb", "")
                    RETE = ""
                Case "CU2018"
                    Versione = GetSetting("CU2018", "Costanti", "Versione", "")
                    Connessione = GetSetting("CU2018", "Costanti", "Connessione", "")
                    ' CU2018 takes the parent folder of whatever file is stored, so the file name
                    ' is not fixed as it is for the Replace cases.
                    Connessione = IO.Path.GetDirectoryName(Connessione)
                    RETE = ""
            End Select
            ' Only the "F" and "P" cases read RETE; every other case sets it to "". A non-empty
            ' value replaces the folder to archive entirely.
            If Len(RETE) > 0 Then
                Connessione = RETE
            End If

            ' Strips separators so the name is safe for a file, e.g. "12/03/201814:05" becomes
            ' "120320181405". Which characters appear depends on the machine's short date and time
            ' formats.
            NomeCopia = Replace(NomeCopia, " ", "")
            NomeCopia = Replace(NomeCopia, "/", "")
            NomeCopia = Replace(NomeCopia, "\", "")
            NomeCopia = Replace(NomeCopia, ".", "")
            NomeCopia = Replace(NomeCopia, ":", "")

            SaveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            SaveFileDialog1.Filter = "File zip | *.zip"
            ' Default name, e.g. "ZallaFen" & Versione & "120320181405" & ".zip". Versione is ""
            ' if the setting is missing, and "000000" only when Programma matches no case.
            SaveFileDialog1.FileName = "ZallaFen" & Versione & NomeCopia & ".zip"
            ' Cancelling the dialog runs End, which terminates the whole application rather than
            ' returning to the caller.
            If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                PATHDESTINAZIONE = SaveFileDialog1.FileName
            Else
                End
            End If
            Cursor.Current = Cursors.WaitCursor
            ' Must be on before AppendFiles and WriteZipAndClose, or no OnPercentDone events reach
            ' the progress bar.
            zip.EnableEvents = True
            Dim success As Boolean
            ' Unlocking must succeed before the other Chilkat calls. On failure the sub returns
            ' with the wait cursor still set and the application still running.
            success = zip.UnlockComponent("CHILKAT_UNLOCK_CODE")
            If (success <> True) Then
                MsgBox(zip.LastErrorText, vbInformation, "Controllo:")
                Exit Sub
            End If
            ' Starts an empty archive bound to the chosen path; the file on disk is produced by
            ' WriteZipAndClose further down.
            success = zip.NewZip(SaveFileDialog1.FileName)
            ' The second argument makes the append recurse, so the folder's subfolders are
            ' archived too. Only this call's result is checked before writing.
            success = zip.AppendFiles(Connessione, True)
            If (success <> True) Then
                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                Exit Sub
            End If

            ' Writes the archive to disk and closes it. Progress events fire during this step, so
            ' FrmA must still be valid here.
            success = zip.WriteZipAndClose()
            Cursor.Current = Cursors.Default
            If (success <> True) Then
                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
            Else
                MsgBox("Backup terminato con successo", vbInformation, "Controllo:")
                ' DataBackup was captured with Now.ToString when the sub started, so UltimoBKP
                ' records when the backup began, not when it finished. The key goes under the same
                ' application name used for reading the settings.
                If Len(DataBackup) > 0 Then
                    Select Case Programma
                        Case "F"
                            SaveSetting("Fatturazione", "Costanti", "UltimoBKP", DataBackup)
                        Case "P"
                            SaveSetting("Parcellazione", "Costanti", "UltimoBKP", DataBackup)
                        Case "PA"
                            SaveSetting("FatturaPA", "Costanti", "UltimoBKP", DataBackup)
                        Case "TS"
                            SaveSetting("TesseraSanitariaMA", "Costanti", "UltimoBKP", DataBackup)
                        Case "TS2017"
                            SaveSetting("TesseraSanitariaMA2017", "Costanti", "UltimoBKP", DataBackup)
                        Case "TS2018"
                            SaveSetting("TesseraSanitariaMA2018", "Costanti", "UltimoBKP", DataBackup)
                        Case "IVAP2017"
                            SaveSetting("IVAPeriodica2017", "Costanti", "UltimoBKP", DataBackup)
                        Case "CDF2017"
                            SaveSetting("TrasmissioneDatiFatture2017", "Costanti", "UltimoBKP", DataBackup)
                        Case "CU2018"
                            SaveSetting("CU2018", "Costanti", "UltimoBKP", DataBackup)
                    End Select
                End If


                End
            End If
        Catch ex As Exception
            ' Any unexpected exception, for example from GetSetting or the dialogs, is shown as a
            ' message and the sub returns without ending the application.
            MsgBox(ex.Message, vbInformation, "Controllo:")
        End Try


    End Sub

    ''' <summary>
    ''' Fires for the shared zip object during backup, restore and overlay extraction. It ignores
    ''' args and counts events instead of reading a percentage.
    ''' </summary>
    Private Sub zip_OnPercentDone(ByVal sender As Object, ByVal args As Chilkat.PercentDoneEventArgs) Handles zip.OnPercentDone
        Try
            ' Adds one step per event. Past Maximum (100) the assignment throws, so the catch
            ' below sets the bar back to 0 and counting starts again. The inner Try also swallows
            ' the failure if FrmA or Pbar is Nothing.
            FrmA.Pbar.Value = FrmA.Pbar.Value + 1
        Catch ex As Exception
            Try
                FrmA.Pbar.Value = 0
            Catch ex1 As Exception

            End Try

        End Try

    End Sub
    ''' <summary>
    ''' Replaces the selected program's data folder with the contents of a user-chosen zip. The
    ''' current folder is first renamed to a timestamped sibling so it can be put back by
    ''' RipristinaErrore. After extraction it checks for the program's database file and, if an
    ''' overlay archive exists, extracts it over the restored data.
    ''' </summary>
    Public Sub AvviaRipristino(FormP As frmStart)
        Try
            FrmA = FormP
            FrmA.Pbar.Maximum = 100
            Dim OpenFileDialog1 As New OpenFileDialog

            Dim NomeCopia As String = FormatDateTime(Now, DateFormat.ShortDate) & FormatDateTime(Now, DateFormat.ShortTime)
            Dim Connessione As String
            Dim Versione As String
            ' Fallback folder, used only when Programma matches no Case. Unlike AvviaBKP there is
            ' no RETE override, so restore always targets the Connessione folder.
            Connessione = Application.StartupPath
            Dim PATHRIPRISTINO As String
            Dim PATHDESTINAZIONE As String = ""
            ' Folder resolution mirrors AvviaBKP: the stored database path is cut down to its
            ' folder.
            Select Case Programma
                Case "F"
                    Versione = GetSetting("Fatturazione", "Costanti", "Versione", "")
                    Connessione = GetSetting("Fatturazione", "Costanti", "Connessione", "")
                Case "P"
                    Versione = GetSetting("Parcellazione", "Costanti", "Versione", "")
                    Connessione = GetSetting("Parcellazione", "Costanti", "Connessione", "")
                Case "PA"
                    Versione = GetSetting("FatturaPA", "Costanti", "Versione", "")
                    Connessione = GetSetting("FatturaPA", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                Case "TS"
                    Versione = GetSetting("TesseraSanitariaMA", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                Case "TS2017"
                    Versione = GetSetting("TesseraSanitariaMA2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA2017", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                Case "TS2018"
                    Versione = GetSetting("TesseraSanitariaMA2018", "Costanti", "Versione", "")
                    Connessione = GetSetting("TesseraSanitariaMA2018", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati.mdb", "")
                Case "IVAP2017"
                    Versione = GetSetting("IVAPeriodica2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("IVAPeriodica2017", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati2017.mdb", "")
                Case "CDF2017"
                    Versione = GetSetting("TrasmissioneDatiFatture2017", "Costanti", "Versione", "")
                    Connessione = GetSetting("TrasmissioneDatiFatture2017", "Costanti", "Connessione", "")
                    Connessione = Replace(Connessione, "\Dati2017.mdb", "")
                Case "CU2018"
                    Versione = GetSetting("CU2018", "Costanti", "Versione", "")
                    Connessione = GetSetting("CU2018", "Costanti", "Connessione", "")
                    Connessione = IO.Path.GetDirectoryName(Connessione)
            End Select


            NomeCopia = Replace(NomeCopia, " ", "")
            NomeCopia = Replace(NomeCopia, "/", "")
            NomeCopia = Replace(NomeCopia, "\", "")
            NomeCopia = Replace(NomeCopia, ".", "")
            NomeCopia = Replace(NomeCopia, ":", "")

            OpenFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            OpenFileDialog1.Filter = "File zip | *.zip"
            OpenFileDialog1.FileName = ""
            ' As in the backup, cancelling ends the whole application.
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                PATHRIPRISTINO = OpenFileDialog1.FileName
            Else
                End
            End If
            Cursor.Current = Cursors.WaitCursor
            zip.EnableEvents = True
            Dim success As Boolean
            success = zip.UnlockComponent("CHILKAT_UNLOCK_CODE")
            If (success <> True) Then
                MsgBox(zip.LastErrorText, vbInformation, "Controllo:")
                Exit Sub
            End If
            ' Only the archive is opened here. Nothing on disk changes until the folder is moved
            ' below, so failures up to this point leave the data untouched.
            success = zip.OpenZip(OpenFileDialog1.FileName)


            If (success <> True) Then
                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                Exit Sub
            End If

            ' Sibling folder name for the live data, e.g. "C:\Prog" & "120320181405" becomes
            ' "C:\Prog120320181405". There is no separator, so it sits next to the original, not
            ' inside it.
            PATHDESTINAZIONE = Connessione & NomeCopia
            Try
                ' Directory.Move throws if the target already exists, for example after a second
                ' restore within the same minute. That shows the message and ends the application
                ' before anything has been extracted.
                IO.Directory.Move(Connessione, PATHDESTINAZIONE)
            Catch ex As Exception
                MsgBox(ex.Message)
                End
            End Try
            Try
                ' Recreates the original path as an empty folder, so extraction does not mix old
                ' and restored files.
                IO.Directory.CreateDirectory(Connessione)
            Catch ex As Exception
                MsgBox(ex.Message)
                End
            End Try

            ' Unzip returns -1 on failure. On that path the error is shown and the partly
            ' extracted folder is rolled back, as for an archive without the database file.
            If (zip.Unzip(Connessione) <> -1) Then
                Select Case Programma
                    Case "F"
                        ' The database file name is fixed per program. For "F" it must be
                        ' DatiNet.mdb at the folder root after extraction, otherwise the restore
                        ' is undone.
                        If Not IO.File.Exists(Connessione & "\DatiNet.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\DatiNet.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        ' An optional overlay archive in the Redis folder under the startup path
                        ' is extracted over the restored data. This happens only after the
                        ' database check passes.
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            ' If the overlay fails here, the sub returns without rolling back: the
                            ' restored folder stays in place and the old data keeps its
                            ' timestamped name.
                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        ' Shown only when the database file exists and the overlay either
                        ' succeeded or was absent.
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")

                    Case "P"
                        ' "P" expects DatiParcNET.mdb; the rest of the case follows the same steps
                        ' as "F".
                        If Not IO.File.Exists(Connessione & "\DatiParcNET.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\DatiParcNET.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                    Case "PA"
                        ' "PA", "TS", "TS2017" and "TS2018" all expect Dati.mdb, the same file
                        ' name stripped from their registry path above.
                        If Not IO.File.Exists(Connessione & "\Dati.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                    Case "TS"
                        If Not IO.File.Exists(Connessione & "\Dati.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                    Case "TS2017"
                        If Not IO.File.Exists(Connessione & "\Dati.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                    Case "TS2018"
                        If Not IO.File.Exists(Connessione & "\Dati.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                    Case "IVAP2017"
                        ' "IVAP2017" and "CDF2017" expect Dati2017.mdb, matching the suffix
                        ' stripped when the folder was resolved.
                        If Not IO.File.Exists(Connessione & "\Dati2017.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati2017.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")

                    Case "CDF2017"
                        If Not IO.File.Exists(Connessione & "\Dati2017.mdb") Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\Dati2017.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If
                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")

                    Case "CU2018"
                        Dim allowed As Boolean = False
                        ' CU2018 accepts either an .mdb or an .mdf database. The .mdf name is
                        ' tried only when the .mdb is absent, and the restore is undone only when
                        ' both are missing.
                        allowed = IO.File.Exists(Connessione & "\DatiCU2018.mdb")
                        If Not allowed Then
                            allowed = IO.File.Exists(Connessione & "\DatiCU2018.mdf")
                        End If
                        If Not allowed Then
                            MsgBox("Ripristino non effettuato, impossibile trovare il file " & Connessione & "\DatiCU2018.mdf o DatiCU2018.mdb", vbCritical, "Controllo:")
                            RipristinaErrore(Connessione, PATHDESTINAZIONE)
                            Exit Select
                        End If

                        If IO.File.Exists(Application.StartupPath & "\Redis\tmp.zip") Then
                            success = zip.OpenZip(Application.StartupPath & "\Redis\tmp.zip")
                            If (success <> True) Then
                                MsgBox(zip.LastErrorText, vbCritical, "Controllo:")
                                Exit Sub
                            End If

                            If (zip.Unzip(Connessione) = -1) Then
                                MsgBox(zip.LastErrorText)
                                MsgBox("Ripristino temporaneo non effettuato, reinstallare l'aggiornamento", vbCritical, "Controllo:")
                                Exit Sub
                            End If

                        End If
                        MsgBox("Ripristino terminato correttamente.", vbInformation, "Controllo:")
                End Select
            Else
                MsgBox(zip.LastErrorText)
                RipristinaErrore(Connessione, PATHDESTINAZIONE)
            End If
            ' Reached after success and after a rollback alike; the End that follows terminates
            ' the application in both cases.
            Cursor.Current = Cursors.Default
            End
        Catch ex As Exception
            ' An exception not caught by the inner handlers, such as from GetSetting or
            ' OpenFileDialog, is shown and the sub returns. This can happen after the folder swap
            ' has already started.
            MsgBox(ex.Message, vbInformation, "Controllo:")
        End Try


    End Sub
    ''' <summary>
    ''' Undoes a failed restore. CartellaDtb is the live data path holding the bad extraction, and
    ''' PathRipristino is the timestamped copy made before extracting. The bad folder is moved aside
    ''' with an "err" suffix, then the copy is renamed back to CartellaDtb. Any failing step shows
    ''' its message with a step number in parentheses and ends the application.
    ''' </summary>
    Private Sub RipristinaErrore(ByVal CartellaDtb As String, ByVal PathRipristino As String)

        ' Same timestamp stripping as the callers, e.g. "12/03/2018" & "14:05" becomes
        ' "120320181405".
        Dim DataBackup As String = FormatDateTime(Now, DateFormat.ShortDate) & FormatDateTime(Now, DateFormat.ShortTime)
        DataBackup = Replace(DataBackup, " ", "")
        DataBackup = Replace(DataBackup, "/", "")
        DataBackup = Replace(DataBackup, "\", "")
        DataBackup = Replace(DataBackup, ".", "")
        DataBackup = Replace(DataBackup, ":", "")
        ' Name for the discarded extraction, e.g. "C:\Prog120320181405err". The "err" suffix keeps
        ' it apart from the pre-restore copy made in the same minute.
        Dim PATHDESTINAZIONE As String = CartellaDtb & DataBackup & "err"
        Dim c As Integer
        Try


            ' Recomputing the name gives a new value only once the short-time string changes,
            ' which happens at the next minute. Until then every pass builds the same path.
            Do While IO.Directory.Exists(PATHDESTINAZIONE)
                DataBackup = FormatDateTime(Now, DateFormat.ShortDate) & FormatDateTime(Now, DateFormat.ShortTime)
                DataBackup = Replace(DataBackup, " ", "")
                DataBackup = Replace(DataBackup, "/", "")
                DataBackup = Replace(DataBackup, "\", "")
                DataBackup = Replace(DataBackup, ".", "")
                DataBackup = Replace(DataBackup, ":", "")
                PATHDESTINAZIONE = CartellaDtb & DataBackup & "err"
                c = c + 1
                ' Caps the wait at 101 checks. If the folder still exists afterwards, the Move
                ' below throws and reports step "(1)".
                If c > 100 Then
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            MsgBox(ex.Message & "(0)")
            End
        End Try

        Try

            ' Moving the failed folder away first frees CartellaDtb, because Directory.Move cannot
            ' rename onto an existing directory.
            IO.Directory.Move(CartellaDtb, PATHDESTINAZIONE)

        Catch ex As Exception
            MsgBox(ex.Message & "(1)")
            End
        End Try
        Try
            ' Puts the pre-restore data back under the original path; after this the data is as it
            ' was before AvviaRipristino ran.
            IO.Directory.Move(PathRipristino, CartellaDtb)
        Catch ex As Exception
            MsgBox(ex.Message & "(2)")
            End
        End Try


    End Sub
End Module
