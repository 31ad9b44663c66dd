<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCollaudoHopper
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
        Me.LabelTx = New System.Windows.Forms.Label()
        Me.TxTerminal = New System.Windows.Forms.TextBox()
        Me.LabelRx = New System.Windows.Forms.Label()
        Me.RxTerminal = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'LabelTx
        '
        Me.LabelTx.AutoSize = True
        Me.LabelTx.Location = New System.Drawing.Point(12, 9)
        Me.LabelTx.Name = "LabelTx"
        Me.LabelTx.Size = New System.Drawing.Size(95, 13)
        Me.LabelTx.TabIndex = 0
        Me.LabelTx.Text = "Ultimo trasmesso:"
        '
        'TxTerminal
        '
        Me.TxTerminal.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxTerminal.Location = New System.Drawing.Point(12, 25)
        Me.TxTerminal.Name = "TxTerminal"
        Me.TxTerminal.ReadOnly = True
        Me.TxTerminal.Size = New System.Drawing.Size(560, 20)
        Me.TxTerminal.TabIndex = 1
        '
        'LabelRx
        '
        Me.LabelRx.AutoSize = True
        Me.LabelRx.Location = New System.Drawing.Point(12, 55)
        Me.LabelRx.Name = "LabelRx"
        Me.LabelRx.Size = New System.Drawing.Size(87, 13)
        Me.LabelRx.TabIndex = 2
        Me.LabelRx.Text = "Ultimo ricevuto:"
        '
        'RxTerminal
        '
        Me.RxTerminal.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RxTerminal.Location = New System.Drawing.Point(12, 71)
        Me.RxTerminal.Name = "RxTerminal"
        Me.RxTerminal.ReadOnly = True
        Me.RxTerminal.Size = New System.Drawing.Size(560, 20)
        Me.RxTerminal.TabIndex = 3
        '
        'FormCollaudoHopper
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 105)
        Me.Controls.Add(Me.LabelTx)
        Me.Controls.Add(Me.TxTerminal)
        Me.Controls.Add(Me.LabelRx)
        Me.Controls.Add(Me.RxTerminal)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "FormCollaudoHopper"
        Me.Text = "Collaudo Hopper"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LabelTx As System.Windows.Forms.Label
    Friend WithEvents TxTerminal As System.Windows.Forms.TextBox
    Friend WithEvents LabelRx As System.Windows.Forms.Label
    Friend WithEvents RxTerminal As System.Windows.Forms.TextBox

End Class
