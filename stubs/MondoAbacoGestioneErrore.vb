' Stand-in for the maker's error-reporting library and its service, which cannot be had: it shows
' the report and asks whether to go on. Nothing is sent anywhere.
Namespace MondoAbacoGestioneErrore

    Public Class clsMondoAbacoGestioneErrore
        ''' <summary>
        ''' "Y" to go on, "N" to stop.
        ''' </summary>
        Public Function GestioneErroreRest_Y_N(Testo As String) As String
            If MsgBox(Testo & vbCr & vbCr & "Continuare?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "Gestione errore") = MsgBoxResult.Yes Then
                Return "Y"
            End If
            Return "N"
        End Function
    End Class

End Namespace
