''' <summary>
''' Logs each error with its number, source and a timestamp by appending a line to
''' IVAPeriodica2017.txt under PathAllegati, then decides whether the caller may continue. Number
''' -2147467259 shows a server-offline message and returns "N". Other errors, unless SenzaMessaggio
''' is set, go to an external reporting component: its "N" answer ends the program, and any other
''' answer returns "Y". With SenzaMessaggio set, the result stays "N". Exceptions raised while
''' reporting are caught and shown as a generic message.
''' </summary>
Module basGestioneErrore
	Public Function GestioneERRORE(ByVal Numero As Integer, ByVal Descrizione As String, ByVal Dadove As String, Optional ByVal SenzaMessaggio As Boolean = False) As String
		Dim Tipo As String = "N"
		Dim fl As IO.StreamWriter

		Dim MondoAbacoGestioneErrore As MondoAbacoGestioneErrore.clsMondoAbacoGestioneErrore
		GestioneERRORE = "N"

		fl = IO.File.AppendText(PathAllegati & "\IVAPeriodica2017.txt")
		Dim riga As String = "Errore nr." & Numero & ", " & Descrizione & " " & Dadove & "  try:" & SenzaMessaggio & " " & Today & " " & TimeOfDay
		fl.WriteLine(riga)
		fl.Flush()
		fl.Close()

		Try


			Select Case Numero
				Case -2147467259 'Errore di accesso
					MsgBox("Attenzione il server dati non è più in linea. Il programma verrà chiuso. (" & Dadove & " " & Descrizione & ").", vbExclamation, "Errore di rete o disco")
					GestioneERRORE = "N"
				Case Else
					If SenzaMessaggio = False Then
						MondoAbacoGestioneErrore = New MondoAbacoGestioneErrore.clsMondoAbacoGestioneErrore
						Tipo = MondoAbacoGestioneErrore.GestioneErroreRest_Y_N("Programma: IVAPeriodica2017 " & vbCr & "Rel.: " & GetSetting("IVAPeriodica2017", "Costanti", "Rel", "1.0.0") & vbCr & "GestioneErrore: " & Dadove & vbCr & "Errore: " & Numero & ", " & Descrizione & "")
						Select Case Tipo
							Case "N"
								GestioneERRORE = "N"
								End
							Case Else
								GestioneERRORE = "Y"
						End Select
					End If
			End Select
		Catch ex As Exception
			MsgBox("Errore imprevisto.", vbCritical, "Controllo:")
		End Try

		Exit Function
	End Function

End Module
