Partial Class FrmConfigurar
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblCliente = New Label()
        txtCliente = New TextBox()
        pnlTitulo = New Panel()
        picIcono = New PictureBox()
        lblTitulo = New Label()
        lblSubtitulo = New Label()
        lblVersion = New Label()
        btnCerrar = New BotonIcono()
        pnlSecciones = New Panel()
        btnVideo = New BotonBarra()
        btnAudio = New BotonBarra()
        btnGrabacion = New BotonBarra()
        btnEquipo = New BotonBarra()
        btnGeneral = New BotonBarra()
        btnAplicaciones = New BotonBarra()
        btnRemoto = New BotonBarra()
        pagVideo = New Panel()
        pagAudio = New Panel()
        pagGrabacion = New Panel()
        pagEquipo = New Panel()
        pagGeneral = New Panel()
        pagAplicaciones = New Panel()
        pagRemoto = New Panel()
        lblSeccionVideo = New Label()
        lblSeccionAudio = New Label()
        lblSeccionGrabacion = New Label()
        lblSeccionEquipo = New Label()
        lblSeccionGeneral = New Label()
        lblSeccionAplicaciones = New Label()
        pnlFichaVideo = New Panel()
        pnlFichaAudio = New Panel()
        pnlFichaGrabacion = New Panel()
        pnlFichaEquipo = New Panel()
        pnlFichaGeneral = New Panel()
        pnlFichaAplicaciones = New Panel()
        lblPerfil = New Label()
        lblPerfilNota = New Label()
        cboPerfil = New ComboBox()
        lblResolucion = New Label()
        cboResolucion = New ComboBox()
        lblBitrate = New Label()
        cboBitrate = New ComboBox()
        lblCuadros = New Label()
        cboCuadros = New ComboBox()
        lblVideoCodec = New Label()
        lblVideoCodecNota = New Label()
        cboVideoCodec = New ComboBox()
        chkEscuchar = New CheckBox()
        lblAudioOrigen = New Label()
        cboAudioOrigen = New ComboBox()
        lblAudioCodec = New Label()
        cboAudioCodec = New ComboBox()
        lblAudioBitrate = New Label()
        cboAudioBitrate = New ComboBox()
        lblFormato = New Label()
        cboFormato = New ComboBox()
        chkGrabarAudio = New CheckBox()
        chkMostrar = New CheckBox()
        chkPortapapeles = New CheckBox()
        chkDespierto = New CheckBox()
        chkToques = New CheckBox()
        chkApagar = New CheckBox()
        chkApagarAlCerrar = New CheckBox()
        chkSoloVer = New CheckBox()
        lblCarpeta = New Label()
        txtCarpeta = New TextBox()
        btnCambiar = New BotonBarra()
        chkPorEquipo = New CheckBox()
        lblPorEquipo = New Label()
        lblActualizar = New Label()
        cboActualizar = New ComboBox()
        lblConservar = New Label()
        lblConservarNota = New Label()
        cboConservar = New ComboBox()
        chkConWindows = New CheckBox()
        chkOculto = New CheckBox()
        btnExportar = New BotonBarra()
        btnImportar = New BotonBarra()
        lstAplicaciones = New ListBox()
        lblNombre = New Label()
        txtNombre = New TextBox()
        lblPaquete = New Label()
        txtPaquete = New TextBox()
        btnAgregar = New BotonBarra()
        btnQuitar = New BotonBarra()
        pnlPie = New Panel()
        btnRestablecer = New BotonBarra()
        btnCancelar = New BotonBarra()
        btnGuardar = New Button()
        CType(picIcono, ComponentModel.ISupportInitialize).BeginInit()
        pnlTitulo.SuspendLayout()
        pnlSecciones.SuspendLayout()
        pagVideo.SuspendLayout()
        pagAudio.SuspendLayout()
        pagGrabacion.SuspendLayout()
        pagEquipo.SuspendLayout()
        pagGeneral.SuspendLayout()
        pagAplicaciones.SuspendLayout()
        pagRemoto.SuspendLayout()
        pnlFichaVideo.SuspendLayout()
        pnlFichaAudio.SuspendLayout()
        pnlFichaGrabacion.SuspendLayout()
        pnlFichaEquipo.SuspendLayout()
        pnlFichaGeneral.SuspendLayout()
        pnlFichaAplicaciones.SuspendLayout()
        pnlPie.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlTitulo
        ' 
        pnlTitulo.Name = "pnlTitulo"
        pnlTitulo.Location = New Point(1, 1)
        pnlTitulo.Size = New Size(778, 60)
        pnlTitulo.BackColor = Color.FromArgb(0, 124, 176)
        ' 
        ' picIcono
        ' 
        picIcono.Name = "picIcono"
        picIcono.Location = New Point(18, 13)
        picIcono.Size = New Size(34, 34)
        picIcono.BackColor = Color.Transparent
        picIcono.SizeMode = PictureBoxSizeMode.Zoom
        picIcono.TabStop = False
        ' 
        ' lblTitulo
        ' 
        lblTitulo.Name = "lblTitulo"
        lblTitulo.Location = New Point(64, 8)
        lblTitulo.Size = New Size(460, 26)
        lblTitulo.Text = "Configurar"
        lblTitulo.ForeColor = Color.White
        lblTitulo.TextAlign = ContentAlignment.MiddleLeft
        lblTitulo.Font = New Font("Segoe UI", 11.5F, FontStyle.Bold)
        ' 
        ' lblSubtitulo
        ' 
        lblSubtitulo.Name = "lblSubtitulo"
        lblSubtitulo.Location = New Point(64, 33)
        lblSubtitulo.Size = New Size(460, 20)
        lblSubtitulo.Text = "Soporte Móvil · Ejemplo Sistemas"
        lblSubtitulo.ForeColor = Color.FromArgb(217, 235, 243)
        lblSubtitulo.Font = New Font("Segoe UI", 8.5F)
        ' 
        ' lblVersion
        ' 
        lblVersion.Name = "lblVersion"
        lblVersion.Location = New Point(530, 0)
        lblVersion.Size = New Size(190, 60)
        lblVersion.ForeColor = Color.FromArgb(217, 235, 243)
        lblVersion.TextAlign = ContentAlignment.MiddleRight
        lblVersion.Font = New Font("Segoe UI", 8.5F)
        ' 
        ' btnCerrar
        ' 
        btnCerrar.Name = "btnCerrar"
        btnCerrar.Location = New Point(732, 0)
        btnCerrar.Size = New Size(46, 60)
        btnCerrar.Simbolo = Simbolo.Cerrar
        btnCerrar.EsCerrar = True
        ' 
        ' pnlSecciones
        ' 
        pnlSecciones.Name = "pnlSecciones"
        pnlSecciones.Location = New Point(1, 61)
        pnlSecciones.Size = New Size(210, 456)
        pnlSecciones.BackColor = Color.White
        ' 
        ' btnGeneral
        ' 
        btnGeneral.Name = "btnGeneral"
        btnGeneral.Location = New Point(10, 16)
        btnGeneral.Size = New Size(190, 40)
        btnGeneral.Text = "General"
        btnGeneral.Simbolo = Simbolo.Ajustes
        ' 
        ' btnEquipo
        ' 
        btnEquipo.Name = "btnEquipo"
        btnEquipo.Location = New Point(10, 60)
        btnEquipo.Size = New Size(190, 40)
        btnEquipo.Text = "Equipo"
        btnEquipo.Simbolo = Simbolo.Telefono
        ' 
        ' btnVideo
        ' 
        btnVideo.Name = "btnVideo"
        btnVideo.Location = New Point(10, 104)
        btnVideo.Size = New Size(190, 40)
        btnVideo.Text = "Video"
        btnVideo.Simbolo = Simbolo.Pantalla
        ' 
        ' btnAudio
        ' 
        btnAudio.Name = "btnAudio"
        btnAudio.Location = New Point(10, 148)
        btnAudio.Size = New Size(190, 40)
        btnAudio.Text = "Audio"
        btnAudio.Simbolo = Simbolo.VolumenSubir
        ' 
        ' btnGrabacion
        ' 
        btnGrabacion.Name = "btnGrabacion"
        btnGrabacion.Location = New Point(10, 192)
        btnGrabacion.Size = New Size(190, 40)
        btnGrabacion.Text = "Grabación"
        btnGrabacion.Simbolo = Simbolo.Video
        ' 
        ' btnAplicaciones
        ' 
        btnAplicaciones.Name = "btnAplicaciones"
        btnAplicaciones.Location = New Point(10, 236)
        btnAplicaciones.Size = New Size(190, 40)
        btnAplicaciones.Text = "Aplicaciones"
        btnAplicaciones.Simbolo = Simbolo.Recientes
        ' 
        ' btnRemoto
        ' 
        btnRemoto.Name = "btnRemoto"
        btnRemoto.Location = New Point(10, 278)
        btnRemoto.Size = New Size(190, 40)
        btnRemoto.Text = "Modo remoto"
        btnRemoto.Simbolo = Simbolo.Web
        btnRemoto.TabStop = False
        ' 
        ' pagRemoto
        ' 
        pagRemoto.Name = "pagRemoto"
        pagRemoto.Location = New Point(211, 61)
        pagRemoto.Size = New Size(568, 456)
        pagRemoto.BackColor = Color.FromArgb(245, 247, 248)
        pagRemoto.Visible = False
        ' 
        ' pagVideo
        ' 
        pagVideo.Name = "pagVideo"
        pagVideo.Location = New Point(211, 61)
        pagVideo.Size = New Size(568, 456)
        pagVideo.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' pagAudio
        ' 
        pagAudio.Name = "pagAudio"
        pagAudio.Location = New Point(211, 61)
        pagAudio.Size = New Size(568, 456)
        pagAudio.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' pagGrabacion
        ' 
        pagGrabacion.Name = "pagGrabacion"
        pagGrabacion.Location = New Point(211, 61)
        pagGrabacion.Size = New Size(568, 456)
        pagGrabacion.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' pagEquipo
        ' 
        pagEquipo.Name = "pagEquipo"
        pagEquipo.Location = New Point(211, 61)
        pagEquipo.Size = New Size(568, 456)
        pagEquipo.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' pagGeneral
        ' 
        pagGeneral.Name = "pagGeneral"
        pagGeneral.Location = New Point(211, 61)
        pagGeneral.Size = New Size(568, 456)
        pagGeneral.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' pagAplicaciones
        ' 
        pagAplicaciones.Name = "pagAplicaciones"
        pagAplicaciones.Location = New Point(211, 61)
        pagAplicaciones.Size = New Size(568, 456)
        pagAplicaciones.BackColor = Color.FromArgb(245, 247, 248)
        ' 
        ' lblSeccionVideo
        ' 
        lblSeccionVideo.Name = "lblSeccionVideo"
        lblSeccionVideo.Location = New Point(22, 12)
        lblSeccionVideo.Size = New Size(520, 30)
        lblSeccionVideo.Text = "Video"
        lblSeccionVideo.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionVideo.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' lblSeccionAudio
        ' 
        lblSeccionAudio.Name = "lblSeccionAudio"
        lblSeccionAudio.Location = New Point(22, 12)
        lblSeccionAudio.Size = New Size(520, 30)
        lblSeccionAudio.Text = "Audio"
        lblSeccionAudio.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionAudio.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' lblSeccionGrabacion
        ' 
        lblSeccionGrabacion.Name = "lblSeccionGrabacion"
        lblSeccionGrabacion.Location = New Point(22, 12)
        lblSeccionGrabacion.Size = New Size(520, 30)
        lblSeccionGrabacion.Text = "Grabación"
        lblSeccionGrabacion.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionGrabacion.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' lblSeccionEquipo
        ' 
        lblSeccionEquipo.Name = "lblSeccionEquipo"
        lblSeccionEquipo.Location = New Point(22, 12)
        lblSeccionEquipo.Size = New Size(520, 30)
        lblSeccionEquipo.Text = "Equipo"
        lblSeccionEquipo.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionEquipo.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' lblSeccionGeneral
        ' 
        lblSeccionGeneral.Name = "lblSeccionGeneral"
        lblSeccionGeneral.Location = New Point(22, 12)
        lblSeccionGeneral.Size = New Size(520, 30)
        lblSeccionGeneral.Text = "General"
        lblSeccionGeneral.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionGeneral.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' lblSeccionAplicaciones
        ' 
        lblSeccionAplicaciones.Name = "lblSeccionAplicaciones"
        lblSeccionAplicaciones.Location = New Point(22, 12)
        lblSeccionAplicaciones.Size = New Size(520, 30)
        lblSeccionAplicaciones.Text = "Aplicaciones"
        lblSeccionAplicaciones.TextAlign = ContentAlignment.MiddleLeft
        lblSeccionAplicaciones.Font = New Font("Segoe UI", 12.75F, FontStyle.Bold)
        ' 
        ' pnlFichaVideo
        ' 
        pnlFichaVideo.Name = "pnlFichaVideo"
        pnlFichaVideo.Location = New Point(24, 48)
        pnlFichaVideo.Size = New Size(520, 256)
        pnlFichaVideo.BackColor = Color.White
        ' 
        ' pnlFichaAudio
        ' 
        pnlFichaAudio.Name = "pnlFichaAudio"
        pnlFichaAudio.Location = New Point(24, 48)
        pnlFichaAudio.Size = New Size(520, 188)
        pnlFichaAudio.BackColor = Color.White
        ' 
        ' pnlFichaGrabacion
        ' 
        pnlFichaGrabacion.Name = "pnlFichaGrabacion"
        pnlFichaGrabacion.Location = New Point(24, 48)
        pnlFichaGrabacion.Size = New Size(520, 162)
        pnlFichaGrabacion.BackColor = Color.White
        ' 
        ' pnlFichaEquipo
        ' 
        pnlFichaEquipo.Name = "pnlFichaEquipo"
        pnlFichaEquipo.Location = New Point(24, 48)
        pnlFichaEquipo.Size = New Size(520, 220)
        pnlFichaEquipo.BackColor = Color.White
        ' 
        ' pnlFichaGeneral
        ' 
        pnlFichaGeneral.Name = "pnlFichaGeneral"
        pnlFichaGeneral.Location = New Point(24, 48)
        pnlFichaGeneral.Size = New Size(520, 350)
        pnlFichaGeneral.BackColor = Color.White
        ' 
        ' pnlFichaAplicaciones
        ' 
        pnlFichaAplicaciones.Name = "pnlFichaAplicaciones"
        pnlFichaAplicaciones.Location = New Point(24, 48)
        pnlFichaAplicaciones.Size = New Size(520, 300)
        pnlFichaAplicaciones.BackColor = Color.White
        ' 
        ' lblPerfil
        ' 
        lblPerfil.Name = "lblPerfil"
        lblPerfil.Location = New Point(16, 9)
        lblPerfil.Size = New Size(228, 20)
        lblPerfil.Text = "Perfil"
        lblPerfil.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lblPerfilNota
        ' 
        lblPerfilNota.Name = "lblPerfilNota"
        lblPerfilNota.Location = New Point(16, 29)
        lblPerfilNota.Size = New Size(228, 18)
        lblPerfilNota.Text = "Llena los valores de abajo"
        lblPerfilNota.ForeColor = Color.FromArgb(85, 99, 107)
        lblPerfilNota.Font = New Font("Segoe UI", 8.25F)
        ' 
        ' cboPerfil
        ' 
        cboPerfil.Name = "cboPerfil"
        cboPerfil.Location = New Point(252, 15)
        cboPerfil.Size = New Size(252, 26)
        cboPerfil.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblResolucion
        ' 
        lblResolucion.Name = "lblResolucion"
        lblResolucion.Location = New Point(16, 65)
        lblResolucion.Size = New Size(228, 30)
        lblResolucion.Text = "Resolución máxima"
        lblResolucion.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboResolucion
        ' 
        cboResolucion.Name = "cboResolucion"
        cboResolucion.Location = New Point(252, 67)
        cboResolucion.Size = New Size(252, 26)
        cboResolucion.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblBitrate
        ' 
        lblBitrate.Name = "lblBitrate"
        lblBitrate.Location = New Point(16, 113)
        lblBitrate.Size = New Size(228, 30)
        lblBitrate.Text = "Calidad (bitrate)"
        lblBitrate.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboBitrate
        ' 
        cboBitrate.Name = "cboBitrate"
        cboBitrate.Location = New Point(252, 115)
        cboBitrate.Size = New Size(252, 26)
        cboBitrate.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblCuadros
        ' 
        lblCuadros.Name = "lblCuadros"
        lblCuadros.Location = New Point(16, 161)
        lblCuadros.Size = New Size(228, 30)
        lblCuadros.Text = "Cuadros por segundo"
        lblCuadros.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboCuadros
        ' 
        cboCuadros.Name = "cboCuadros"
        cboCuadros.Location = New Point(252, 163)
        cboCuadros.Size = New Size(252, 26)
        cboCuadros.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblVideoCodec
        ' 
        lblVideoCodec.Name = "lblVideoCodec"
        lblVideoCodec.Location = New Point(16, 209)
        lblVideoCodec.Size = New Size(228, 20)
        lblVideoCodec.Text = "Codificación"
        lblVideoCodec.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lblVideoCodecNota
        ' 
        lblVideoCodecNota.Name = "lblVideoCodecNota"
        lblVideoCodecNota.Location = New Point(16, 229)
        lblVideoCodecNota.Size = New Size(228, 18)
        lblVideoCodecNota.Text = "H.264 es la más compatible"
        lblVideoCodecNota.ForeColor = Color.FromArgb(85, 99, 107)
        lblVideoCodecNota.Font = New Font("Segoe UI", 8.25F)
        ' 
        ' cboVideoCodec
        ' 
        cboVideoCodec.Name = "cboVideoCodec"
        cboVideoCodec.Location = New Point(252, 215)
        cboVideoCodec.Size = New Size(252, 26)
        cboVideoCodec.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' chkEscuchar
        ' 
        chkEscuchar.Name = "chkEscuchar"
        chkEscuchar.Location = New Point(16, 8)
        chkEscuchar.Size = New Size(488, 28)
        chkEscuchar.Text = "Escuchar el audio del equipo (Android 11 o superior)"
        ' 
        ' lblAudioOrigen
        ' 
        lblAudioOrigen.Name = "lblAudioOrigen"
        lblAudioOrigen.Location = New Point(16, 53)
        lblAudioOrigen.Size = New Size(228, 30)
        lblAudioOrigen.Text = "Origen"
        lblAudioOrigen.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboAudioOrigen
        ' 
        cboAudioOrigen.Name = "cboAudioOrigen"
        cboAudioOrigen.Location = New Point(252, 55)
        cboAudioOrigen.Size = New Size(252, 26)
        cboAudioOrigen.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblAudioCodec
        ' 
        lblAudioCodec.Name = "lblAudioCodec"
        lblAudioCodec.Location = New Point(16, 101)
        lblAudioCodec.Size = New Size(228, 30)
        lblAudioCodec.Text = "Codificación"
        lblAudioCodec.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboAudioCodec
        ' 
        cboAudioCodec.Name = "cboAudioCodec"
        cboAudioCodec.Location = New Point(252, 103)
        cboAudioCodec.Size = New Size(252, 26)
        cboAudioCodec.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblAudioBitrate
        ' 
        lblAudioBitrate.Name = "lblAudioBitrate"
        lblAudioBitrate.Location = New Point(16, 149)
        lblAudioBitrate.Size = New Size(228, 30)
        lblAudioBitrate.Text = "Calidad (bitrate)"
        lblAudioBitrate.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboAudioBitrate
        ' 
        cboAudioBitrate.Name = "cboAudioBitrate"
        cboAudioBitrate.Location = New Point(252, 151)
        cboAudioBitrate.Size = New Size(252, 26)
        cboAudioBitrate.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblFormato
        ' 
        lblFormato.Name = "lblFormato"
        lblFormato.Location = New Point(16, 9)
        lblFormato.Size = New Size(228, 30)
        lblFormato.Text = "Formato de video"
        lblFormato.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboFormato
        ' 
        cboFormato.Name = "cboFormato"
        cboFormato.Location = New Point(252, 11)
        cboFormato.Size = New Size(252, 26)
        cboFormato.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' chkGrabarAudio
        ' 
        chkGrabarAudio.Name = "chkGrabarAudio"
        chkGrabarAudio.Location = New Point(16, 53)
        chkGrabarAudio.Size = New Size(488, 28)
        chkGrabarAudio.Text = "Incluir audio en el video"
        ' 
        ' chkMostrar
        ' 
        chkMostrar.Name = "chkMostrar"
        chkMostrar.Location = New Point(16, 91)
        chkMostrar.Size = New Size(488, 28)
        chkMostrar.Text = "Mostrar el archivo al terminar"
        ' 
        ' chkPortapapeles
        ' 
        chkPortapapeles.Name = "chkPortapapeles"
        chkPortapapeles.Location = New Point(16, 129)
        chkPortapapeles.Size = New Size(488, 28)
        chkPortapapeles.Text = "Copiar la captura al portapapeles"
        ' 
        ' chkDespierto
        ' 
        chkDespierto.Name = "chkDespierto"
        chkDespierto.Location = New Point(16, 8)
        chkDespierto.Size = New Size(488, 28)
        chkDespierto.Text = "Mantener el equipo despierto"
        ' 
        ' chkToques
        ' 
        chkToques.Name = "chkToques"
        chkToques.Location = New Point(16, 52)
        chkToques.Size = New Size(488, 28)
        chkToques.Text = "Mostrar los toques en pantalla"
        ' 
        ' chkApagar
        ' 
        chkApagar.Name = "chkApagar"
        chkApagar.Location = New Point(16, 96)
        chkApagar.Size = New Size(488, 28)
        chkApagar.Text = "Apagar la pantalla del equipo mientras se controla"
        ' 
        ' chkApagarAlCerrar
        ' 
        chkApagarAlCerrar.Name = "chkApagarAlCerrar"
        chkApagarAlCerrar.Location = New Point(16, 140)
        chkApagarAlCerrar.Size = New Size(488, 28)
        chkApagarAlCerrar.Text = "Apagar la pantalla al cerrar"
        ' 
        ' chkSoloVer
        ' 
        chkSoloVer.Name = "chkSoloVer"
        chkSoloVer.Location = New Point(16, 184)
        chkSoloVer.Size = New Size(488, 28)
        chkSoloVer.Text = "Solo ver, sin controlar"
        ' 
        ' lblCliente
        ' 
        lblCliente.Name = "lblCliente"
        lblCliente.Location = New Point(16, 9)
        lblCliente.Size = New Size(228, 30)
        lblCliente.Text = "Cliente"
        lblCliente.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCliente
        ' 
        txtCliente.Name = "txtCliente"
        txtCliente.Location = New Point(252, 11)
        txtCliente.Size = New Size(252, 26)
        txtCliente.MaxLength = 80
        ' 
        ' lblCarpeta
        ' 
        lblCarpeta.Name = "lblCarpeta"
        lblCarpeta.Location = New Point(16, 57)
        lblCarpeta.Size = New Size(488, 22)
        lblCarpeta.Text = "Carpeta de destino"
        lblCarpeta.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtCarpeta
        ' 
        txtCarpeta.Name = "txtCarpeta"
        txtCarpeta.Location = New Point(16, 83)
        txtCarpeta.Size = New Size(366, 26)
        txtCarpeta.ReadOnly = True
        txtCarpeta.BackColor = Color.White
        ' 
        ' btnCambiar
        ' 
        btnCambiar.Name = "btnCambiar"
        btnCambiar.Location = New Point(390, 80)
        btnCambiar.Size = New Size(114, 32)
        btnCambiar.Text = "Cambiar"
        btnCambiar.Simbolo = Simbolo.Carpeta
        btnCambiar.Borde = True
        ' 
        ' chkPorEquipo
        ' 
        chkPorEquipo.Name = "chkPorEquipo"
        chkPorEquipo.Location = New Point(16, 123)
        chkPorEquipo.Size = New Size(488, 26)
        chkPorEquipo.Text = "Crear una carpeta para cada equipo"
        ' 
        ' lblPorEquipo
        ' 
        lblPorEquipo.Name = "lblPorEquipo"
        lblPorEquipo.Location = New Point(34, 147)
        lblPorEquipo.Size = New Size(470, 18)
        lblPorEquipo.Text = "Así no se juntan los archivos de equipos distintos."
        lblPorEquipo.ForeColor = Color.FromArgb(85, 99, 107)
        lblPorEquipo.Font = New Font("Segoe UI", 8.25F)
        ' 
        ' lblActualizar
        ' 
        lblActualizar.Name = "lblActualizar"
        lblActualizar.Location = New Point(16, 179)
        lblActualizar.Size = New Size(228, 30)
        lblActualizar.Text = "Actualizar la lista cada"
        lblActualizar.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cboActualizar
        ' 
        cboActualizar.Name = "cboActualizar"
        cboActualizar.Location = New Point(252, 181)
        cboActualizar.Size = New Size(252, 26)
        cboActualizar.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' lblConservar
        ' 
        lblConservar.Name = "lblConservar"
        lblConservar.Location = New Point(16, 227)
        lblConservar.Size = New Size(228, 20)
        lblConservar.Text = "Borrar capturas y reportes"
        lblConservar.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lblConservarNota
        ' 
        lblConservarNota.Name = "lblConservarNota"
        lblConservarNota.Location = New Point(16, 247)
        lblConservarNota.Size = New Size(228, 18)
        lblConservarNota.Text = "Van a la papelera"
        lblConservarNota.ForeColor = Color.FromArgb(85, 99, 107)
        lblConservarNota.Font = New Font("Segoe UI", 8.25F)
        ' 
        ' cboConservar
        ' 
        cboConservar.Name = "cboConservar"
        cboConservar.Location = New Point(252, 233)
        cboConservar.Size = New Size(252, 26)
        cboConservar.DropDownStyle = ComboBoxStyle.DropDownList
        ' 
        ' chkConWindows
        ' 
        chkConWindows.Name = "chkConWindows"
        chkConWindows.Location = New Point(16, 279)
        chkConWindows.Size = New Size(488, 28)
        chkConWindows.Text = "Iniciar con Windows"
        ' 
        ' chkOculto
        ' 
        chkOculto.Name = "chkOculto"
        chkOculto.Location = New Point(16, 317)
        chkOculto.Size = New Size(488, 28)
        chkOculto.Text = "Iniciar guardado junto al reloj"
        ' 
        ' btnExportar
        ' 
        btnExportar.Name = "btnExportar"
        btnExportar.Location = New Point(24, 410)
        btnExportar.Size = New Size(226, 32)
        btnExportar.Text = "Exportar configuración"
        btnExportar.Simbolo = Simbolo.Enviar
        btnExportar.Borde = True
        ' 
        ' btnImportar
        ' 
        btnImportar.Name = "btnImportar"
        btnImportar.Location = New Point(258, 410)
        btnImportar.Size = New Size(226, 32)
        btnImportar.Text = "Importar configuración"
        btnImportar.Simbolo = Simbolo.Traer
        btnImportar.Borde = True
        ' 
        ' lstAplicaciones
        ' 
        lstAplicaciones.Name = "lstAplicaciones"
        lstAplicaciones.Location = New Point(16, 14)
        lstAplicaciones.Size = New Size(488, 178)
        lstAplicaciones.IntegralHeight = False
        lstAplicaciones.BorderStyle = BorderStyle.FixedSingle
        ' 
        ' lblNombre
        ' 
        lblNombre.Name = "lblNombre"
        lblNombre.Location = New Point(16, 213)
        lblNombre.Size = New Size(228, 30)
        lblNombre.Text = "Nombre"
        lblNombre.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtNombre
        ' 
        txtNombre.Name = "txtNombre"
        txtNombre.Location = New Point(252, 215)
        txtNombre.Size = New Size(252, 26)
        txtNombre.MaxLength = 40
        ' 
        ' lblPaquete
        ' 
        lblPaquete.Name = "lblPaquete"
        lblPaquete.Location = New Point(16, 261)
        lblPaquete.Size = New Size(228, 30)
        lblPaquete.Text = "Paquete"
        lblPaquete.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' txtPaquete
        ' 
        txtPaquete.Name = "txtPaquete"
        txtPaquete.Location = New Point(252, 263)
        txtPaquete.Size = New Size(252, 26)
        ' 
        ' btnAgregar
        ' 
        btnAgregar.Name = "btnAgregar"
        btnAgregar.Location = New Point(24, 362)
        btnAgregar.Size = New Size(196, 32)
        btnAgregar.Text = "Agregar o cambiar"
        btnAgregar.Simbolo = Simbolo.Lapiz
        btnAgregar.Borde = True
        ' 
        ' btnQuitar
        ' 
        btnQuitar.Name = "btnQuitar"
        btnQuitar.Location = New Point(228, 362)
        btnQuitar.Size = New Size(112, 32)
        btnQuitar.Text = "Quitar"
        btnQuitar.Simbolo = Simbolo.Basura
        btnQuitar.Borde = True
        ' 
        ' pnlPie
        ' 
        pnlPie.Name = "pnlPie"
        pnlPie.Location = New Point(1, 517)
        pnlPie.Size = New Size(778, 60)
        pnlPie.BackColor = Color.White
        ' 
        ' btnRestablecer
        ' 
        btnRestablecer.Name = "btnRestablecer"
        btnRestablecer.Location = New Point(18, 14)
        btnRestablecer.Size = New Size(206, 32)
        btnRestablecer.Text = "Restablecer valores"
        btnRestablecer.Simbolo = Simbolo.Actualizar
        btnRestablecer.Borde = True
        ' 
        ' btnCancelar
        ' 
        btnCancelar.Name = "btnCancelar"
        btnCancelar.Location = New Point(522, 14)
        btnCancelar.Size = New Size(118, 32)
        btnCancelar.Text = "Cancelar"
        btnCancelar.Simbolo = Simbolo.Cerrar
        btnCancelar.Borde = True
        btnCancelar.DialogResult = DialogResult.Cancel
        ' 
        ' btnGuardar
        ' 
        btnGuardar.Name = "btnGuardar"
        btnGuardar.Location = New Point(648, 14)
        btnGuardar.Size = New Size(112, 32)
        btnGuardar.Text = "Guardar"
        btnGuardar.FlatStyle = FlatStyle.Flat
        btnGuardar.FlatAppearance.BorderSize = 0
        btnGuardar.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 101, 143)
        btnGuardar.BackColor = Color.FromArgb(0, 124, 176)
        btnGuardar.ForeColor = Color.White
        btnGuardar.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        btnGuardar.Cursor = Cursors.Hand
        btnGuardar.UseVisualStyleBackColor = False
        Controls.Add(pnlTitulo)
        pnlTitulo.Controls.Add(picIcono)
        pnlTitulo.Controls.Add(lblTitulo)
        pnlTitulo.Controls.Add(lblSubtitulo)
        pnlTitulo.Controls.Add(lblVersion)
        pnlTitulo.Controls.Add(btnCerrar)
        Controls.Add(pnlSecciones)
        pnlSecciones.Controls.Add(btnGeneral)
        pnlSecciones.Controls.Add(btnEquipo)
        pnlSecciones.Controls.Add(btnVideo)
        pnlSecciones.Controls.Add(btnAudio)
        pnlSecciones.Controls.Add(btnGrabacion)
        pnlSecciones.Controls.Add(btnAplicaciones)
        pnlSecciones.Controls.Add(btnRemoto)
        Controls.Add(pagVideo)
        Controls.Add(pagAudio)
        Controls.Add(pagGrabacion)
        Controls.Add(pagEquipo)
        Controls.Add(pagGeneral)
        Controls.Add(pagAplicaciones)
        Controls.Add(pagRemoto)
        pagVideo.Controls.Add(lblSeccionVideo)
        pagVideo.Controls.Add(pnlFichaVideo)
        pnlFichaVideo.Controls.Add(lblPerfil)
        pnlFichaVideo.Controls.Add(lblPerfilNota)
        pnlFichaVideo.Controls.Add(cboPerfil)
        pnlFichaVideo.Controls.Add(lblResolucion)
        pnlFichaVideo.Controls.Add(cboResolucion)
        pnlFichaVideo.Controls.Add(lblBitrate)
        pnlFichaVideo.Controls.Add(cboBitrate)
        pnlFichaVideo.Controls.Add(lblCuadros)
        pnlFichaVideo.Controls.Add(cboCuadros)
        pnlFichaVideo.Controls.Add(lblVideoCodec)
        pnlFichaVideo.Controls.Add(lblVideoCodecNota)
        pnlFichaVideo.Controls.Add(cboVideoCodec)
        pagAudio.Controls.Add(lblSeccionAudio)
        pagAudio.Controls.Add(pnlFichaAudio)
        pnlFichaAudio.Controls.Add(chkEscuchar)
        pnlFichaAudio.Controls.Add(lblAudioOrigen)
        pnlFichaAudio.Controls.Add(cboAudioOrigen)
        pnlFichaAudio.Controls.Add(lblAudioCodec)
        pnlFichaAudio.Controls.Add(cboAudioCodec)
        pnlFichaAudio.Controls.Add(lblAudioBitrate)
        pnlFichaAudio.Controls.Add(cboAudioBitrate)
        pagGrabacion.Controls.Add(lblSeccionGrabacion)
        pagGrabacion.Controls.Add(pnlFichaGrabacion)
        pnlFichaGrabacion.Controls.Add(lblFormato)
        pnlFichaGrabacion.Controls.Add(cboFormato)
        pnlFichaGrabacion.Controls.Add(chkGrabarAudio)
        pnlFichaGrabacion.Controls.Add(chkMostrar)
        pnlFichaGrabacion.Controls.Add(chkPortapapeles)
        pagEquipo.Controls.Add(lblSeccionEquipo)
        pagEquipo.Controls.Add(pnlFichaEquipo)
        pnlFichaEquipo.Controls.Add(chkDespierto)
        pnlFichaEquipo.Controls.Add(chkToques)
        pnlFichaEquipo.Controls.Add(chkApagar)
        pnlFichaEquipo.Controls.Add(chkApagarAlCerrar)
        pnlFichaEquipo.Controls.Add(chkSoloVer)
        pagGeneral.Controls.Add(lblSeccionGeneral)
        pagGeneral.Controls.Add(pnlFichaGeneral)
        pnlFichaGeneral.Controls.Add(lblCliente)
        pnlFichaGeneral.Controls.Add(txtCliente)
        pnlFichaGeneral.Controls.Add(lblCarpeta)
        pnlFichaGeneral.Controls.Add(txtCarpeta)
        pnlFichaGeneral.Controls.Add(btnCambiar)
        pnlFichaGeneral.Controls.Add(chkPorEquipo)
        pnlFichaGeneral.Controls.Add(lblPorEquipo)
        pnlFichaGeneral.Controls.Add(lblActualizar)
        pnlFichaGeneral.Controls.Add(cboActualizar)
        pnlFichaGeneral.Controls.Add(lblConservar)
        pnlFichaGeneral.Controls.Add(lblConservarNota)
        pnlFichaGeneral.Controls.Add(cboConservar)
        pnlFichaGeneral.Controls.Add(chkConWindows)
        pnlFichaGeneral.Controls.Add(chkOculto)
        pagGeneral.Controls.Add(btnExportar)
        pagGeneral.Controls.Add(btnImportar)
        pagAplicaciones.Controls.Add(lblSeccionAplicaciones)
        pagAplicaciones.Controls.Add(pnlFichaAplicaciones)
        pnlFichaAplicaciones.Controls.Add(lstAplicaciones)
        pnlFichaAplicaciones.Controls.Add(lblNombre)
        pnlFichaAplicaciones.Controls.Add(txtNombre)
        pnlFichaAplicaciones.Controls.Add(lblPaquete)
        pnlFichaAplicaciones.Controls.Add(txtPaquete)
        pagAplicaciones.Controls.Add(btnAgregar)
        pagAplicaciones.Controls.Add(btnQuitar)
        Controls.Add(pnlPie)
        pnlPie.Controls.Add(btnRestablecer)
        pnlPie.Controls.Add(btnCancelar)
        pnlPie.Controls.Add(btnGuardar)
        ' 
        ' FrmConfigurar
        ' 
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(0, 124, 176)
        ForeColor = Color.FromArgb(31, 42, 48)
        CancelButton = btnCancelar
        ClientSize = New Size(780, 578)
        Font = New Font("Segoe UI", 9.75F)
        FormBorderStyle = FormBorderStyle.None
        Name = "FrmConfigurar"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        CType(picIcono, ComponentModel.ISupportInitialize).EndInit()
        pnlTitulo.ResumeLayout(False)
        pnlSecciones.ResumeLayout(False)
        pnlFichaVideo.ResumeLayout(False)
        pnlFichaAudio.ResumeLayout(False)
        pnlFichaGrabacion.ResumeLayout(False)
        pnlFichaEquipo.ResumeLayout(False)
        pnlFichaGeneral.ResumeLayout(False)
        pnlFichaGeneral.PerformLayout()
        pnlFichaAplicaciones.ResumeLayout(False)
        pnlFichaAplicaciones.PerformLayout()
        pagVideo.ResumeLayout(False)
        pagAudio.ResumeLayout(False)
        pagGrabacion.ResumeLayout(False)
        pagEquipo.ResumeLayout(False)
        pagGeneral.ResumeLayout(False)
        pagAplicaciones.ResumeLayout(False)
        pagRemoto.ResumeLayout(False)
        pnlPie.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
End Class
