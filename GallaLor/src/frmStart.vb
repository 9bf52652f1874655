''' <summary>
''' The program's window: the borderless progress form. Once shown it starts the job named on the
''' command line: "GallaLor.exe F" backs up, "GallaLor.exe F RIPRISTINO" restores.
''' </summary>
Public Class frmStart
    Inherits frmImportZIP

    Private Sub frmStart_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim Argomenti = My.Application.CommandLineArgs
        If Argomenti.Count > 0 Then Programma = Argomenti(0)
        If Argomenti.Count > 1 AndAlso Argomenti(1) = "RIPRISTINO" Then
            AvviaRipristino(Me)
        Else
            AvviaBKP(Me)
        End If
    End Sub
End Class
