<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPrincipal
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
        Me.components = New System.ComponentModel.Container()
        Me.pnlEncabezado = New System.Windows.Forms.Panel()
        Me.picIcono = New System.Windows.Forms.PictureBox()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.lblEmpresa = New System.Windows.Forms.Label()
        Me.pnlLateral = New System.Windows.Forms.Panel()
        Me.lblSoporte = New System.Windows.Forms.Label()
        Me.btnEquipos = New BriveRex.BotonBarra()
        Me.btnCarpeta = New BriveRex.BotonBarra()
        Me.btnWifi = New BriveRex.BotonBarra()
        Me.btnReiniciar = New BriveRex.BotonBarra()
        Me.lblPrograma = New System.Windows.Forms.Label()
        Me.btnConfigurar = New BriveRex.BotonBarra()
        Me.btnAyuda = New BriveRex.BotonBarra()
        Me.btnAcerca = New BriveRex.BotonBarra()
        Me.pnlCuerpo = New System.Windows.Forms.Panel()
        Me.pnlAutorizar = New BriveRex.PanelTarjeta()
        Me.chkAutorizar = New System.Windows.Forms.CheckBox()
        Me.lnkDetalle = New System.Windows.Forms.LinkLabel()
        Me.lblFirma = New System.Windows.Forms.Label()
        Me.lnkWeb = New System.Windows.Forms.LinkLabel()
        Me.lblSeccion = New System.Windows.Forms.Label()
        Me.lblResumen = New System.Windows.Forms.Label()
        Me.btnActualizar = New BriveRex.BotonBarra()
        Me.pnlLista = New System.Windows.Forms.Panel()
        Me.pnlBarra = New System.Windows.Forms.Panel()
        Me.lblPunto = New System.Windows.Forms.Label()
        Me.lblEstado = New System.Windows.Forms.Label()
        Me.lblCorreo = New System.Windows.Forms.Label()
        Me.lblCarpeta = New System.Windows.Forms.Label()
        Me.lblTelefono = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblListos = New System.Windows.Forms.Label()
        Me.lblVivo = New System.Windows.Forms.Label()
        Me.lblPuntoVivo = New System.Windows.Forms.Label()
        Me.pnlBuscador = New System.Windows.Forms.Panel()
        Me.txtBuscar = New System.Windows.Forms.TextBox()
        Me.pnlSegmentos = New System.Windows.Forms.Panel()
        Me.btnFiltroTodos = New BriveRex.BotonBarra()
        Me.btnFiltroUsb = New BriveRex.BotonBarra()
        Me.btnFiltroWifi = New BriveRex.BotonBarra()
        Me.pnlAutorizado = New System.Windows.Forms.Panel()
        Me.lnkVerDetalle = New System.Windows.Forms.LinkLabel()
        Me.picFirma = New System.Windows.Forms.PictureBox()
        Me.tmrActualizar = New System.Windows.Forms.Timer(Me.components)
        Me.pnlEncabezado.SuspendLayout()
        Me.pnlLateral.SuspendLayout()
        Me.pnlCuerpo.SuspendLayout()
        Me.pnlAutorizar.SuspendLayout()
        Me.pnlBuscador.SuspendLayout()
        Me.pnlSegmentos.SuspendLayout()
        Me.pnlAutorizado.SuspendLayout()
        Me.pnlBarra.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlEncabezado
        '
        Me.pnlEncabezado.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.pnlEncabezado.Controls.Add(Me.picIcono)
        Me.pnlEncabezado.Controls.Add(Me.lblTitulo)
        Me.pnlEncabezado.Controls.Add(Me.lblEmpresa)
        Me.pnlEncabezado.Location = New System.Drawing.Point(0, 0)
        Me.pnlEncabezado.Name = "pnlEncabezado"
        Me.pnlEncabezado.Size = New System.Drawing.Size(900, 60)
        Me.pnlEncabezado.TabIndex = 1
        '
        'picIcono
        '
        Me.picIcono.BackColor = System.Drawing.Color.Transparent
        Me.picIcono.Location = New System.Drawing.Point(18, 13)
        Me.picIcono.Name = "picIcono"
        Me.picIcono.Size = New System.Drawing.Size(34, 34)
        Me.picIcono.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picIcono.TabIndex = 2
        Me.picIcono.TabStop = False
        '
        'lblTitulo
        '
        Me.lblTitulo.Font = New System.Drawing.Font("Segoe UI", 11.5!, System.Drawing.FontStyle.Bold)
        Me.lblTitulo.ForeColor = System.Drawing.Color.White
        Me.lblTitulo.Location = New System.Drawing.Point(64, 10)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Size = New System.Drawing.Size(200, 22)
        Me.lblTitulo.TabIndex = 3
        Me.lblTitulo.Text = "Soporte Móvil"
        '
        'lblEmpresa
        '
        Me.lblEmpresa.Font = New System.Drawing.Font("Segoe UI", 8.5!)
        Me.lblEmpresa.ForeColor = System.Drawing.Color.FromArgb(CType(CType(217, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(243, Byte), Integer))
        Me.lblEmpresa.Location = New System.Drawing.Point(64, 32)
        Me.lblEmpresa.Name = "lblEmpresa"
        Me.lblEmpresa.Size = New System.Drawing.Size(200, 17)
        Me.lblEmpresa.TabIndex = 4
        Me.lblEmpresa.Text = "Contoso Tecnología"
        '
        'pnlLateral
        '
        Me.pnlLateral.BackColor = System.Drawing.Color.White
        Me.pnlLateral.Controls.Add(Me.lblSoporte)
        Me.pnlLateral.Controls.Add(Me.btnEquipos)
        Me.pnlLateral.Controls.Add(Me.btnCarpeta)
        Me.pnlLateral.Controls.Add(Me.btnWifi)
        Me.pnlLateral.Controls.Add(Me.btnReiniciar)
        Me.pnlLateral.Controls.Add(Me.lblPrograma)
        Me.pnlLateral.Controls.Add(Me.btnConfigurar)
        Me.pnlLateral.Controls.Add(Me.btnAyuda)
        Me.pnlLateral.Controls.Add(Me.btnAcerca)
        Me.pnlLateral.Controls.Add(Me.pnlCuerpo)
        Me.pnlLateral.Controls.Add(Me.pnlAutorizado)
        Me.pnlLateral.Controls.Add(Me.picFirma)
        Me.pnlLateral.Controls.Add(Me.lblFirma)
        Me.pnlLateral.Controls.Add(Me.lnkWeb)
        Me.pnlLateral.Location = New System.Drawing.Point(0, 60)
        Me.pnlLateral.Name = "pnlLateral"
        Me.pnlLateral.Size = New System.Drawing.Size(224, 560)
        Me.pnlLateral.TabIndex = 6
        '
        'lblSoporte
        '
        Me.lblSoporte.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblSoporte.ForeColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblSoporte.Location = New System.Drawing.Point(24, 16)
        Me.lblSoporte.Name = "lblSoporte"
        Me.lblSoporte.Size = New System.Drawing.Size(180, 18)
        Me.lblSoporte.TabIndex = 0
        Me.lblSoporte.Text = "SOPORTE"
        '
        'btnEquipos
        '
        Me.btnEquipos.Activo = True
        Me.btnEquipos.Location = New System.Drawing.Point(12, 38)
        Me.btnEquipos.Name = "btnEquipos"
        Me.btnEquipos.Simbolo = BriveRex.Simbolo.Telefono
        Me.btnEquipos.Size = New System.Drawing.Size(200, 40)
        Me.btnEquipos.TabIndex = 1
        Me.btnEquipos.TabStop = False
        Me.btnEquipos.Text = "Equipos"
        '
        'btnCarpeta
        '
        Me.btnCarpeta.Location = New System.Drawing.Point(12, 80)
        Me.btnCarpeta.Name = "btnCarpeta"
        Me.btnCarpeta.Simbolo = BriveRex.Simbolo.Carpeta
        Me.btnCarpeta.Size = New System.Drawing.Size(200, 40)
        Me.btnCarpeta.TabIndex = 2
        Me.btnCarpeta.Text = "Capturas y reportes"
        '
        'btnWifi
        '
        Me.btnWifi.Location = New System.Drawing.Point(12, 122)
        Me.btnWifi.Name = "btnWifi"
        Me.btnWifi.Simbolo = BriveRex.Simbolo.Wifi
        Me.btnWifi.Size = New System.Drawing.Size(200, 40)
        Me.btnWifi.TabIndex = 3
        Me.btnWifi.Text = "Conectar por IP"
        '
        'btnReiniciar
        '
        Me.btnReiniciar.Location = New System.Drawing.Point(12, 164)
        Me.btnReiniciar.Name = "btnReiniciar"
        Me.btnReiniciar.Simbolo = BriveRex.Simbolo.Enchufe
        Me.btnReiniciar.Size = New System.Drawing.Size(200, 40)
        Me.btnReiniciar.TabIndex = 4
        Me.btnReiniciar.Text = "Reiniciar conexión"
        '
        'lblPrograma
        '
        Me.lblPrograma.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblPrograma.ForeColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblPrograma.Location = New System.Drawing.Point(24, 218)
        Me.lblPrograma.Name = "lblPrograma"
        Me.lblPrograma.Size = New System.Drawing.Size(180, 18)
        Me.lblPrograma.TabIndex = 5
        Me.lblPrograma.Text = "PROGRAMA"
        '
        'btnConfigurar
        '
        Me.btnConfigurar.Location = New System.Drawing.Point(12, 240)
        Me.btnConfigurar.Name = "btnConfigurar"
        Me.btnConfigurar.Simbolo = BriveRex.Simbolo.Ajustes
        Me.btnConfigurar.Size = New System.Drawing.Size(200, 40)
        Me.btnConfigurar.TabIndex = 6
        Me.btnConfigurar.Text = "Configurar"
        '
        'btnAyuda
        '
        Me.btnAyuda.Location = New System.Drawing.Point(12, 282)
        Me.btnAyuda.Name = "btnAyuda"
        Me.btnAyuda.Simbolo = BriveRex.Simbolo.Pregunta
        Me.btnAyuda.Size = New System.Drawing.Size(200, 40)
        Me.btnAyuda.TabIndex = 7
        Me.btnAyuda.Text = "Ayuda"
        '
        'btnAcerca
        '
        Me.btnAcerca.Location = New System.Drawing.Point(12, 324)
        Me.btnAcerca.Name = "btnAcerca"
        Me.btnAcerca.Simbolo = BriveRex.Simbolo.Informacion
        Me.btnAcerca.Size = New System.Drawing.Size(200, 40)
        Me.btnAcerca.TabIndex = 8
        Me.btnAcerca.Text = "Acerca de"
        '
        'pnlCuerpo
        '
        Me.pnlCuerpo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnlCuerpo.Controls.Add(Me.pnlAutorizar)
        Me.pnlCuerpo.Location = New System.Drawing.Point(12, 392)
        Me.pnlCuerpo.Name = "pnlCuerpo"
        Me.pnlCuerpo.Size = New System.Drawing.Size(200, 96)
        Me.pnlCuerpo.TabIndex = 9
        '
        'pnlAutorizar
        '
        Me.pnlAutorizar.Controls.Add(Me.chkAutorizar)
        Me.pnlAutorizar.Controls.Add(Me.lnkDetalle)
        Me.pnlAutorizar.Location = New System.Drawing.Point(0, 0)
        Me.pnlAutorizar.Name = "pnlAutorizar"
        Me.pnlAutorizar.Size = New System.Drawing.Size(200, 96)
        Me.pnlAutorizar.TabIndex = 0
        Me.pnlAutorizar.Visible = False
        '
        'chkAutorizar
        '
        Me.chkAutorizar.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkAutorizar.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.chkAutorizar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(42, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.chkAutorizar.Location = New System.Drawing.Point(12, 10)
        Me.chkAutorizar.Name = "chkAutorizar"
        Me.chkAutorizar.Size = New System.Drawing.Size(178, 50)
        Me.chkAutorizar.TabIndex = 0
        Me.chkAutorizar.Text = "Autorizo el soporte en los equipos conectados"
        Me.chkAutorizar.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'lnkDetalle
        '
        Me.lnkDetalle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lnkDetalle.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkDetalle.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.lnkDetalle.Location = New System.Drawing.Point(28, 66)
        Me.lnkDetalle.Name = "lnkDetalle"
        Me.lnkDetalle.Size = New System.Drawing.Size(120, 20)
        Me.lnkDetalle.TabIndex = 1
        Me.lnkDetalle.TabStop = True
        Me.lnkDetalle.Text = "Ver detalle"
        Me.lnkDetalle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFirma
        '
        Me.lblFirma.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblFirma.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblFirma.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.lblFirma.Location = New System.Drawing.Point(18, 506)
        Me.lblFirma.Name = "lblFirma"
        Me.lblFirma.Size = New System.Drawing.Size(190, 18)
        Me.lblFirma.TabIndex = 10
        Me.lblFirma.Text = "Soporte Contoso"
        '
        'lnkWeb
        '
        Me.lnkWeb.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkWeb.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lnkWeb.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkWeb.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.lnkWeb.Location = New System.Drawing.Point(18, 526)
        Me.lnkWeb.Name = "lnkWeb"
        Me.lnkWeb.Size = New System.Drawing.Size(190, 18)
        Me.lnkWeb.TabIndex = 11
        Me.lnkWeb.TabStop = True
        Me.lnkWeb.Text = "contoso.example"
        Me.lnkWeb.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSeccion
        '
        Me.lblSeccion.Font = New System.Drawing.Font("Segoe UI Semibold", 17.25!)
        Me.lblSeccion.ForeColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(42, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.lblSeccion.Location = New System.Drawing.Point(252, 80)
        Me.lblSeccion.Name = "lblSeccion"
        Me.lblSeccion.Size = New System.Drawing.Size(300, 32)
        Me.lblSeccion.TabIndex = 7
        Me.lblSeccion.Text = "Equipos"
        '
        'lblResumen
        '
        Me.lblResumen.AutoEllipsis = True
        Me.lblResumen.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblResumen.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.lblResumen.Location = New System.Drawing.Point(252, 112)
        Me.lblResumen.Name = "lblResumen"
        Me.lblResumen.Size = New System.Drawing.Size(460, 20)
        Me.lblResumen.TabIndex = 8
        Me.lblResumen.Text = "Buscando equipos..."
        '
        'btnActualizar
        '
        Me.btnActualizar.Borde = True
        Me.btnActualizar.Location = New System.Drawing.Point(748, 94)
        Me.btnActualizar.Name = "btnActualizar"
        Me.btnActualizar.Simbolo = BriveRex.Simbolo.Actualizar
        Me.btnActualizar.Size = New System.Drawing.Size(124, 38)
        Me.btnActualizar.TabIndex = 9
        Me.btnActualizar.Text = "Actualizar"
        '
        'pnlLista
        '
        Me.pnlLista.AutoScroll = True
        Me.pnlLista.Location = New System.Drawing.Point(224, 148)
        Me.pnlLista.Name = "pnlLista"
        Me.pnlLista.Size = New System.Drawing.Size(676, 436)
        Me.pnlLista.TabIndex = 10
        '
        'pnlBarra
        '
        Me.pnlBarra.BackColor = System.Drawing.Color.White
        Me.pnlBarra.Controls.Add(Me.lblPunto)
        Me.pnlBarra.Controls.Add(Me.lblEstado)
        Me.pnlBarra.Controls.Add(Me.lblCorreo)
        Me.pnlBarra.Controls.Add(Me.lblCarpeta)
        Me.pnlBarra.Controls.Add(Me.lblTelefono)
        Me.pnlBarra.Controls.Add(Me.lblVersion)
        Me.pnlBarra.Location = New System.Drawing.Point(0, 620)
        Me.pnlBarra.Name = "pnlBarra"
        Me.pnlBarra.Size = New System.Drawing.Size(900, 36)
        Me.pnlBarra.TabIndex = 11
        '
        'lblPunto
        '
        Me.lblPunto.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblPunto.ForeColor = System.Drawing.Color.DimGray
        Me.lblPunto.Location = New System.Drawing.Point(14, 1)
        Me.lblPunto.Name = "lblPunto"
        Me.lblPunto.Size = New System.Drawing.Size(16, 35)
        Me.lblPunto.TabIndex = 0
        Me.lblPunto.Text = "●"
        Me.lblPunto.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblEstado
        '
        Me.lblEstado.AutoEllipsis = True
        Me.lblEstado.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.lblEstado.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.lblEstado.Location = New System.Drawing.Point(30, 1)
        Me.lblEstado.Name = "lblEstado"
        Me.lblEstado.Size = New System.Drawing.Size(400, 35)
        Me.lblEstado.TabIndex = 1
        Me.lblEstado.Text = "Buscando equipos..."
        Me.lblEstado.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCorreo
        '
        Me.lblCorreo.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.lblCorreo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblCorreo.Location = New System.Drawing.Point(652, 1)
        Me.lblCorreo.Name = "lblCorreo"
        Me.lblCorreo.Size = New System.Drawing.Size(230, 35)
        Me.lblCorreo.TabIndex = 2
        Me.lblCorreo.Text = "informatica@contoso.example"
        Me.lblCorreo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCorreo.Visible = False
        '
        'lblCarpeta
        '
        Me.lblCarpeta.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.lblCarpeta.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.lblCarpeta.Location = New System.Drawing.Point(300, 1)
        Me.lblCarpeta.Name = "lblCarpeta"
        Me.lblCarpeta.Size = New System.Drawing.Size(330, 35)
        Me.lblCarpeta.TabIndex = 3
        Me.lblCarpeta.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTelefono
        '
        Me.lblTelefono.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.lblTelefono.ForeColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblTelefono.Location = New System.Drawing.Point(560, 1)
        Me.lblTelefono.Name = "lblTelefono"
        Me.lblTelefono.Size = New System.Drawing.Size(120, 35)
        Me.lblTelefono.TabIndex = 4
        Me.lblTelefono.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblVersion
        '
        Me.lblVersion.Font = New System.Drawing.Font("Segoe UI", 9.25!)
        Me.lblVersion.ForeColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblVersion.Location = New System.Drawing.Point(690, 1)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(110, 35)
        Me.lblVersion.TabIndex = 5
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblListos
        '
        Me.lblListos.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblListos.ForeColor = System.Drawing.Color.FromArgb(CType(CType(27, Byte), Integer), CType(CType(127, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.lblListos.Location = New System.Drawing.Point(252, 112)
        Me.lblListos.Name = "lblListos"
        Me.lblListos.Size = New System.Drawing.Size(90, 20)
        Me.lblListos.TabIndex = 12
        Me.lblListos.Text = "5 listos"
        '
        'lblVivo
        '
        Me.lblVivo.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblVivo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(85, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.lblVivo.Location = New System.Drawing.Point(600, 100)
        Me.lblVivo.Name = "lblVivo"
        Me.lblVivo.Size = New System.Drawing.Size(220, 20)
        Me.lblVivo.TabIndex = 15
        Me.lblVivo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPuntoVivo
        '
        Me.lblPuntoVivo.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.lblPuntoVivo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(160, Byte), Integer), CType(CType(71, Byte), Integer))
        Me.lblPuntoVivo.Location = New System.Drawing.Point(584, 98)
        Me.lblPuntoVivo.Name = "lblPuntoVivo"
        Me.lblPuntoVivo.Size = New System.Drawing.Size(14, 24)
        Me.lblPuntoVivo.TabIndex = 14
        Me.lblPuntoVivo.Text = "●"
        Me.lblPuntoVivo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlBuscador
        '
        Me.pnlBuscador.Controls.Add(Me.txtBuscar)
        Me.pnlBuscador.Location = New System.Drawing.Point(252, 148)
        Me.pnlBuscador.Name = "pnlBuscador"
        Me.pnlBuscador.Size = New System.Drawing.Size(300, 36)
        Me.pnlBuscador.TabIndex = 16
        '
        'txtBuscar
        '
        Me.txtBuscar.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtBuscar.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtBuscar.Location = New System.Drawing.Point(36, 9)
        Me.txtBuscar.Name = "txtBuscar"
        Me.txtBuscar.Size = New System.Drawing.Size(252, 20)
        Me.txtBuscar.TabIndex = 0
        '
        'pnlSegmentos
        '
        Me.pnlSegmentos.Controls.Add(Me.btnFiltroTodos)
        Me.pnlSegmentos.Controls.Add(Me.btnFiltroUsb)
        Me.pnlSegmentos.Controls.Add(Me.btnFiltroWifi)
        Me.pnlSegmentos.Location = New System.Drawing.Point(566, 147)
        Me.pnlSegmentos.Name = "pnlSegmentos"
        Me.pnlSegmentos.Size = New System.Drawing.Size(330, 38)
        Me.pnlSegmentos.TabIndex = 17
        '
        'btnFiltroTodos
        '
        Me.btnFiltroTodos.Location = New System.Drawing.Point(3, 3)
        Me.btnFiltroTodos.Name = "btnFiltroTodos"
        Me.btnFiltroTodos.Segmento = True
        Me.btnFiltroTodos.SinIcono = True
        Me.btnFiltroTodos.Size = New System.Drawing.Size(92, 32)
        Me.btnFiltroTodos.TabIndex = 0
        Me.btnFiltroTodos.TabStop = False
        Me.btnFiltroTodos.Text = "Todos"
        '
        'btnFiltroUsb
        '
        Me.btnFiltroUsb.Location = New System.Drawing.Point(97, 3)
        Me.btnFiltroUsb.Name = "btnFiltroUsb"
        Me.btnFiltroUsb.Segmento = True
        Me.btnFiltroUsb.Simbolo = BriveRex.Simbolo.Usb
        Me.btnFiltroUsb.Size = New System.Drawing.Size(104, 32)
        Me.btnFiltroUsb.TabIndex = 1
        Me.btnFiltroUsb.TabStop = False
        Me.btnFiltroUsb.Text = "USB"
        '
        'btnFiltroWifi
        '
        Me.btnFiltroWifi.Location = New System.Drawing.Point(203, 3)
        Me.btnFiltroWifi.Name = "btnFiltroWifi"
        Me.btnFiltroWifi.Segmento = True
        Me.btnFiltroWifi.Simbolo = BriveRex.Simbolo.Wifi
        Me.btnFiltroWifi.Size = New System.Drawing.Size(118, 32)
        Me.btnFiltroWifi.TabIndex = 2
        Me.btnFiltroWifi.TabStop = False
        Me.btnFiltroWifi.Text = "Wi-Fi"
        '
        'pnlAutorizado
        '
        Me.pnlAutorizado.Controls.Add(Me.lnkVerDetalle)
        Me.pnlAutorizado.Location = New System.Drawing.Point(12, 392)
        Me.pnlAutorizado.Name = "pnlAutorizado"
        Me.pnlAutorizado.Size = New System.Drawing.Size(200, 120)
        Me.pnlAutorizado.TabIndex = 18
        Me.pnlAutorizado.Visible = False
        '
        'lnkVerDetalle
        '
        Me.lnkVerDetalle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lnkVerDetalle.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkVerDetalle.LinkColor = System.Drawing.Color.FromArgb(CType(CType(27, Byte), Integer), CType(CType(127, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.lnkVerDetalle.Location = New System.Drawing.Point(12, 88)
        Me.lnkVerDetalle.Name = "lnkVerDetalle"
        Me.lnkVerDetalle.Size = New System.Drawing.Size(100, 20)
        Me.lnkVerDetalle.TabIndex = 0
        Me.lnkVerDetalle.TabStop = True
        Me.lnkVerDetalle.Text = "Ver detalle"
        '
        'picFirma
        '
        Me.picFirma.BackColor = System.Drawing.Color.Transparent
        Me.picFirma.Location = New System.Drawing.Point(18, 502)
        Me.picFirma.Name = "picFirma"
        Me.picFirma.Size = New System.Drawing.Size(26, 26)
        Me.picFirma.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picFirma.TabIndex = 19
        Me.picFirma.TabStop = False
        '
        'FrmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1392, 832)
        Me.Controls.Add(Me.pnlEncabezado)
        Me.Controls.Add(Me.pnlLateral)
        Me.Controls.Add(Me.lblSeccion)
        Me.Controls.Add(Me.lblListos)
        Me.Controls.Add(Me.lblResumen)
        Me.Controls.Add(Me.lblPuntoVivo)
        Me.Controls.Add(Me.lblVivo)
        Me.Controls.Add(Me.btnActualizar)
        Me.Controls.Add(Me.pnlBuscador)
        Me.Controls.Add(Me.pnlSegmentos)
        Me.Controls.Add(Me.pnlLista)
        Me.Controls.Add(Me.pnlBarra)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "FrmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Soporte Móvil Contoso"
        Me.pnlEncabezado.ResumeLayout(False)
        Me.pnlLateral.ResumeLayout(False)
        Me.pnlCuerpo.ResumeLayout(False)
        Me.pnlAutorizar.ResumeLayout(False)
        Me.pnlBuscador.ResumeLayout(False)
        Me.pnlBuscador.PerformLayout()
        Me.pnlSegmentos.ResumeLayout(False)
        Me.pnlAutorizado.ResumeLayout(False)
        Me.pnlBarra.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblCarpeta As Label
    Friend WithEvents lblTelefono As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblListos As Label
    Friend WithEvents lblVivo As Label
    Friend WithEvents lblPuntoVivo As Label
    Friend WithEvents pnlBuscador As Panel
    Friend WithEvents txtBuscar As TextBox
    Friend WithEvents pnlSegmentos As Panel
    Friend WithEvents btnFiltroTodos As BotonBarra
    Friend WithEvents btnFiltroUsb As BotonBarra
    Friend WithEvents btnFiltroWifi As BotonBarra
    Friend WithEvents pnlAutorizado As Panel
    Friend WithEvents lnkVerDetalle As LinkLabel
    Friend WithEvents picFirma As PictureBox
    Friend WithEvents pnlEncabezado As System.Windows.Forms.Panel
    Friend WithEvents picIcono As PictureBox
    Friend WithEvents lblTitulo As Label
    Friend WithEvents lblEmpresa As Label
    Friend WithEvents lnkWeb As LinkLabel
    Friend WithEvents pnlCuerpo As Panel
    Friend WithEvents pnlLista As Panel
    Friend WithEvents pnlAutorizar As PanelTarjeta
    Friend WithEvents chkAutorizar As CheckBox
    Friend WithEvents lnkDetalle As LinkLabel
    Friend WithEvents tmrActualizar As System.Windows.Forms.Timer
    Friend WithEvents pnlBarra As Panel
    Friend WithEvents lblPunto As Label
    Friend WithEvents lblEstado As Label
    Friend WithEvents lblCorreo As Label
    Friend WithEvents btnWifi As BotonBarra
    Friend WithEvents btnReiniciar As BotonBarra
    Friend WithEvents btnConfigurar As BotonBarra
    Friend WithEvents btnAyuda As BotonBarra
    Friend WithEvents btnAcerca As BotonBarra
    Friend WithEvents pnlLateral As Panel
    Friend WithEvents lblSoporte As Label
    Friend WithEvents lblPrograma As Label
    Friend WithEvents btnEquipos As BotonBarra
    Friend WithEvents btnCarpeta As BotonBarra
    Friend WithEvents lblFirma As Label
    Friend WithEvents lblSeccion As Label
    Friend WithEvents lblResumen As Label
    Friend WithEvents btnActualizar As BotonBarra
End Class
