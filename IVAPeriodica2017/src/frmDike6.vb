''' <summary>
''' Edits the stored ComandoDike6 setting: loading reads it, defaulting to SH_F, and checks the
''' matching option; each option click writes its command into the text box, and OK saves the text
''' box, so typed values persist too.
''' </summary>
Public Class frmDike6


    Private Sub frmDike6_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim strComando As String

        strComando = GetSetting("IVAPeriodica2017", "Costanti", "ComandoDike6", "")

        If Len(strComando) = 0 Then
            strComando = "SH_F"
        End If

        Select Case strComando
            Case "SH_F"
                optSC.Checked = True
            Case "SH_FR"
                OptRemota.Checked = True
            ' Any other saved value clears both options and appears only in the text box.
            Case Else
                OptRemota.Checked = False
                optSC.Checked = False
        End Select

        txtComando.Text = strComando

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        SaveSetting("IVAPeriodica2017", "Costanti", "ComandoDike6", txtComando.Text)

        ' Errors from closing are swallowed; the setting is already saved by then.
        Try
            Me.Close()
            Me.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub optSC_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optSC.MouseClick
        txtComando.Text = "SH_F"
    End Sub

    Private Sub OptRemota_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OptRemota.MouseClick
        txtComando.Text = "SH_FR"
    End Sub
End Class
