<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmWifi
    Inherits DialogoClaro

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.txtIp = New BriveRex.CampoTexto()
        Me.btnConectar = New BriveRex.BotonDialogo()
        Me.btnCerrar = New BriveRex.BotonDialogo()
        Me.btnX = New BriveRex.BotonDialogo()
        Me.SuspendLayout()
        '
        'txtIp
        '
        Me.txtIp.Name = "txtIp"
        Me.txtIp.Location = New System.Drawing.Point(17, 114)
        Me.txtIp.Size = New System.Drawing.Size(309, 44)
        Me.txtIp.TabIndex = 0
        Me.txtIp.Mono = True
        '
        'btnConectar
        '
        Me.btnConectar.Name = "btnConectar"
        Me.btnConectar.Location = New System.Drawing.Point(331, 117)
        Me.btnConectar.Size = New System.Drawing.Size(89, 38)
        Me.btnConectar.TabIndex = 1
        Me.btnConectar.Text = "Conectar"
        Me.btnConectar.Estilo = BriveRex.BotonDialogo.Estilos.Principal
        '
        'btnCerrar
        '
        Me.btnCerrar.Name = "btnCerrar"
        Me.btnCerrar.Location = New System.Drawing.Point(348, 516)
        Me.btnCerrar.Size = New System.Drawing.Size(72, 38)
        Me.btnCerrar.TabIndex = 3
        Me.btnCerrar.Text = "Cerrar"
        Me.btnCerrar.Fondo = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.btnCerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'btnX
        '
        Me.btnX.Name = "btnX"
        Me.btnX.Location = New System.Drawing.Point(396, 10)
        Me.btnX.Size = New System.Drawing.Size(30, 30)
        Me.btnX.TabIndex = 4
        Me.btnX.Estilo = BriveRex.BotonDialogo.Estilos.Icono
        Me.btnX.Simbolo = BriveRex.Simbolo.Cerrar
        '
        'FrmWifi
        '
        Me.AcceptButton = Me.btnConectar
        Me.CancelButton = Me.btnCerrar
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(58, Byte), Integer), CType(CType(72, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(440, 566)
        Me.Controls.Add(Me.txtIp)
        Me.Controls.Add(Me.btnConectar)
        Me.Controls.Add(Me.btnCerrar)
        Me.Controls.Add(Me.btnX)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.Name = "FrmWifi"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Conectar por Wi-Fi"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtIp As CampoTexto
    Friend WithEvents btnConectar As BotonDialogo
    Friend WithEvents btnCerrar As BotonDialogo
    Friend WithEvents btnX As BotonDialogo
End Class
