''' <summary>
''' The printing library's caller, and no more: Esempio.exe templates database company model
''' first-month last-month destination.
''' </summary>
Module Esempio
    Public Sub Main(ByVal Argomenti As String())
        Dim Stampa As New clsStampaModello
        Stampa.ApriFormAttesa()
        If Stampa.IniziaStampa(Argomenti(0), Argomenti(3), Argomenti(1), Argomenti(2), CShort(Argomenti(4)), CShort(Argomenti(5))) Then
            Stampa.StampaDefinitivamente("Modello_IVA_2017", Argomenti(6))
        Else
            MsgBox("Modelli non trovati in " & Argomenti(0), MsgBoxStyle.Exclamation, "Controllo:")
        End If
        Stampa.ChiudiFormAttesa()
    End Sub
End Module
