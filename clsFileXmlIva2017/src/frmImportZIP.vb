Public Class frmImportZIP

  ''' <summary>
  ''' InitializeComponent must run first; until then Pbar is Nothing.
  ''' </summary>
  Public Sub New()

    ' Chiamata richiesta da Progettazione Windows Form.
    InitializeComponent()

  End Sub
End Class
