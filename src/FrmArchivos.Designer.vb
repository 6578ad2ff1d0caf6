<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmArchivos
    Inherits System.Windows.Forms.Form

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
        components = New System.ComponentModel.Container()
        pnlTitulo = New Panel With {.Name = "pnlTitulo", .Dock = DockStyle.Top, .Size = New Size(898, 60), .BackColor = Colores.Azul}
        lblTitulo = New Label With {.Name = "lblTitulo", .Location = New Point(18, 8), .Size = New Size(780, 26), .Text = "Archivos del equipo",
            .ForeColor = Color.White, .Font = New Font("Segoe UI", 11.5F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
        lblSubtitulo = New Label With {.Name = "lblSubtitulo", .Location = New Point(18, 33), .Size = New Size(780, 20),
            .ForeColor = Color.FromArgb(217, 235, 243), .Font = New Font("Segoe UI", 8.5F)}
        btnCerrar = New BotonIcono With {.Name = "btnCerrar", .Location = New Point(852, 0), .Size = New Size(46, 60),
            .Simbolo = Simbolo.Cerrar, .EsCerrar = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        pnlBarra = New Panel With {.Name = "pnlBarra", .Dock = DockStyle.Top, .Size = New Size(898, 104), .BackColor = Color.White}
        btnTraer = New BotonBarra With {.Name = "btnTraer", .Location = New Point(16, 12), .Size = New Size(146, 34), .Text = "Traer a la PC", .Simbolo = Simbolo.Traer, .Principal = True}
        btnEnviar = New BotonBarra With {.Name = "btnEnviar", .Location = New Point(168, 12), .Size = New Size(176, 34), .Text = "Enviar al equipo", .Simbolo = Simbolo.Enviar, .Borde = True}
        btnCarpeta = New BotonBarra With {.Name = "btnCarpeta", .Location = New Point(350, 12), .Size = New Size(164, 34), .Text = "Nueva carpeta", .Simbolo = Simbolo.CarpetaMas, .Borde = True}
        btnRenombrar = New BotonBarra With {.Name = "btnRenombrar", .Location = New Point(520, 12), .Size = New Size(140, 34), .Text = "Renombrar", .Simbolo = Simbolo.Lapiz, .Borde = True}
        btnCopiar = New BotonBarra With {.Name = "btnCopiar", .Location = New Point(666, 12), .Size = New Size(100, 34), .Text = "Copiar", .Simbolo = Simbolo.Copiar, .Borde = True}
        btnEliminar = New BotonBarra With {.Name = "btnEliminar", .Location = New Point(772, 12), .Size = New Size(112, 34), .Text = "Eliminar", .Simbolo = Simbolo.Basura, .Borde = True}
        btnSubir = New BotonBarra With {.Name = "btnSubir", .Location = New Point(16, 60), .Size = New Size(40, 34), .Simbolo = Simbolo.Arriba, .Borde = True, .SoloIcono = True}
        btnActualizar = New BotonBarra With {.Name = "btnActualizar", .Location = New Point(62, 60), .Size = New Size(40, 34), .Simbolo = Simbolo.Actualizar, .Borde = True, .SoloIcono = True}
        txtRuta = New CajaTexto With {.Name = "txtRuta", .Location = New Point(106, 57), .Size = New Size(780, 40), .SoloLectura = True,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        lstArchivos = New ListView With {.Name = "lstArchivos", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
            .BorderStyle = BorderStyle.None, .HeaderStyle = ColumnHeaderStyle.Nonclickable, .HideSelection = False, .ForeColor = Colores.Texto}
        lstArchivos.Columns.Add("Nombre", 540)
        lstArchivos.Columns.Add("Tamaño", 130, HorizontalAlignment.Right)
        lstArchivos.Columns.Add("Modificado", 190)
        lblEstado = New Label With {.Name = "lblEstado", .Dock = DockStyle.Bottom, .Height = 32, .BackColor = Colores.Cabecera,
            .ForeColor = Colores.Texto2, .Padding = New Padding(16, 0, 0, 0), .TextAlign = ContentAlignment.MiddleLeft}
        tipAyuda = New ToolTip(components)
        tipAyuda.SetToolTip(btnSubir, "Subir a la carpeta de arriba")
        tipAyuda.SetToolTip(btnActualizar, "Volver a leer la carpeta")
        pnlTitulo.Controls.AddRange({lblTitulo, lblSubtitulo, btnCerrar})
        pnlBarra.Controls.AddRange({btnTraer, btnEnviar, btnCarpeta, btnRenombrar, btnCopiar, btnEliminar, btnSubir, btnActualizar, txtRuta})
        Controls.AddRange({lstArchivos, lblEstado, pnlBarra, pnlTitulo})
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Colores.Azul
        ClientSize = New Size(900, 620)
        Font = New Font("Segoe UI", 9.75F)
        FormBorderStyle = FormBorderStyle.None
        Padding = New Padding(1)
        Name = "FrmArchivos"
        StartPosition = FormStartPosition.CenterScreen
    End Sub
    Friend WithEvents pnlTitulo As Panel
    Friend WithEvents lblTitulo As Label
    Friend WithEvents lblSubtitulo As Label
    Friend WithEvents btnCerrar As BotonIcono
    Friend WithEvents pnlBarra As Panel
    Friend WithEvents btnTraer As BotonBarra
    Friend WithEvents btnEnviar As BotonBarra
    Friend WithEvents btnCarpeta As BotonBarra
    Friend WithEvents btnRenombrar As BotonBarra
    Friend WithEvents btnCopiar As BotonBarra
    Friend WithEvents btnEliminar As BotonBarra
    Friend WithEvents btnSubir As BotonBarra
    Friend WithEvents btnActualizar As BotonBarra
    Friend WithEvents txtRuta As CajaTexto
    Friend WithEvents lstArchivos As ListView
    Friend WithEvents lblEstado As Label
    Friend WithEvents tipAyuda As ToolTip
End Class
