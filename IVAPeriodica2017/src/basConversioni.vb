''' <summary>
''' Brings the database schema up to date at startup and records the program version in it.
''' Conversioni reads the stored version from _RELEASE and then runs each Conversione step in order.
''' Each step checks for a table or column with VerificaEsistenzaTabella or VerificaEsistenzaCampo
''' before creating it, so changes already applied are skipped. All steps share the module-level
''' Base connection, which is closed and reopened around schema changes. Finally, the running
''' version is written back to _RELEASE.
''' </summary>
Module basConversioni
	Private Fase As String = ""
	Private VersioneCheConverte As String
	Private VersioneDatabase As String
	Public Function Conversioni() As Boolean
		On Error GoTo errori
		Dim rs As New ADODB.Recordset
		Dim Errore As Boolean

		' Each version part is zero-padded to three digits and the parts are concatenated, so
		' 1.6.0 becomes "001006000".
		VersioneCheConverte = Format(My.Application.Info.Version.Major, "000") & Format(My.Application.Info.Version.Minor, "000") & Format(My.Application.Info.Version.Revision, "000")

		' This default stays in place when _RELEASE is empty or any of Major, Minor or Revision is
		' null or non-numeric. Only a row with all three values valid replaces it.
		VersioneDatabase = "001000000"

		rs.Open("SELECT * FROM _RELEASE", Base, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
		If Not rs.EOF Then
			If Not IsDBNull(rs.Fields("Major").Value) Then
				If IsNumeric(rs.Fields("Major").Value) Then
					If Not IsDBNull(rs.Fields("Minor").Value) Then
						If IsNumeric(rs.Fields("Minor").Value) Then
							If Not IsDBNull(rs.Fields("Revision").Value) Then
								If IsNumeric(rs.Fields("Revision").Value) Then
									VersioneDatabase = Format(CInt(rs.Fields("Major").Value), "000") & Format(CInt(rs.Fields("Minor").Value), "000") & Format(CInt(rs.Fields("Revision").Value), "000")
								End If
							End If
						End If
					End If
				End If
			End If
		End If
		rs.Close()


		' The steps run in release order on every start, whatever version is stored, and rely on
		' their own existence checks to skip work already done.
		Call Conversione0103()
		Call Conversione0105()
		Call Conversione0106()

		Errore = True

		If Errore = True Then
			' The release row is stamped with the running version, and a row is added if the table
			' is empty. The values are stored as zero-padded text such as "006".
			rs.Open("SELECT * FROM _RELEASE", Base, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			If rs.EOF Then
				rs.AddNew()
			End If
			rs.Fields("Major").Value = Format(My.Application.Info.Version.Major, "000")
			rs.Fields("Minor").Value = Format(My.Application.Info.Version.Minor, "000")
			rs.Fields("Revision").Value = Format(My.Application.Info.Version.Revision, "000")
			rs.Update()
			rs.Close()
		End If
		Conversioni = Errore
		Exit Function
errori:
		' If the central handler answers anything other than "N", execution resumes after the
		' failing statement; otherwise the program ends here.
		If GestioneERRORE(Err.Number, Err.Description, "Conversioni") <> "N" Then
			Resume Next
		End If
		End
	End Function
	Private Sub Conversione0103()
		Dim rs As New ADODB.Recordset


		' The connection is closed and reopened around each DDL statement, so later statements and
		' checks run on a freshly opened connection.
		If VerificaEsistenzaTabella("PROGRESSIVOINVIO") = False Then
			Base.Close()
			Base.Open()

			Base.Execute("CREATE TABLE PROGRESSIVOINVIO (NRPROGRESSIVOINVIO LONG, CODICEFISCALE TEXT(28), CONSTRAINT PK_PROGRESSIVOINVIO PRIMARY KEY (CODICEFISCALE))")
			Base.Close()
			Base.Open()
		End If

		If VerificaEsistenzaTabella("OPZIONI") = False Then
			' OPZIONI is keyed by an autonumber ID. Conversione0106 later adds ENTRATELMF to this
			' table, so this step must come first on a new database.
			Base.Execute("CREATE TABLE OPZIONI (ID COUNTER, DIKE TEXT(255), NOPIN BIT, MARCA BIT, ARUBA TEXT(255), ALTRO TEXT(255), FIRMACERTA TEXT (255), FILEPROTECTOR TEXT (255), CONSTRAINT PK_OPZIONI PRIMARY KEY (ID))")
			Base.Close()
			Base.Open()
		End If

	End Sub
	Private Sub Conversione0105()

		If VerificaEsistenzaTabella("FILECREATI") = False Then
			' The composite key allows one row per code and send progressive.
			Base.Execute("CREATE TABLE FILECREATI (IDCODICE TEXT(20),  PROGRESSIVOINVIO LONG, NOMEFILEXML TEXT(255), NOMEFILEZIP TEXT(255), NOMEFILEFIRMATO TEXT(255), IDINVIO TEXT(50), DATAORARICEZIONEINVIO DATETIME, ERROREINVIO TEXT(50), IDINVIOSINGOLO TEXT(50), IDMODELLO LONG, CONSTRAINT PK_FILECREATI PRIMARY KEY (IDCODICE, PROGRESSIVOINVIO))")
			Base.Close()
			Base.Open()
		End If

		If VerificaEsistenzaTabella("RICEVUTE") = False Then
			Base.Execute("CREATE TABLE RICEVUTE (PROGRESSIVOINVIO LONG, IDINVIO TEXT(50), RICEVUTAESITO TEXT(5), RICEVUTAERRORE TEXT(50), NOMEFILERICEVUTA TEXT(255),  CONSTRAINT PK_RICEVUTE PRIMARY KEY (PROGRESSIVOINVIO, IDINVIO))")
			Base.Close()
			Base.Open()
		End If

		' Only one column name is passed here; VerificaEsistenzaCampo also reopens Base itself
		' before probing.
		If VerificaEsistenzaCampo("MODELLO", "PROGRESSIVOINVIO") = False Then
			Base.Close()
			Base.Open()
			Base.Execute("ALTER TABLE MODELLO ADD COLUMN PROGRESSIVOINVIO Long")
			Base.Close()
			Base.Open()
		End If

		If VerificaEsistenzaCampo("MODELLO", "INVIODAPROGRAMMA") = False Then
			Base.Close()
			Base.Open()
			Base.Execute("ALTER TABLE MODELLO ADD COLUMN INVIODAPROGRAMMA BIT")
			Base.Close()
			Base.Open()
		End If

	End Sub
	Private Sub Conversione0106()

		If VerificaEsistenzaCampo("OPZIONI", "ENTRATELMF") = False Then
			Base.Close()
			Base.Open()
			Base.Execute("ALTER TABLE OPZIONI ADD COLUMN ENTRATELMF TEXT (255)")
			Base.Close()
			Base.Open()
		End If


	End Sub

	Private Function VerificaDimensioneCampo(ByVal Tabella As String, ByVal NOME As String, ByVal Dimensione As Integer) As Boolean
		Dim Rs As New ADODB.Recordset
		Dim Fld As ADODB.Field
		VerificaDimensioneCampo = False

		' Opening the bracketed table name exposes its full field list. The name match is
		' case-insensitive and stops at the first hit, returning whether its DefinedSize equals
		' Dimensione. If no field matches, the result is False.
		Rs.Open("[" & Tabella & "]", Base)
		For Each Fld In Rs.Fields
			If UCase(Fld.Name) = UCase(NOME) Then
				If Fld.DefinedSize = Dimensione Then
					VerificaDimensioneCampo = True
				Else
					VerificaDimensioneCampo = False
				End If
				GoTo uscita
			End If
		Next
uscita:
		Rs.Close()
		Rs = Nothing
	End Function

	Public Function VerificaEsistenzaTabella(ByVal NOME As String) As Boolean
		Dim RsTest As New ADODB.Recordset

		' Existence is tested by selecting one row, and any exception, including a missing table,
		' gives False. The name is not bracketed, so it must be a plain identifier.
		VerificaEsistenzaTabella = True
		Try
			RsTest.Open("Select TOP 1 * FROM " & NOME & "", Base)
			RsTest.Close()
		Catch ex As Exception
			VerificaEsistenzaTabella = False
		End Try
		RsTest = Nothing
	End Function

	''' <summary>
	''' Builds a single query listing every requested column, so ("MODELLO", "A", "B") gives SELECT
	''' TOP 1 A, B FROM [MODELLO]. The result is True only if the query opens, so every listed
	''' column must exist.
	''' </summary>
	Public Function VerificaEsistenzaCampo(ByVal Tabella As String, ByVal ParamArray Campo() As Object) As Boolean
		' Under Resume Next, a failing Open leaves Err set instead of throwing; the check after
		' the Open reads it.
		On Error Resume Next
		Dim ControlloPrincipale As New ADODB.Recordset, ST As String, X As Integer, ListaCampi As String = ""

		' Base is reopened with a 120-second command timeout before the probe runs.
		Base.Close()
		Base.CommandTimeout = 120
		Base.Open()

		For X = LBound(Campo) To UBound(Campo)
			If X = LBound(Campo) Then
				ListaCampi = Campo(X)
			Else
				ListaCampi = ListaCampi & ", " & Campo(X)
			End If
		Next

		ST = "SELECT TOP 1 " & ListaCampi & " FROM [" & Tabella & "]"

		ControlloPrincipale.Open(ST, Base)
		If Err.Number <> 0 Then
			Return False
		End If
		ControlloPrincipale.Close()
		Return True
	End Function

	Private Sub CreaChiave(ByVal Tabella As String, ByVal CampiChiaveDivisiDaVirgola As String)
		Dim ST As String
		' Any existing constraint named PrimaryKey is dropped first. If the drop raises one of the
		' handled numbers, execution resumes and the add is still attempted.
		ST = "ALTER TABLE " & Tabella & " DROP CONSTRAINT PrimaryKey"
		On Error GoTo errori
		Base.Execute(ST)
		On Error GoTo 0

		Base.Close()
		Base.Open()

		ST = "ALTER TABLE " & Tabella & " ADD CONSTRAINT PrimaryKey PRIMARY KEY (" & CampiChiaveDivisiDaVirgola & ")"
		On Error GoTo errori
		Base.Execute(ST)
		On Error GoTo 0
		Base.Close()
		Base.Open()

		Exit Sub
errori:
		' The listed error numbers are skipped silently. Any other error shows Fase and the
		' description in a message box, and execution still resumes at the next statement.
		If Err.Number = -2147217900 Or Err.Number = -2147217873 Then
			'è già esistente
			Resume Next
		End If

		If Err.Number = -2147467259 Then
			'il percorso non esiste. Probabilmente ci sono troppi nomi di file
			Resume Next
		End If

		MsgBox("Blocco nella " & Fase & " " & Err.Description & ". Contattare l'assistenza e comunicare la fase di blocco", vbInformation + vbMsgBoxSetForeground, "Errore Conversioni")
		Resume Next
	End Sub
End Module
