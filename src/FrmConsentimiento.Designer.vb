<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmConsentimiento
    Inherits DialogoClaro

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.chkAutorizo = New BriveRex.Casilla()
        Me.btnCancelar = New BriveRex.BotonDialogo()
        Me.btnContinuar = New BriveRex.BotonDialogo()
        Me.btnX = New BriveRex.BotonDialogo()
        Me.SuspendLayout()
        '
        'chkAutorizo
        '
        Me.chkAutorizo.Name = "chkAutorizo"
        Me.chkAutorizo.Location = New System.Drawing.Point(20, 470)
        Me.chkAutorizo.Size = New System.Drawing.Size(240, 22)
        Me.chkAutorizo.TabIndex = 0
        Me.chkAutorizo.Text = "Autorizo (se pide una sola vez)"
        '
        'btnCancelar
        '
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Location = New System.Drawing.Point(229, 520)
        Me.btnCancelar.Size = New System.Drawing.Size(89, 38)
        Me.btnCancelar.TabIndex = 1
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'btnContinuar
        '
        Me.btnContinuar.Name = "btnContinuar"
        Me.btnContinuar.Location = New System.Drawing.Point(325, 520)
        Me.btnContinuar.Size = New System.Drawing.Size(95, 38)
        Me.btnContinuar.TabIndex = 2
        Me.btnContinuar.Text = "Continuar"
        Me.btnContinuar.Estilo = BriveRex.BotonDialogo.Estilos.Principal
        Me.btnContinuar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnContinuar.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnContinuar.Enabled = False
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(396, 10)
        Me.btnX.Size = New System.Drawing.Size(30, 30)
        Me.btnX.TabIndex = 3
        Me.btnX.Estilo = BriveRex.BotonDialogo.Estilos.Icono
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        '
        'FrmConsentimiento
        '
        Me.CancelButton = Me.btnCancelar
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(440, 570)
        Me.Controls.Add(Me.chkAutorizo)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnContinuar)
        Me.Controls.Add(Me.btnX)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmConsentimiento"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Antes de continuar"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkAutorizo As Casilla
    Friend WithEvents btnCancelar As BotonDialogo
    Friend WithEvents btnContinuar As BotonDialogo
    Friend WithEvents btnX As BotonDialogo

End Class
