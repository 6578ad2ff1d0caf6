<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmAyuda
    Inherits DialogoClaro

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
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

    Friend WithEvents btnAnterior As BotonDialogo
    Friend WithEvents btnSiguiente As BotonDialogo
    Friend WithEvents btnX As BotonDialogo
    Friend WithEvents tmrEstado As System.Windows.Forms.Timer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnAnterior = New BriveRex.BotonDialogo()
        Me.btnSiguiente = New BriveRex.BotonDialogo()
        Me.btnX = New BriveRex.BotonDialogo()
        Me.tmrEstado = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnAnterior
        '
        Me.btnAnterior.Name = "btnAnterior"
        Me.btnAnterior.Location = New System.Drawing.Point(624, 722)
        Me.btnAnterior.Size = New System.Drawing.Size(85, 38)
        Me.btnAnterior.TabIndex = 0
        Me.btnAnterior.Text = "Anterior"
        Me.btnAnterior.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        '
        'btnSiguiente
        '
        Me.btnSiguiente.Name = "btnSiguiente"
        Me.btnSiguiente.Location = New System.Drawing.Point(749, 722)
        Me.btnSiguiente.Size = New System.Drawing.Size(91, 38)
        Me.btnSiguiente.TabIndex = 1
        Me.btnSiguiente.Text = "Siguiente"
        Me.btnSiguiente.Estilo = BriveRex.BotonDialogo.Estilos.Principal
        Me.btnSiguiente.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(816, 23)
        Me.btnX.Size = New System.Drawing.Size(30, 30)
        Me.btnX.TabIndex = 2
        Me.btnX.Estilo = BriveRex.BotonDialogo.Estilos.Icono
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        Me.btnX.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'tmrEstado
        '
        Me.tmrEstado.Interval = 4000
        '
        'FrmAyuda
        '
        Me.CancelButton = Me.btnX
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(860, 772)
        Me.Controls.Add(Me.btnAnterior)
        Me.Controls.Add(Me.btnSiguiente)
        Me.Controls.Add(Me.btnX)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmAyuda"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Ayuda"
        Me.ResumeLayout(False)

    End Sub
End Class
