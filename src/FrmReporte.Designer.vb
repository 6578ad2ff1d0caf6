<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmReporte
    Inherits BriveRex.DialogoClaro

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
        Me.txtCliente = New BriveRex.CampoTexto()
        Me.txtCaso = New BriveRex.CampoTexto()
        Me.cboAplicacion = New BriveRex.CampoTexto()
        Me.txtDescripcion = New BriveRex.CampoTexto()
        Me.btnCancelar = New BriveRex.BotonDialogo()
        Me.btnGenerar = New BriveRex.BotonDialogo()
        Me.btnX = New BriveRex.BotonDialogo()
        Me.SuspendLayout()
        '
        'txtCliente
        '
        Me.txtCliente.Name = "txtCliente"
        Me.txtCliente.Location = New System.Drawing.Point(17, 114)
        Me.txtCliente.Size = New System.Drawing.Size(200, 44)
        Me.txtCliente.TabIndex = 0
        '
        'txtCaso
        '
        Me.txtCaso.Name = "txtCaso"
        Me.txtCaso.Location = New System.Drawing.Point(223, 114)
        Me.txtCaso.Size = New System.Drawing.Size(200, 44)
        Me.txtCaso.TabIndex = 1
        Me.txtCaso.Mono = True
        '
        'cboAplicacion
        '
        Me.cboAplicacion.Name = "cboAplicacion"
        Me.cboAplicacion.Location = New System.Drawing.Point(17, 191)
        Me.cboAplicacion.Size = New System.Drawing.Size(406, 44)
        Me.cboAplicacion.TabIndex = 2
        Me.cboAplicacion.Desplegable = True
        '
        'txtDescripcion
        '
        Me.txtDescripcion.Name = "txtDescripcion"
        Me.txtDescripcion.Location = New System.Drawing.Point(17, 292)
        Me.txtDescripcion.Size = New System.Drawing.Size(406, 106)
        Me.txtDescripcion.TabIndex = 3
        Me.txtDescripcion.Multilinea = True
        '
        'btnCancelar
        '
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Location = New System.Drawing.Point(166, 523)
        Me.btnCancelar.Size = New System.Drawing.Size(89, 38)
        Me.btnCancelar.TabIndex = 4
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'btnGenerar
        '
        Me.btnGenerar.Name = "btnGenerar"
        Me.btnGenerar.Location = New System.Drawing.Point(262, 523)
        Me.btnGenerar.Size = New System.Drawing.Size(158, 38)
        Me.btnGenerar.TabIndex = 5
        Me.btnGenerar.Text = "Generar reporte"
        Me.btnGenerar.Estilo = BriveRex.BotonDialogo.Estilos.Principal
        Me.btnGenerar.Simbolo = BriveRex.Simbolo.Hoja
        Me.btnGenerar.ConIcono = True
        Me.btnGenerar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(396, 10)
        Me.btnX.Size = New System.Drawing.Size(30, 30)
        Me.btnX.TabIndex = 6
        Me.btnX.Estilo = BriveRex.BotonDialogo.Estilos.Icono
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        '
        'FrmReporte
        '
        Me.CancelButton = Me.btnCancelar
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(440, 573)
        Me.Controls.Add(Me.txtCliente)
        Me.Controls.Add(Me.txtCaso)
        Me.Controls.Add(Me.cboAplicacion)
        Me.Controls.Add(Me.txtDescripcion)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnGenerar)
        Me.Controls.Add(Me.btnX)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmReporte"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Reporte de error"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtCliente As BriveRex.CampoTexto
    Friend WithEvents txtCaso As BriveRex.CampoTexto
    Friend WithEvents cboAplicacion As BriveRex.CampoTexto
    Friend WithEvents txtDescripcion As BriveRex.CampoTexto
    Friend WithEvents btnCancelar As BriveRex.BotonDialogo
    Friend WithEvents btnGenerar As BriveRex.BotonDialogo
    Friend WithEvents btnX As BriveRex.BotonDialogo
End Class
