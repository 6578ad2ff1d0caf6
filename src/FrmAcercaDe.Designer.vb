<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmAcercaDe
    Inherits Global.BriveRex.DialogoClaro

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
        btnCopiar = New BotonDialogo()
        btnCerrar = New BotonDialogo()
        btnX = New BotonDialogo()
        SuspendLayout()
        ' 
        ' btnCopiar
        ' 
        btnCopiar.Name = "btnCopiar"
        btnCopiar.Location = New System.Drawing.Point(225, 570)
        btnCopiar.Size = New System.Drawing.Size(137, 38)
        btnCopiar.TabIndex = 0
        btnCopiar.Text = "Copiar datos"
        btnCopiar.ConIcono = True
        btnCopiar.Simbolo = Simbolo.Copiar
        btnCopiar.Fondo = System.Drawing.Color.FromArgb(CByte(248), CByte(250), CByte(251))
        ' 
        ' btnCerrar
        ' 
        btnCerrar.Name = "btnCerrar"
        btnCerrar.Location = New System.Drawing.Point(372, 570)
        btnCerrar.Size = New System.Drawing.Size(72, 38)
        btnCerrar.TabIndex = 1
        btnCerrar.Text = "Cerrar"
        btnCerrar.Estilo = BotonDialogo.Estilos.Principal
        btnCerrar.Fondo = System.Drawing.Color.FromArgb(CByte(248), CByte(250), CByte(251))
        btnCerrar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ' 
        ' btnX
        ' 
        btnX.Name = "btnX"
        btnX.Location = New System.Drawing.Point(420, 13)
        btnX.Size = New System.Drawing.Size(30, 30)
        btnX.TabIndex = 2
        btnX.Estilo = BotonDialogo.Estilos.Icono
        btnX.Simbolo = Simbolo.Cerrar
        btnX.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ' 
        ' FrmAcercaDe
        ' 
        CancelButton = btnCerrar
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        BackColor = System.Drawing.Color.FromArgb(CByte(58), CByte(72), CByte(80))
        ClientSize = New System.Drawing.Size(464, 620)
        Controls.Add(btnCopiar)
        Controls.Add(btnCerrar)
        Controls.Add(btnX)
        DoubleBuffered = True
        Font = New System.Drawing.Font("Segoe UI", 9.75F)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Name = "FrmAcercaDe"
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Text = "Acerca de"
        ResumeLayout(False)
    End Sub

    Friend WithEvents btnCopiar As BotonDialogo
    Friend WithEvents btnCerrar As BotonDialogo
    Friend WithEvents btnX As BotonDialogo

End Class
