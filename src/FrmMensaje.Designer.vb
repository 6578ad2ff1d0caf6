<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMensaje
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlEncabezado = New System.Windows.Forms.Panel()
        Me.lblVentana = New System.Windows.Forms.Label()
        Me.btnX = New BriveRex.BotonIcono()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.txtTexto = New System.Windows.Forms.TextBox()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.btnAceptar = New System.Windows.Forms.Button()
        Me.pnlEncabezado.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlEncabezado
        '
        Me.pnlEncabezado.Name = "pnlEncabezado"
        Me.pnlEncabezado.Location = New System.Drawing.Point(1, 1)
        Me.pnlEncabezado.Size = New System.Drawing.Size(418, 38)
        Me.pnlEncabezado.TabIndex = 0
        Me.pnlEncabezado.BackColor = System.Drawing.Color.FromArgb(0, 124, 176)
        '
        'lblVentana
        '
        Me.lblVentana.Name = "lblVentana"
        Me.lblVentana.Location = New System.Drawing.Point(14, 0)
        Me.lblVentana.Size = New System.Drawing.Size(340, 38)
        Me.lblVentana.TabIndex = 1
        Me.lblVentana.ForeColor = System.Drawing.Color.White
        Me.lblVentana.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblVentana.Text = "Soporte Móvil"
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(380, 0)
        Me.btnX.Size = New System.Drawing.Size(38, 38)
        Me.btnX.TabIndex = 2
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        Me.btnX.EsCerrar = True
        Me.btnX.BackColor = System.Drawing.Color.FromArgb(0, 124, 176)
        '
        'lblTitulo
        '
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Location = New System.Drawing.Point(74, 54)
        Me.lblTitulo.Size = New System.Drawing.Size(330, 24)
        Me.lblTitulo.TabIndex = 3
        Me.lblTitulo.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitulo.AutoEllipsis = True
        '
        'txtTexto
        '
        Me.txtTexto.Name = "txtTexto"
        Me.txtTexto.Location = New System.Drawing.Point(76, 82)
        Me.txtTexto.Size = New System.Drawing.Size(328, 40)
        Me.txtTexto.TabIndex = 4
        Me.txtTexto.Multiline = True
        Me.txtTexto.ReadOnly = True
        Me.txtTexto.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTexto.BackColor = System.Drawing.Color.White
        Me.txtTexto.ForeColor = System.Drawing.Color.DimGray
        Me.txtTexto.TabStop = False
        '
        'btnCancelar
        '
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Location = New System.Drawing.Point(180, 138)
        Me.btnCancelar.Size = New System.Drawing.Size(108, 32)
        Me.btnCancelar.TabIndex = 5
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'btnAceptar
        '
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.Location = New System.Drawing.Point(296, 138)
        Me.btnAceptar.Size = New System.Drawing.Size(108, 32)
        Me.btnAceptar.TabIndex = 6
        Me.btnAceptar.Text = "Aceptar"
        Me.btnAceptar.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnAceptar.BackColor = System.Drawing.Color.FromArgb(0, 124, 176)
        Me.btnAceptar.ForeColor = System.Drawing.Color.White
        Me.btnAceptar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        '
        'pnlEncabezado (controls)
        '
        Me.pnlEncabezado.Controls.Add(Me.lblVentana)
        Me.pnlEncabezado.Controls.Add(Me.btnX)
        '
        'FrmMensaje
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(420, 184)
        Me.Controls.Add(Me.pnlEncabezado)
        Me.Controls.Add(Me.lblTitulo)
        Me.Controls.Add(Me.txtTexto)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnAceptar)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmMensaje"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Soporte Móvil"
        Me.pnlEncabezado.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlEncabezado As System.Windows.Forms.Panel
    Friend WithEvents lblVentana As System.Windows.Forms.Label
    Friend WithEvents btnX As BotonIcono
    Friend WithEvents lblTitulo As Label
    Friend WithEvents txtTexto As TextBox
    Friend WithEvents btnCancelar As Button
    Friend WithEvents btnAceptar As Button
End Class
