<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmInstalar
    Inherits System.Windows.Forms.Form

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
        Me.btnCambiar = New BriveRex.BotonDialogo()
        Me.chkPerder = New BriveRex.Casilla()
        Me.chkAbrir = New BriveRex.Casilla()
        Me.chkOtros = New BriveRex.Casilla()
        Me.btnCancelar = New BriveRex.BotonDialogo()
        Me.btnInstalar = New BriveRex.BotonDialogo()
        Me.btnX = New BriveRex.BotonDialogo()
        Me.SuspendLayout()
        '
        'btnCambiar
        '
        Me.btnCambiar.Name = "btnCambiar"
        Me.btnCambiar.Location = New System.Drawing.Point(420, 120)
        Me.btnCambiar.Size = New System.Drawing.Size(86, 32)
        Me.btnCambiar.TabIndex = 0
        Me.btnCambiar.Text = "Cambiar…"
        Me.btnCambiar.Chico = True
        '
        'chkPerder
        '
        Me.chkPerder.Name = "chkPerder"
        Me.chkPerder.Location = New System.Drawing.Point(71, 240)
        Me.chkPerder.Size = New System.Drawing.Size(360, 22)
        Me.chkPerder.TabIndex = 1
        Me.chkPerder.Text = "Entiendo que se perderán los datos no enviados"
        Me.chkPerder.Fondo = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.chkPerder.Visible = False
        '
        'chkAbrir
        '
        Me.chkAbrir.Name = "chkAbrir"
        Me.chkAbrir.Location = New System.Drawing.Point(24, 450)
        Me.chkAbrir.Size = New System.Drawing.Size(260, 22)
        Me.chkAbrir.TabIndex = 2
        Me.chkAbrir.Text = "Abrir la aplicación al terminar"
        Me.chkAbrir.Checked = True
        '
        'chkOtros
        '
        Me.chkOtros.Name = "chkOtros"
        Me.chkOtros.Location = New System.Drawing.Point(24, 480)
        Me.chkOtros.Size = New System.Drawing.Size(400, 22)
        Me.chkOtros.TabIndex = 3
        Me.chkOtros.Text = "Instalar también en los otros equipos conectados"
        '
        'btnCancelar
        '
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Location = New System.Drawing.Point(600, 696)
        Me.btnCancelar.Size = New System.Drawing.Size(89, 38)
        Me.btnCancelar.TabIndex = 4
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'btnInstalar
        '
        Me.btnInstalar.Name = "btnInstalar"
        Me.btnInstalar.Location = New System.Drawing.Point(699, 696)
        Me.btnInstalar.Size = New System.Drawing.Size(137, 38)
        Me.btnInstalar.TabIndex = 5
        Me.btnInstalar.Text = "Instalar"
        Me.btnInstalar.Estilo = BriveRex.BotonDialogo.Estilos.Principal
        Me.btnInstalar.Simbolo = BriveRex.Simbolo.Traer
        Me.btnInstalar.ConIcono = True
        Me.btnInstalar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnInstalar.Enabled = False
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(812, 26)
        Me.btnX.Size = New System.Drawing.Size(30, 30)
        Me.btnX.TabIndex = 6
        Me.btnX.Estilo = BriveRex.BotonDialogo.Estilos.Icono
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        '
        'FrmInstalar
        '
        Me.CancelButton = Me.btnCancelar
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(860, 748)
        Me.Controls.Add(Me.btnCambiar)
        Me.Controls.Add(Me.chkPerder)
        Me.Controls.Add(Me.chkAbrir)
        Me.Controls.Add(Me.chkOtros)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnInstalar)
        Me.Controls.Add(Me.btnX)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmInstalar"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Instalar APK"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnCambiar As BotonDialogo
    Friend WithEvents chkPerder As Casilla
    Friend WithEvents chkAbrir As Casilla
    Friend WithEvents chkOtros As Casilla
    Friend WithEvents btnCancelar As BotonDialogo
    Friend WithEvents btnInstalar As BotonDialogo
    Friend WithEvents btnX As BotonDialogo
End Class
