<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDike6
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDike6))
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtComando = New System.Windows.Forms.TextBox()
        Me.OptRemota = New System.Windows.Forms.RadioButton()
        Me.optSC = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(15, 73)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(75, 23)
        Me.cmdOk.TabIndex = 9
        Me.cmdOk.Text = "Conferma"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Comando:"
        '
        'txtComando
        '
        Me.txtComando.Location = New System.Drawing.Point(73, 35)
        Me.txtComando.Name = "txtComando"
        Me.txtComando.Size = New System.Drawing.Size(168, 20)
        Me.txtComando.TabIndex = 7
        '
        'OptRemota
        '
        Me.OptRemota.AutoSize = True
        Me.OptRemota.Location = New System.Drawing.Point(173, 12)
        Me.OptRemota.Name = "OptRemota"
        Me.OptRemota.Size = New System.Drawing.Size(90, 17)
        Me.OptRemota.TabIndex = 6
        Me.OptRemota.Text = "Firma Remota"
        Me.OptRemota.UseVisualStyleBackColor = True
        '
        'optSC
        '
        Me.optSC.AutoSize = True
        Me.optSC.Checked = True
        Me.optSC.Location = New System.Drawing.Point(12, 12)
        Me.optSC.Name = "optSC"
        Me.optSC.Size = New System.Drawing.Size(136, 17)
        Me.optSC.TabIndex = 5
        Me.optSC.TabStop = True
        Me.optSC.Text = "Firma tramite SmartCard"
        Me.optSC.UseVisualStyleBackColor = True
        '
        'frmDike6
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 114)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtComando)
        Me.Controls.Add(Me.OptRemota)
        Me.Controls.Add(Me.optSC)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDike6"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Opzioni avanzate per Dike 6"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtComando As System.Windows.Forms.TextBox
    Friend WithEvents OptRemota As System.Windows.Forms.RadioButton
    Friend WithEvents optSC As System.Windows.Forms.RadioButton
End Class
