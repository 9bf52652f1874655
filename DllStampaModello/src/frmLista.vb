''' <summary>
''' Never shown: its ListView holds the saved page files in print order, with each page's position
''' as the subitem.
''' </summary>
Public Class frmLista
    Inherits System.Windows.Forms.Form
    Friend WithEvents lstvLista As New System.Windows.Forms.ListView

    Public Sub New()
        Me.lstvLista.Name = "lstvLista"
        Me.lstvLista.View = System.Windows.Forms.View.Details
        Me.Controls.Add(Me.lstvLista)
        Me.Name = "frmLista"
    End Sub
End Class
