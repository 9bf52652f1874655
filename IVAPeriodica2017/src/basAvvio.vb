''' <summary>
''' The program's start, its database connection and the folder of the error log.
''' </summary>
Module basAvvio
	''' <summary>
	''' The program's database, opened by Main on the file named by the setting Connessione.
	''' </summary>
	Public Base As New ADODB.Connection
	''' <summary>
	''' The program's folder; GestioneERRORE writes IVAPeriodica2017.txt in it.
	''' </summary>
	Public PathAllegati As String = Application.StartupPath

	Public Sub Main()
		On Error GoTo errori
		Base.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GetSetting("IVAPeriodica2017", "Costanti", "Connessione", ""))
		Conversioni()
		Application.Run(New frmDike6)
		Exit Sub
errori:
		GestioneERRORE(Err.Number, Err.Description, "Main")
	End Sub
End Module
