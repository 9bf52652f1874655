''' <summary>
''' Fills three PDF template pages with company, declarant and monthly figures, then merges them
''' into one PDF file. IniziaStampa runs first: it checks that 1.pdf, 2.pdf and 3.pdf exist in the
''' given folder, opens the database through ApriDataBase and reads rows with parameterised ADODB
''' queries. It then calls CreaFoglio1, CreaFoglio2 and CreaFoglio3 (once per month) to draw text
''' onto copies of the templates. SalvaFile writes each filled page to a temporary file and lists it
''' in FrmL's list view, in creation order. StampaDefinitivamente then merges the listed files in
''' that order into the final document, while frmProg (shown by ApriFormAttesa) is refreshed as
''' pages are saved.
''' </summary>
Public Class clsStampaModello
    ''' <summary>
    ''' Holds the merged document; IniziaStampa clears it and StampaDefinitivamente builds it again
    ''' from the listed page files.
    ''' </summary>
    Dim PDFPrincipale As New PDFCreatorPilotLib.PDFDocument4
    ''' <summary>
    ''' Folder where SalvaFile writes each filled page before the merge.
    ''' </summary>
    Dim StrTmp As String = Environment.GetEnvironmentVariable("TEMP")
    ''' <summary>
    ''' Template folder; IniziaStampa sets it, so it must be set before any CreaFoglio method opens
    ''' its template.
    ''' </summary>
    Dim PathModelli As String = ""
    ''' <summary>
    ''' Its list view lstvLista is the ordered list of saved page files: each item's text is a full
    ''' path and its subitem is a three-digit index.
    ''' </summary>
    Dim FrmL As frmLista = New frmLista
    ''' <summary>
    ''' Progress form that SalvaFile and the merge loop refresh after each page; it is created only
    ''' here, once per instance.
    ''' </summary>
    Dim frmProg As frmImportZIP = New frmImportZIP

    ''' <summary>
    ''' Returns True only when all three templates exist; it stops at the first missing one. If
    ''' 1.pdf is missing, the empty branch falls through with False; a missing 2.pdf or 3.pdf jumps
    ''' to the label with False.
    ''' </summary>
    Private Function ControllaEsistenzaModelli(Pathm As String) As Boolean
        Dim Risposta As Boolean = IO.File.Exists(Pathm & "\1.pdf")
        If Risposta = False Then
        Else
            Risposta = IO.File.Exists(Pathm & "\2.pdf")
            If Risposta = False Then GoTo ErroreFile
            Risposta = IO.File.Exists(Pathm & "\3.pdf")
            If Risposta = False Then GoTo ErroreFile
        End If
ErroreFile:
        ControllaEsistenzaModelli = Risposta
    End Function
    ''' <summary>
    ''' Shows the progress form without blocking, so the caller can go on to IniziaStampa and
    ''' StampaDefinitivamente while it is visible.
    ''' </summary>
    Public Sub ApriFormAttesa()
        frmProg.Show()
    End Sub

    ''' <summary>
    ''' Disposes the form as well as closing it, and no other code creates it again, so the same
    ''' instance cannot show it a second time.
    ''' </summary>
    Public Sub ChiudiFormAttesa()
        frmProg.Close()
        frmProg.Dispose()
    End Sub

    ''' <summary>
    ''' Binds each value in Valori, in order, to the next "?" in Sql and opens the result on the
    ''' shared Base connection as a read-only keyset. Integers become adInteger parameters; anything
    ''' else becomes text.
    ''' </summary>
    Private Sub ApriRecordset(Rs As ADODB.Recordset, Sql As String, ParamArray Valori() As Object)
        Dim Cmd As New ADODB.Command
        Cmd.ActiveConnection = Base
        Cmd.CommandText = Sql
        For Each Valore As Object In Valori
            If TypeOf Valore Is Integer Then
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, Valore))
            Else
                ' Appending "" turns Nothing into an empty string. Math.Max keeps the parameter
                ' size at least 1, so an empty value still gets a valid size: "" gets size 1,
                ' "ABC" gets size 3.
                Dim Testo As String = CStr(Valore) & ""
                Cmd.Parameters.Append(Cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(Testo)), Testo))
            End If
        Next
        ' The caller owns Rs and must close it. Every caller reads only the current row after
        ' checking EOF.
        Rs.Open(Cmd, , ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
    End Sub

    ''' <summary>
    ''' Returns False when a template is missing. MeseI and MeseF choose which rows produce a third
    ''' page. Because of On Error with Resume Next, a failing statement normally skips ahead instead
    ''' of stopping, unless GestioneERRORE answers "N".
    ''' </summary>
    Public Function IniziaStampa(Path As String, Idc As String, ConnessioneVista As String, CodiceAzienda As String, MeseI As Int16, MeseF As Int16) As Boolean
        On Error GoTo PROC_ERR
        IniziaStampa = True
        ' Slots are used from index 1. datoV uses 1, 4, 5, 7, 9 and 11 to 13; datoT uses 1 to 20;
        ' each character array holds at most 16 characters in slots 1 to 16.
        Dim datoV(14) As String
        Dim datoT(21) As String
        Dim CF_Contribuente As String, PIVA_Contribuente As String
        Dim CFAZSPEZZATO(16) As String, PIVASPEZZATA(16) As String, PIVACONTROLLANTE(16) As String, CFDICHIARANTE(16) As String
        Dim CFSOCDICHIARANTE(16) As String, CFINCARICATO(16) As String
        Dim Db As New ADODB.Recordset

        ' The merged document is only rebuilt in StampaDefinitivamente, so nothing from an earlier
        ' run carries over.
        PDFPrincipale = Nothing
        'Imposto PDFCREATOR inserendovi la stringa relativa al percorso della cartella nella quale sono presenti modelli
        PathModelli = Path
        'verifico esistenza db di riferimento e imposto database
        ApriDataBase(ConnessioneVista)
        'svuoto la listview
        FrmL.lstvLista.Items.Clear()
        ' Prova is only ever set True here. When it is True, all database reads are skipped and
        ' every slot prints its own index, which shows where each value lands on the page.
        If System.IO.File.Exists(Application.StartupPath & "\IVAPeriodica2017.sln") Then
            Prova = True
        End If
        'Controllo esistenza modelli
        IniziaStampa = ControllaEsistenzaModelli(PathModelli)
        ' With a missing template no page is made and the list stays empty, but Base is still
        ' closed at the end.
        If IniziaStampa = False Then
        Else

            'Svuoto tutti i vettori
            SvuotaCampi(datoV, 0, datoV.Length - 1)
            ' Each array is cleared over its whole length, so no value from an earlier call
            ' survives.
            SvuotaCampi(datoT, 0, datoT.Length - 1)
            SvuotaCampi(CFAZSPEZZATO, 0, CFAZSPEZZATO.Length - 1)
            SvuotaCampi(PIVASPEZZATA, 0, PIVASPEZZATA.Length - 1)
            SvuotaCampi(PIVACONTROLLANTE, 0, PIVACONTROLLANTE.Length - 1)
            SvuotaCampi(CFDICHIARANTE, 0, CFDICHIARANTE.Length - 1)
            SvuotaCampi(CFSOCDICHIARANTE, 0, CFSOCDICHIARANTE.Length - 1)
            SvuotaCampi(CFINCARICATO, 0, CFINCARICATO.Length - 1)

            PIVA_Contribuente = ""
            CF_Contribuente = ""
            'Dò inizio alla procedura di stampa
            If Prova = True Then
                'CREO I FOGLI PDF
                CF_Contribuente = "XXXXXXXXXXXXXXXX"
                PIVA_Contribuente = "XXXXXXXXXXXXXXXX"
                ' In the Prova branch one page of each kind is made from the index-filled arrays,
                ' and no month range is applied.
                CreaFoglio1()
                CreaFoglio2(datoV, CFAZSPEZZATO, PIVASPEZZATA, PIVACONTROLLANTE, CFDICHIARANTE, CFSOCDICHIARANTE, CFINCARICATO)
                CreaFoglio3(datoT, CFAZSPEZZATO)
            Else
                ' The company row supplies the VAT number and fiscal code. Each is split one
                ' character per slot from index 1; "12345678901" fills PIVASPEZZATA(1) to (11).
                Db = New ADODB.Recordset
                'Azienda
                ApriRecordset(Db, "SELECT * FROM AZIENDE WHERE CodiceAz=?", CodiceAzienda)

                If Db.EOF = False Then
                    If IsDBNull(Db.Fields("CONTRIBUENTE_PIVA").Value) = False Then
                        PIVA_Contribuente = Db.Fields("CONTRIBUENTE_PIVA").Value
                    End If
                    If IsDBNull(Db.Fields("CONTRIBUENTE_CF").Value) = False Then
                        CF_Contribuente = Db.Fields("CONTRIBUENTE_CF").Value
                    End If
                    If Len(PIVA_Contribuente) > 0 Then
                        ' A value longer than 16 characters runs past the array. Under Resume
                        ' Next, each out-of-range assignment fails and the loop continues.
                        For t = 1 To Len(PIVA_Contribuente)
                            PIVASPEZZATA(t) = Mid(PIVA_Contribuente, t, 1)
                        Next t
                    End If
                    If Len(CF_Contribuente) > 0 Then
                        For t = 1 To Len(CF_Contribuente)
                            CFAZSPEZZATO(t) = Mid(CF_Contribuente, t, 1)
                        Next t
                    End If
                End If
                ' The recordset is closed and a new one is made for the next query, because
                ' ApriRecordset opens whatever object it is given.
                Db.Close()
                Db = Nothing
                Db = New ADODB.Recordset
                ' CInt(Idc) sends the ID as an integer parameter. Text that is not a number raises
                ' a conversion error that goes to PROC_ERR.
                ApriRecordset(Db, "SELECT * FROM MODELLO WHERE ID=? AND CODICEAZ=?", CInt(Idc), CodiceAzienda)
                If Db.EOF = False Then
                    ' Stored as the text "2017"; CreaFoglio2 prints it one digit per box.
                    datoV(1) = 2017
                    '(1)	Partita IVA:
                    If IsDBNull(Db.Fields("CONTRIBUENTE_CONTR_PIVA").Value) = False Then
                        If Len(Db.Fields("CONTRIBUENTE_CONTR_PIVA").Value) > 0 Then
                            For t = 1 To Len(Db.Fields("CONTRIBUENTE_CONTR_PIVA").Value)
                                PIVACONTROLLANTE(t) = Mid(Db.Fields("CONTRIBUENTE_CONTR_PIVA").Value, t, 1)
                            Next t
                        End If
                    End If
                    '(3) Comunicazione nel 2017 lei è tenuto ad effettuare la liquidazione
                    'IVA per trimestri:
                    If IsDBNull(Db.Fields("ULTIMOMESE").Value) = False Then
                        datoV(4) = Db.Fields("ULTIMOMESE").Value
                    End If
                    '(4) Appartenenza ad un Gruppo Iva
                    If IsDBNull(Db.Fields("LIQUIDAZIONE_GRUPPO").Value) = False Then
                        datoV(5) = Db.Fields("LIQUIDAZIONE_GRUPPO").Value
                    End If

                    '(5)	Codice fiscale:
                    If IsDBNull(Db.Fields("DICHIARANTE_CF").Value) = False Then
                        If Len(Db.Fields("DICHIARANTE_CF").Value) > 0 Then
                            For t = 1 To Len(Db.Fields("DICHIARANTE_CF").Value)
                                CFDICHIARANTE(t) = Mid(Db.Fields("DICHIARANTE_CF").Value, t, 1)
                            Next t
                        End If
                    End If

                    '(6) Codice carica:
                    If IsDBNull(Db.Fields("DICHIARANTE_CODICECARICA").Value) = False Then
                        datoV(7) = Db.Fields("DICHIARANTE_CODICECARICA").Value
                    End If
                    '1	Soggetto che esegue la dichiarazione di un soggetto (contribuente) diverso da una società
                    '3	Società, associazione, condominio o altri soggetti diversi dalle persone fisiche 

                    '(7) Se la dichiarazione è presentata da:
                    'Codice fiscale del dichiarante società:
                    If IsDBNull(Db.Fields("DICHIARANTE_CF_SOC").Value) = False Then
                        If Len(Db.Fields("DICHIARANTE_CF_SOC").Value) > 0 Then
                            For t = 1 To Len(Db.Fields("DICHIARANTE_CF_SOC").Value)
                                CFSOCDICHIARANTE(t) = Mid(Db.Fields("DICHIARANTE_CF_SOC").Value, t, 1)
                            Next t
                        End If
                    End If

                    '(9)	Firma e conferma della dichiarazione
                    If IsDBNull(Db.Fields("FIRMA_TESTO").Value) = False Then
                        datoV(9) = Db.Fields("FIRMA_TESTO").Value
                    End If

                    ' The intermediary's commitment, date and signature are read only when the
                    ' intermediary CF is not empty. A null CF skips both branches and leaves the
                    ' slots as SvuotaCampi set them.
                    If IsDBNull(Db.Fields("INTERMEDIARIO_CF").Value) = False Then
                        If Len(Db.Fields("INTERMEDIARIO_CF").Value) > 0 Then
                            For t = 1 To Len(Db.Fields("INTERMEDIARIO_CF").Value)
                                CFINCARICATO(t) = Mid(Db.Fields("INTERMEDIARIO_CF").Value, t, 1)
                            Next t

                            '(11) Impegno a presentazione in via telematica
                            If IsDBNull(Db.Fields("INTERMEDIARIO_IMPEGNO").Value) = False Then
                                datoV(11) = Db.Fields("INTERMEDIARIO_IMPEGNO").Value
                            End If

                            'Data IMPEGNO
                            If IsDBNull(Db.Fields("INTERMEDIARIO_DATAIMPEGNO").Value) = False Then
                                datoV(12) = Db.Fields("INTERMEDIARIO_DATAIMPEGNO").Value
                            End If

                            If IsDBNull(Db.Fields("INTERMEDIARIO_FIRMA_TESTO").Value) = False Then
                                datoV(13) = Db.Fields("INTERMEDIARIO_FIRMA_TESTO").Value
                            End If
                        Else
                            ' An empty CF blanks the three intermediary slots explicitly.
                            datoV(11) = ""
                            datoV(12) = ""
                            datoV(13) = ""
                        End If
                    End If
                End If
                Db.Close()
                Db = Nothing
                'CREO I FOGLI PDF
                CreaFoglio1()
                CreaFoglio2(datoV, CFAZSPEZZATO, PIVASPEZZATA, PIVACONTROLLANTE, CFDICHIARANTE, CFSOCDICHIARANTE, CFINCARICATO)

                ' datoT is cleared for each month, so a null column or a month with no row prints
                ' empty boxes and never the previous month's figures.
                For MeseIncrementato As Int16 = MeseI To MeseF
                    SvuotaCampi(datoT, 0, datoT.Length - 1)
                    Db = New ADODB.Recordset
                    ' If the range is a single value, it is matched against VP1_TRIMESTRALE;
                    ' otherwise each month is matched against VP1_MESE. For MeseI=1 and MeseF=3
                    ' there are three queries and three pages. If MeseI is greater than MeseF, no
                    ' page 3 is made.
                    If MeseI = MeseF Then
                        ApriRecordset(Db, "SELECT * FROM MODELLO WHERE CODICEAZ=? AND VP1_TRIMESTRALE=?", CodiceAzienda, CInt(MeseIncrementato))
                    Else
                        ApriRecordset(Db, "SELECT * FROM MODELLO WHERE CODICEAZ=? AND VP1_MESE=?", CodiceAzienda, CInt(MeseIncrementato))
                    End If
                    ' Only the first matching row is used for each month.
                    If Db.EOF = False Then
                        If IsDBNull(Db.Fields("VP_MOD_N").Value) = False Then
                            datoT(1) = Db.Fields("VP_MOD_N").Value
                        End If

                        If IsDBNull(Db.Fields("VP1_MESE").Value) = False Then datoT(2) = Db.Fields("VP1_MESE").Value
                        If IsDBNull(Db.Fields("VP1_TRIMESTRALE").Value) = False Then datoT(3) = Db.Fields("VP1_TRIMESTRALE").Value
                        If IsDBNull(Db.Fields("VP1_SUBFORNITURE").Value) = False Then datoT(4) = Db.Fields("VP1_SUBFORNITURE").Value
                        If IsDBNull(Db.Fields("VP1_EVENTIECCEZIONALI").Value) = False Then
                            datoT(5) = Db.Fields("VP1_EVENTIECCEZIONALI").Value
                            'Se Campo è uguale a zero lo faccio diventare tutto vuoto!
                            If datoT(5) = "0" Then datoT(5) = ""
                        End If

                        If IsDBNull(Db.Fields("VP2").Value) = False Then datoT(6) = Db.Fields("VP2").Value
                        If IsDBNull(Db.Fields("VP3").Value) = False Then datoT(7) = Db.Fields("VP3").Value
                        If IsDBNull(Db.Fields("VP4").Value) = False Then datoT(8) = Db.Fields("VP4").Value
                        If IsDBNull(Db.Fields("VP5").Value) = False Then datoT(9) = Db.Fields("VP5").Value
                        If IsDBNull(Db.Fields("VP6_DEBITO").Value) = False Then datoT(10) = Db.Fields("VP6_DEBITO").Value
                        If IsDBNull(Db.Fields("VP6_CREDITO").Value) = False Then datoT(11) = Db.Fields("VP6_CREDITO").Value
                        If IsDBNull(Db.Fields("VP7").Value) = False Then datoT(12) = Db.Fields("VP7").Value
                        If IsDBNull(Db.Fields("VP8").Value) = False Then datoT(13) = Db.Fields("VP8").Value
                        If IsDBNull(Db.Fields("VP9").Value) = False Then datoT(14) = Db.Fields("VP9").Value
                        If IsDBNull(Db.Fields("VP10").Value) = False Then datoT(15) = Db.Fields("VP10").Value
                        If IsDBNull(Db.Fields("VP11").Value) = False Then datoT(16) = Db.Fields("VP11").Value
                        If IsDBNull(Db.Fields("VP12").Value) = False Then datoT(17) = Db.Fields("VP12").Value
                        If IsDBNull(Db.Fields("VP13").Value) = False Then datoT(18) = Db.Fields("VP13").Value
                        If IsDBNull(Db.Fields("VP14_DEBITO").Value) = False Then datoT(19) = Db.Fields("VP14_DEBITO").Value
                        If IsDBNull(Db.Fields("VP14_CREDITO").Value) = False Then datoT(20) = Db.Fields("VP14_CREDITO").Value
                    End If
                    Db.Close()
                    ' A page is drawn even when no row matched; its boxes come from the cleared
                    ' datoT.
                    CreaFoglio3(datoT, CFAZSPEZZATO)
                Next MeseIncrementato
            End If
        End If
        ' The connection is released on every normal exit, so each call must open it again through
        ' ApriDataBase.
        Base.Close()
        Base = Nothing
        ' Normal exit; the cursor is reset before leaving.
        Cursor.Current = Cursors.Default
        Exit Function
PROC_ERR:
        ' Any answer other than "N" resumes at the statement after the failing one. "N" leaves at
        ' once, and the function returns whatever IniziaStampa held then: True if the error came
        ' before the template check.
        If GestioneERRORE(Err.Number, Err.Description, "InizioStampa", False) <> "N" Then
            Resume Next
        Else
            Cursor.Current = Cursors.Default
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Call this after IniziaStampa, while FrmL still lists the page files. NomeFile is a name
    ''' without extension, optionally placed in CartellaDestinazioneSingoliFile. StampaSingola
    ''' decides whether the user is offered to open the result.
    ''' </summary>
    Public Sub StampaDefinitivamente(Optional NomeFile As String = "", Optional CartellaDestinazioneSingoliFile As String = "", Optional StampaSingola As Boolean = False)
        On Error GoTo PROC_ERR
        Dim NomeDesktop As String
        Dim ap As New System.Diagnostics.Process
        Dim NomeFileHelp As String
        Dim CartellaFile As String
        NomeDesktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        'Creo nome file per salvare stampa!
        Dim numerodifile As Integer = 1
        Dim FileSenzaEstensione As String = ""
        NomeFileHelp = NomeFile
        ' No name gives Modello_IVA_2017.pdf on the desktop. A name without a folder goes to the
        ' desktop. Otherwise the file goes to the given folder, with ".pdf" added.
        If Len(NomeFile) = 0 Then
            NomeFile = NomeDesktop & "\Modello_IVA_2017.pdf"
        Else
            If CartellaDestinazioneSingoliFile = "" Then
                NomeFile = NomeDesktop & "\" & NomeFile & ".pdf"
            Else
                NomeFile = CartellaDestinazioneSingoliFile & "\" & NomeFile & ".pdf"
            End If

        End If

        'Eseguo un controllo per vedere se nel percorso scelto è già presente un file con lo stesso nome.
        NomeFileHelp = NomeFile
        ' Each new candidate is built from the first name kept in NomeFileHelp, so suffixes never
        ' stack. If X.pdf exists, the candidates are "X- Copia(1).pdf", then "X- Copia(2).pdf",
        ' until a free name is found.
        Do While System.IO.File.Exists(NomeFile) = True

            FileSenzaEstensione = System.IO.Path.GetFileName(NomeFileHelp)
            FileSenzaEstensione = Replace(FileSenzaEstensione, ".pdf", "")
            CartellaFile = System.IO.Path.GetDirectoryName(NomeFileHelp)
            CartellaFile = CartellaFile & "\"
            NomeFile = CartellaFile & FileSenzaEstensione & "- Copia(" & numerodifile & ").pdf"
            numerodifile = numerodifile + 1
        Loop
        ' The target name is worked out first, but nothing is written when no page was saved.
        If FrmL.lstvLista.Items.Count = 0 Then
            MsgBox("Nessuna stampa creata", MsgBoxStyle.Information, "Controllo:")
            Exit Sub
        End If
        PDFPrincipale = New PDFCreatorPilotLib.PDFDocument4
        PDFPrincipale.SetLicenseData("ExampleLicensee", "YOUR-LICENSE-KEY")
        ' The first listed file becomes the base document, and the others are appended in list
        ' order. numerodifile is reused here as the list index.
        PDFPrincipale.Open(FrmL.lstvLista.Items.Item(0).Text, "")
        For numerodifile = 1 To FrmL.lstvLista.Items.Count - 1
            PDFPrincipale.Append(FrmL.lstvLista.Items.Item(numerodifile).Text, "")
            ' Each append waits one second and repaints the progress form, so the wait grows with
            ' the number of pages.
            Threading.Thread.Sleep(1000)
            frmProg.Refresh()
        Next numerodifile
        PDFPrincipale.SaveToFile(NomeFile, False)

        ' FrmL is disposed here and is never created again for this instance, so the page list is
        ' gone after the merge.
        FrmL.Close()
        FrmL.Dispose()

        If StampaSingola = True Then
            ' The prompt defaults to No. Yes opens the PDF with the program the shell associates
            ' with it, because of UseShellExecute.
            If MsgBox("Il file PDF è stato salvato nella cartella " & NomeFile & ". Vuoi aprire il file?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "Creazione file ultimata") = MsgBoxResult.Yes Then
                'Apro il file pdf
                ap.StartInfo.FileName = NomeFile
                ap.StartInfo.Arguments = ""
                ap.StartInfo.UseShellExecute = True
                ap.Start()
            End If
        End If
        Exit Sub
PROC_ERR:
        ' Same policy as in IniziaStampa: resume at the next statement unless GestioneERRORE
        ' answers "N".
        If GestioneERRORE(Err.Number, Err.Description, "StampaDefinitivamente", False) <> "N" Then
            Resume Next
        Else
            Cursor.Current = Cursors.Default
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Saves one filled page to the temporary folder and adds it to FrmL's list. The list is what
    ''' StampaDefinitivamente merges.
    ''' </summary>
    Private Sub SalvaFile(FileP As PDFCreatorPilotLib.PDFDocument4)
        On Error GoTo PROC_ERR
        Dim NomeFile As String = ""
        Dim TmpListViewItem As New ListViewItem
        Dim itm As New ListViewItem.ListViewSubItem
        ' The name comes from the current date and time as text, with slashes, colons, dots and
        ' spaces removed. It is unique only to the second.
        NomeFile = Now
        NomeFile = Replace(NomeFile, "/", "")
        NomeFile = Replace(NomeFile, "\", "")
        NomeFile = Replace(NomeFile, ":", "")
        NomeFile = Replace(NomeFile, ".", "")
        NomeFile = Replace(NomeFile, " ", "")
        'Aggiungo campi Pdf00
        NomeFile = Trim(NomeFile) & "PDF00.pdf"
        NomeFile = StrTmp & "\" & NomeFile
        'Controllo esistenza file!
        If IO.File.Exists(NomeFile) Then
            'Cancello il file
            Kill(NomeFile)
        End If
        FileP.SaveToFile(NomeFile, False)
        ' A page that could not be saved is not listed, so the list never points at a missing file.
        If IO.File.Exists(NomeFile) = False Then Exit Sub
        TmpListViewItem.Text = NomeFile
        ' The index is the count before adding, so the first page gets "000" and the second "001".
        itm.Text = Format(FrmL.lstvLista.Items.Count, "000")
        TmpListViewItem.SubItems.Add(itm)
        FrmL.lstvLista.Items.Add(TmpListViewItem)
        ' The one-second wait keeps the next page's time-based name different from this one.
        System.Threading.Thread.Sleep(1000)
        frmProg.Refresh()
        Exit Sub
PROC_ERR:
        If GestioneERRORE(Err.Number, Err.Description, "SalvaFile", False) <> "N" Then
            Resume Next
        Else
            Cursor.Current = Cursors.Default
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Fills slots Da to L inclusive; callers pass Length - 1 to cover the whole array. In Prova
    ''' mode each slot gets its own index as text ("0", "1", …); otherwise each slot becomes empty.
    ''' </summary>
    Private Sub SvuotaCampi(DatoS() As String, Da As Int16, L As Int16)
        Dim Conta As Int16
        If Prova = True Then
            For Conta = Da To L
                DatoS(Conta) = Conta.ToString
            Next Conta
        Else
            For Conta = Da To L
                DatoS(Conta) = ""
            Next Conta
        End If
    End Sub
    ''' <summary>
    ''' Opens 1.pdf, sets the font and saves it with no text drawn, so the first page of the merge
    ''' is the template itself.
    ''' </summary>
    Public Sub CreaFoglio1()
        Dim PDFCopertina As New PDFCreatorPilotLib.PDFDocument4
        PDFCopertina.SetLicenseData("ExampleLicensee", "YOUR-LICENSE-KEY")
        PDFCopertina.Open(PathModelli & "\1.pdf", "")
        Dim font As Int32 = PDFCopertina.AddFont("Lucida Console", False, False, False, False, PDFCreatorPilotLib.fontCharset.DEFAULT_CHARSET)
        PDFCopertina.UseFont(font, 8)
        SalvaFile(PDFCopertina)
    End Sub

    ''' <summary>
    ''' Draws the second page. Character boxes are 14 units apart, and each split array is read from
    ''' slot 1. The 16 CF boxes at y 61 start at x 262 and end at 262+15*14=472.
    ''' </summary>
    Public Sub CreaFoglio2(Dato() As String, CFAZSPEZZATO() As String, PIVASPEZZATA() As String, PIVACONTROLLANTE() As String, CFDICHIARANTE() As String, CFSOCDICHIARANTE() As String, CFINCARICATO() As String)
        Dim PDFCopertina As New PDFCreatorPilotLib.PDFDocument4
        PDFCopertina.SetLicenseData("ExampleLicensee", "YOUR-LICENSE-KEY")
        PDFCopertina.Open(PathModelli & "\2.pdf", "")
        Dim X As Int16
        Dim font As Int32 = PDFCopertina.AddFont("Lucida Console", False, False, False, False, PDFCreatorPilotLib.fontCharset.DEFAULT_CHARSET)
        PDFCopertina.UseFont(font, 8)
        '(2)	Stringa iniziale CF:
        'Codice che identifica la società o associazione o individualmente il contribuente.
        X = 262
        For t = 1 To 16
            PDFCopertina.ShowTextAt(X, 61, CFAZSPEZZATO(t))
            X = X + 14
        Next t

        ' In Prova mode the index text is replaced by "2017" so the four year boxes show real
        ' digits.
        If Prova = True Then Dato(1) = "2017"
        PDFCopertina.ShowTextAt(179, 148, Mid(Dato(1), 1, 1))
        PDFCopertina.ShowTextAt(193, 148, Mid(Dato(1), 2, 1))
        PDFCopertina.ShowTextAt(207, 148, Mid(Dato(1), 3, 1))
        PDFCopertina.ShowTextAt(221, 148, Mid(Dato(1), 4, 1))

        ' Eleven VAT boxes from x 215, with the last at 215+10*14=355. Slots 12 to 16 are not
        ' printed.
        X = 215
        For t = 1 To 11
            PDFCopertina.ShowTextAt(X, 184, PIVASPEZZATA(t))
            X = X + 14
        Next t

        'Controllante!
        X = 215
        For t = 1 To 11
            PDFCopertina.ShowTextAt(X, 207, PIVACONTROLLANTE(t))
            X = X + 14
        Next t

        'Esempio 1311... Ultimo mese di chiusura
        'Se ID=1 al momento dell'inserimento Dato(4) è =null
        'Mentre dopo dato(4)=arriva dal bottone impostazioni vuoto
        If Len(Dato(4)) = 1 Then
            Dato(4) = "0" & Dato(4)
        End If

        If Len(Dato(4)) > 0 Then
            PDFCopertina.ShowTextAt(438, 207, Mid(Dato(4), 1, 1))
            PDFCopertina.ShowTextAt(452, 207, Mid(Dato(4), 2, 1))
        End If

        PDFCopertina.ShowTextAt(553, 207, DaBooleanAX(Dato(5)))


        X = 193
        For t = 1 To 16
            PDFCopertina.ShowTextAt(X, 245, CFDICHIARANTE(t))
            X = X + 14
        Next t

        'Codice carica!
        PDFCopertina.ShowTextAt(550, 245, Dato(7))

        'Aggiungo la Cf della carica se presente
        X = 193
        ' Only eleven boxes are printed for this code, so characters 12 to 16 of a 16-character
        ' code do not appear.
        For t = 1 To 11
            PDFCopertina.ShowTextAt(X, 268, CFSOCDICHIARANTE(t))
            X = X + 14
        Next t

        'FIRMA DEL NOMINATIVO DEL FIRMATARIO RELATIVO
        PDFCopertina.ShowTextAt(293, 300, Dato(9))


        X = 221
        For t = 1 To 16
            PDFCopertina.ShowTextAt(X, 328, CFINCARICATO(t))
            X = X + 14
        Next t

        'IMPEGNO AD INVIO TELEMATICO DEL INTERMEDIARIO
        PDFCopertina.ShowTextAt(205, 353, Dato(11))

        ' In Prova mode the current time is used so the date boxes are filled.
        If Prova = True Then Dato(12) = Now.ToString
        If Len(Dato(12)) > 0 Then
            ' Text that is not a date prints nothing. Day and month are padded to two digits, and
            ' the year is printed in full.
            If IsDate(Dato(12)) Then
                PDFCopertina.ShowTextAt(183, 401, Format(CDate(Dato(12)).Day, "00"))
                PDFCopertina.ShowTextAt(206, 401, Format(CDate(Dato(12)).Month, "00"))
                PDFCopertina.ShowTextAt(225, 401, CDate(Dato(12)).Year)
            End If
        End If
        PDFCopertina.ShowTextAt(369, 396, Dato(13))

        SalvaFile(PDFCopertina)

    End Sub

    ''' <summary>
    ''' Draws one page 3 from a datoT array. IniziaStampa calls it once per month, with the array
    ''' cleared in between.
    ''' </summary>
    Public Sub CreaFoglio3(Dato() As String, CFAZSPEZZATO() As String)
        Dim PDFCopertina As New PDFCreatorPilotLib.PDFDocument4
        PDFCopertina.SetLicenseData("ExampleLicensee", "YOUR-LICENSE-KEY")
        PDFCopertina.Open(PathModelli & "\3.pdf", "")
        Dim X As Int16
        Dim font As Int32 = PDFCopertina.AddFont("Lucida Console", False, False, False, False, PDFCreatorPilotLib.fontCharset.DEFAULT_CHARSET)
        PDFCopertina.UseFont(font, 8)
        '(2)	Stringa iniziale CF del contribuente:
        'Codice che identifica la società o associazione o individualmente il contribuente.
        X = 262
        For t = 1 To 16
            PDFCopertina.ShowTextAt(X, 61, CFAZSPEZZATO(t))
            X = X + 14
        Next t

        ' One-digit values are padded to two digits, the same way as the month on page 2.
        If Len(Dato(1)) = 1 Then
            Dato(1) = "0" & Dato(1)
        End If
        If Len(Dato(1)) > 0 Then
            PDFCopertina.ShowTextAt(464, 111, Mid(Dato(1), 1, 1))
            PDFCopertina.ShowTextAt(478, 111, Mid(Dato(1), 2, 1))
        End If


        ' Dato(2) and Dato(3) are numeric text. An empty value or 0 leaves the boxes blank.
        If Val(Dato(2)) <> 0 Then
            ' A one-digit value is padded: Dato(2)="3" becomes "03". Val("") is 0, so an empty
            ' field never reaches this point.
            If Len(Dato(2)) = 1 Then
                Dato(2) = "0" & Dato(2)
            End If
            If Len(Dato(2)) > 0 Then
                PDFCopertina.ShowTextAt(159, 160, Mid(Dato(2), 1, 1))
                PDFCopertina.ShowTextAt(175, 160, Mid(Dato(2), 2, 1))
            End If
        End If

        If Val(Dato(3)) <> 0 Then
            PDFCopertina.ShowTextAt(244, 160, Dato(3))
        End If

        ' Dato(4) is converted by DaBooleanAX before printing; Dato(5) is printed as is, after
        ' IniziaStampa has already blanked "0".
        PDFCopertina.ShowTextAt(352, 160, DaBooleanAX(Dato(4)))
        PDFCopertina.ShowTextAt(474, 160, Dato(5))


        'Inserimento valori
        PDFCopertina.ShowTextAt(329, 184, FormattaADestra(RestituisciIntero(Dato(6)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 184, RestituisciDecimale(Dato(6)))
        PDFCopertina.ShowTextAt(409, 184, RestituisciCentesimo(Dato(6)))

        PDFCopertina.ShowTextAt(474, 209, FormattaADestra(RestituisciIntero(Dato(7)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 209, RestituisciDecimale(Dato(7)))
        PDFCopertina.ShowTextAt(552, 209, RestituisciCentesimo(Dato(7)))

        PDFCopertina.ShowTextAt(329, 233, FormattaADestra(RestituisciIntero(Dato(8)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 233, RestituisciDecimale(Dato(8)))
        PDFCopertina.ShowTextAt(409, 233, RestituisciCentesimo(Dato(8)))

        PDFCopertina.ShowTextAt(474, 257, FormattaADestra(RestituisciIntero(Dato(9)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 257, RestituisciDecimale(Dato(9)))
        PDFCopertina.ShowTextAt(552, 257, RestituisciCentesimo(Dato(9)))

        ' This row holds two amounts side by side, Dato(10) on the left and Dato(11) on the right,
        ' at the same y 281.
        PDFCopertina.ShowTextAt(329, 281, FormattaADestra(RestituisciIntero(Dato(10)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 281, RestituisciDecimale(Dato(10)))
        PDFCopertina.ShowTextAt(409, 281, RestituisciCentesimo(Dato(10)))

        PDFCopertina.ShowTextAt(474, 281, FormattaADestra(RestituisciIntero(Dato(11)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 281, RestituisciDecimale(Dato(11)))
        PDFCopertina.ShowTextAt(552, 281, RestituisciCentesimo(Dato(11)))

        PDFCopertina.ShowTextAt(329, 304, FormattaADestra(RestituisciIntero(Dato(12)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 304, RestituisciDecimale(Dato(12)))
        PDFCopertina.ShowTextAt(409, 304, RestituisciCentesimo(Dato(12)))

        PDFCopertina.ShowTextAt(474, 328, FormattaADestra(RestituisciIntero(Dato(13)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 328, RestituisciDecimale(Dato(13)))
        PDFCopertina.ShowTextAt(552, 328, RestituisciCentesimo(Dato(13)))

        PDFCopertina.ShowTextAt(474, 353, FormattaADestra(RestituisciIntero(Dato(14)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 353, RestituisciDecimale(Dato(14)))
        PDFCopertina.ShowTextAt(552, 353, RestituisciCentesimo(Dato(14)))

        PDFCopertina.ShowTextAt(474, 377, FormattaADestra(RestituisciIntero(Dato(15)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 377, RestituisciDecimale(Dato(15)))
        PDFCopertina.ShowTextAt(552, 377, RestituisciCentesimo(Dato(15)))

        PDFCopertina.ShowTextAt(474, 399, FormattaADestra(RestituisciIntero(Dato(16)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 399, RestituisciDecimale(Dato(16)))
        PDFCopertina.ShowTextAt(552, 399, RestituisciCentesimo(Dato(16)))


        PDFCopertina.ShowTextAt(329, 425, FormattaADestra(RestituisciIntero(Dato(17)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 425, RestituisciDecimale(Dato(17)))
        PDFCopertina.ShowTextAt(409, 425, RestituisciCentesimo(Dato(17)))

        PDFCopertina.ShowTextAt(474, 449, FormattaADestra(RestituisciIntero(Dato(18)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 449, RestituisciDecimale(Dato(18)))
        PDFCopertina.ShowTextAt(552, 449, RestituisciCentesimo(Dato(18)))


        ' The last row also holds two amounts at y 472: Dato(19) on the left and Dato(20) on the
        ' right.
        PDFCopertina.ShowTextAt(329, 472, FormattaADestra(RestituisciIntero(Dato(19)), 11, 0, True))
        PDFCopertina.ShowTextAt(394, 472, RestituisciDecimale(Dato(19)))
        PDFCopertina.ShowTextAt(409, 472, RestituisciCentesimo(Dato(19)))

        PDFCopertina.ShowTextAt(474, 472, FormattaADestra(RestituisciIntero(Dato(20)), 11, 0, True))
        PDFCopertina.ShowTextAt(537, 472, RestituisciDecimale(Dato(20)))
        PDFCopertina.ShowTextAt(552, 472, RestituisciCentesimo(Dato(20)))
        SalvaFile(PDFCopertina)
    End Sub
    ''' <summary>
    ''' Nothing runs here; the field declarations already create the PDF document and both forms.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
