<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmEquipo
    Inherits System.Windows.Forms.Form

    'Formulario reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms.
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento.
    '      Se puede modificar usando el Diseñador de Windows Forms.  
    '      No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        pnlTitulo = New Panel()
        btnVolver = New BotonOscuro()
        btnCompleta = New BotonOscuro()
        btnMinimizar = New BotonIcono()
        btnMaximizar = New BotonIcono()
        btnCerrar = New BotonIcono()
        pnlEscena = New Panel()
        pnlMarco = New Panel()
        pnlVideo = New Panel()
        lblMensaje = New Label()
        pnlGrupo1 = New PanelOscuro()
        btnAtras = New BotonOscuro()
        btnInicio = New BotonOscuro()
        btnRecientes = New BotonOscuro()
        pnlGrupo2 = New PanelOscuro()
        btnEncender = New BotonOscuro()
        btnVolumenBajar = New BotonOscuro()
        btnVolumenSubir = New BotonOscuro()
        pnlLateral = New Panel()
        btnCapturar = New BotonOscuro()
        btnGrabar = New BotonOscuro()
        btnRegistro = New BotonOscuro()
        btnReporte = New BotonOscuro()
        btnArchivos = New BotonOscuro()
        btnInstalar = New BotonOscuro()
        btnControlar = New BotonOscuro()
        btnSoloVer = New BotonOscuro()
        btnAbrirCarpeta = New BotonOscuro()
        btnUbicacion = New BotonOscuro()
        tipAyuda = New ToolTip(components)
        tmrVigilar = New Timer(components)
        tmrTiempo = New Timer(components)
        pnlTitulo.SuspendLayout()
        pnlEscena.SuspendLayout()
        pnlMarco.SuspendLayout()
        pnlVideo.SuspendLayout()
        pnlGrupo1.SuspendLayout()
        pnlGrupo2.SuspendLayout()
        pnlLateral.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlTitulo
        ' 
        pnlTitulo.Name = "pnlTitulo"
        pnlTitulo.Dock = DockStyle.Top
        pnlTitulo.Size = New Size(1392, 60)
        pnlTitulo.BackColor = Color.FromArgb(CByte(0), CByte(124), CByte(176))
        ' 
        ' btnVolver
        ' 
        btnVolver.Name = "btnVolver"
        btnVolver.Location = New Point(16, 12)
        btnVolver.Size = New Size(104, 36)
        btnVolver.Simbolo = Simbolo.Atras
        btnVolver.Estilo = EstiloOscuro.Pildora
        btnVolver.Text = "Equipos"
        ' 
        ' btnCompleta
        ' 
        btnCompleta.Name = "btnCompleta"
        btnCompleta.Location = New Point(1120, 12)
        btnCompleta.Size = New Size(160, 36)
        btnCompleta.Simbolo = Simbolo.Completa
        btnCompleta.Estilo = EstiloOscuro.Contorno
        btnCompleta.Text = "Pantalla completa"
        ' 
        ' btnMinimizar
        ' 
        btnMinimizar.Name = "btnMinimizar"
        btnMinimizar.Location = New Point(1208, 0)
        btnMinimizar.Size = New Size(46, 60)
        btnMinimizar.Simbolo = Simbolo.Minimizar
        ' 
        ' btnMaximizar
        ' 
        btnMaximizar.Name = "btnMaximizar"
        btnMaximizar.Location = New Point(1254, 0)
        btnMaximizar.Size = New Size(46, 60)
        btnMaximizar.Simbolo = Simbolo.Cuadro
        ' 
        ' btnCerrar
        ' 
        btnCerrar.Name = "btnCerrar"
        btnCerrar.Location = New Point(1300, 0)
        btnCerrar.Size = New Size(46, 60)
        btnCerrar.Simbolo = Simbolo.Cerrar
        btnCerrar.EsCerrar = True
        ' 
        ' pnlEscena
        ' 
        pnlEscena.Name = "pnlEscena"
        pnlEscena.Dock = DockStyle.Fill
        pnlEscena.BackColor = Color.FromArgb(CByte(18), CByte(24), CByte(28))
        ' 
        ' pnlMarco
        ' 
        pnlMarco.Name = "pnlMarco"
        pnlMarco.Location = New Point(174, 56)
        pnlMarco.Size = New Size(348, 604)
        pnlMarco.BackColor = Color.FromArgb(CByte(42), CByte(53), CByte(60))
        ' 
        ' pnlVideo
        ' 
        pnlVideo.Name = "pnlVideo"
        pnlVideo.Location = New Point(2, 2)
        pnlVideo.Size = New Size(344, 600)
        pnlVideo.BackColor = Color.FromArgb(CByte(17), CByte(17), CByte(17))
        ' 
        ' lblMensaje
        ' 
        lblMensaje.Name = "lblMensaje"
        lblMensaje.Dock = DockStyle.Fill
        lblMensaje.Text = "Conectando..."
        lblMensaje.ForeColor = Color.Silver
        lblMensaje.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' pnlGrupo1
        ' 
        pnlGrupo1.Name = "pnlGrupo1"
        pnlGrupo1.Location = New Point(150, 676)
        pnlGrupo1.Size = New Size(278, 46)
        ' 
        ' btnAtras
        ' 
        btnAtras.Name = "btnAtras"
        btnAtras.Location = New Point(4, 4)
        btnAtras.Size = New Size(72, 36)
        btnAtras.Simbolo = Simbolo.AtrasSolido
        btnAtras.Estilo = EstiloOscuro.Grupo
        btnAtras.Text = "Atrás"
        ' 
        ' btnInicio
        ' 
        btnInicio.Name = "btnInicio"
        btnInicio.Location = New Point(78, 4)
        btnInicio.Size = New Size(74, 36)
        btnInicio.Simbolo = Simbolo.Inicio
        btnInicio.Estilo = EstiloOscuro.Grupo
        btnInicio.Text = "Inicio"
        ' 
        ' btnRecientes
        ' 
        btnRecientes.Name = "btnRecientes"
        btnRecientes.Location = New Point(154, 4)
        btnRecientes.Size = New Size(100, 36)
        btnRecientes.Simbolo = Simbolo.Cuadro
        btnRecientes.Estilo = EstiloOscuro.Grupo
        btnRecientes.Text = "Recientes"
        ' 
        ' pnlGrupo2
        ' 
        pnlGrupo2.Name = "pnlGrupo2"
        pnlGrupo2.Location = New Point(438, 676)
        pnlGrupo2.Size = New Size(190, 46)
        ' 
        ' btnEncender
        ' 
        btnEncender.Name = "btnEncender"
        btnEncender.Location = New Point(4, 4)
        btnEncender.Size = New Size(86, 36)
        btnEncender.Simbolo = Simbolo.Encendido
        btnEncender.Estilo = EstiloOscuro.Grupo
        btnEncender.Text = "Pantalla"
        ' 
        ' btnVolumenBajar
        ' 
        btnVolumenBajar.Name = "btnVolumenBajar"
        btnVolumenBajar.Location = New Point(92, 4)
        btnVolumenBajar.Size = New Size(44, 36)
        btnVolumenBajar.Simbolo = Simbolo.VolumenBajar
        btnVolumenBajar.Estilo = EstiloOscuro.Grupo
        btnVolumenBajar.SoloIcono = True
        ' 
        ' btnVolumenSubir
        ' 
        btnVolumenSubir.Name = "btnVolumenSubir"
        btnVolumenSubir.Location = New Point(138, 4)
        btnVolumenSubir.Size = New Size(44, 36)
        btnVolumenSubir.Simbolo = Simbolo.VolumenSubir
        btnVolumenSubir.Estilo = EstiloOscuro.Grupo
        btnVolumenSubir.SoloIcono = True
        ' 
        ' pnlLateral
        ' 
        pnlLateral.Name = "pnlLateral"
        pnlLateral.Dock = DockStyle.Right
        pnlLateral.Size = New Size(376, 772)
        pnlLateral.BackColor = Color.FromArgb(CByte(22), CByte(30), CByte(35))
        ' 
        ' btnCapturar
        ' 
        btnCapturar.Name = "btnCapturar"
        btnCapturar.Location = New Point(30, 55)
        btnCapturar.Size = New Size(154, 40)
        btnCapturar.Simbolo = Simbolo.Camara
        btnCapturar.Estilo = EstiloOscuro.Herramienta
        btnCapturar.Text = "Capturar"
        ' 
        ' btnGrabar
        ' 
        btnGrabar.Name = "btnGrabar"
        btnGrabar.Location = New Point(192, 55)
        btnGrabar.Size = New Size(154, 40)
        btnGrabar.Simbolo = Simbolo.Video
        btnGrabar.Estilo = EstiloOscuro.Herramienta
        btnGrabar.Text = "Grabar video"
        ' 
        ' btnRegistro
        ' 
        btnRegistro.Name = "btnRegistro"
        btnRegistro.Location = New Point(30, 103)
        btnRegistro.Size = New Size(154, 40)
        btnRegistro.Simbolo = Simbolo.Registro
        btnRegistro.Estilo = EstiloOscuro.Herramienta
        btnRegistro.Text = "Registro del equipo"
        ' 
        ' btnReporte
        ' 
        btnReporte.Name = "btnReporte"
        btnReporte.Location = New Point(192, 103)
        btnReporte.Size = New Size(154, 40)
        btnReporte.Simbolo = Simbolo.Reporte
        btnReporte.Estilo = EstiloOscuro.Herramienta
        btnReporte.Text = "Reporte de error"
        ' 
        ' btnArchivos
        ' 
        btnArchivos.Name = "btnArchivos"
        btnArchivos.Location = New Point(30, 151)
        btnArchivos.Size = New Size(154, 40)
        btnArchivos.Simbolo = Simbolo.Carpeta
        btnArchivos.Estilo = EstiloOscuro.Herramienta
        btnArchivos.Text = "Archivos"
        ' 
        ' btnInstalar
        ' 
        btnInstalar.Name = "btnInstalar"
        btnInstalar.Location = New Point(192, 151)
        btnInstalar.Size = New Size(154, 40)
        btnInstalar.Simbolo = Simbolo.Paquete
        btnInstalar.Estilo = EstiloOscuro.Herramienta
        btnInstalar.Text = "Instalar APK"
        ' 
        ' btnControlar
        ' 
        btnControlar.Name = "btnControlar"
        btnControlar.Location = New Point(33, 260)
        btnControlar.Size = New Size(155, 32)
        btnControlar.Simbolo = Simbolo.Mano
        btnControlar.Estilo = EstiloOscuro.Segmento
        btnControlar.Activo = True
        btnControlar.Text = "Controlar"
        ' 
        ' btnSoloVer
        ' 
        btnSoloVer.Name = "btnSoloVer"
        btnSoloVer.Location = New Point(190, 260)
        btnSoloVer.Size = New Size(155, 32)
        btnSoloVer.Simbolo = Simbolo.Ojo
        btnSoloVer.Estilo = EstiloOscuro.Segmento
        btnSoloVer.Text = "Solo ver"
        ' 
        ' btnUbicacion
        ' 
        btnUbicacion.Name = "btnUbicacion"
        btnUbicacion.Location = New Point(30, 199)
        btnUbicacion.Size = New Size(154, 40)
        btnUbicacion.Simbolo = Simbolo.Ubicacion
        btnUbicacion.Estilo = EstiloOscuro.Herramienta
        btnUbicacion.Text = "Ubicación"
        btnUbicacion.Visible = False
        ' 
        ' btnAbrirCarpeta
        ' 
        btnAbrirCarpeta.Name = "btnAbrirCarpeta"
        btnAbrirCarpeta.Location = New Point(296, 638)
        btnAbrirCarpeta.Size = New Size(64, 18)
        btnAbrirCarpeta.Estilo = EstiloOscuro.Enlace
        btnAbrirCarpeta.Text = "Abrir carpeta"
        ' 
        ' tipAyuda
        ' 
        tipAyuda.SetToolTip(btnVolver, "Volver a la lista de equipos")
        tipAyuda.SetToolTip(btnCompleta, "Pantalla completa")
        tipAyuda.SetToolTip(btnMinimizar, "Minimizar")
        tipAyuda.SetToolTip(btnMaximizar, "Maximizar")
        tipAyuda.SetToolTip(btnCerrar, "Cerrar")
        tipAyuda.SetToolTip(btnCapturar, "Capturar imagen")
        tipAyuda.SetToolTip(btnGrabar, "Grabar video")
        tipAyuda.SetToolTip(btnRegistro, "Guardar registro")
        tipAyuda.SetToolTip(btnReporte, "Reporte de error")
        tipAyuda.SetToolTip(btnArchivos, "Archivos del equipo")
        tipAyuda.SetToolTip(btnInstalar, "Instalar una aplicación (APK)")
        tipAyuda.SetToolTip(btnAtras, "Atrás")
        tipAyuda.SetToolTip(btnInicio, "Inicio")
        tipAyuda.SetToolTip(btnRecientes, "Recientes")
        tipAyuda.SetToolTip(btnEncender, "Encender o apagar pantalla")
        tipAyuda.SetToolTip(btnVolumenBajar, "Bajar volumen")
        tipAyuda.SetToolTip(btnVolumenSubir, "Subir volumen")
        tipAyuda.SetToolTip(btnControlar, "Controlar el equipo desde la PC")
        tipAyuda.SetToolTip(btnSoloVer, "Solo ver: no se puede tocar el equipo")
        tipAyuda.SetToolTip(btnAbrirCarpeta, "Abrir la carpeta de capturas y videos")
        tipAyuda.SetToolTip(btnUbicacion, "Preguntarle al equipo dónde está y verlo en Google Maps")
        pnlTitulo.Controls.Add(btnVolver)
        pnlTitulo.Controls.Add(btnCompleta)
        pnlTitulo.Controls.Add(btnMinimizar)
        pnlTitulo.Controls.Add(btnMaximizar)
        pnlTitulo.Controls.Add(btnCerrar)
        pnlVideo.Controls.Add(lblMensaje)
        pnlMarco.Controls.Add(pnlVideo)
        pnlGrupo1.Controls.Add(btnAtras)
        pnlGrupo1.Controls.Add(btnInicio)
        pnlGrupo1.Controls.Add(btnRecientes)
        pnlGrupo2.Controls.Add(btnEncender)
        pnlGrupo2.Controls.Add(btnVolumenBajar)
        pnlGrupo2.Controls.Add(btnVolumenSubir)
        pnlEscena.Controls.Add(pnlMarco)
        pnlEscena.Controls.Add(pnlGrupo1)
        pnlEscena.Controls.Add(pnlGrupo2)
        pnlLateral.Controls.Add(btnCapturar)
        pnlLateral.Controls.Add(btnGrabar)
        pnlLateral.Controls.Add(btnRegistro)
        pnlLateral.Controls.Add(btnReporte)
        pnlLateral.Controls.Add(btnArchivos)
        pnlLateral.Controls.Add(btnInstalar)
        pnlLateral.Controls.Add(btnControlar)
        pnlLateral.Controls.Add(btnSoloVer)
        pnlLateral.Controls.Add(btnAbrirCarpeta)
        pnlLateral.Controls.Add(btnUbicacion)
        Controls.Add(pnlEscena)
        Controls.Add(pnlLateral)
        Controls.Add(pnlTitulo)
        ' 
        ' tmrVigilar
        ' 
        tmrVigilar.Interval = 1000
        ' 
        ' tmrTiempo
        ' 
        tmrTiempo.Interval = 1000
        ' 
        ' Formulario
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(CByte(18), CByte(24), CByte(28))
        ClientSize = New Size(1392, 832)
        Font = New Font("Segoe UI", 9.75F)
        MinimumSize = New Size(940, 620)
        FormBorderStyle = FormBorderStyle.None
        Padding = New Padding(0)
        Name = "FrmEquipo"
        StartPosition = FormStartPosition.CenterScreen
        pnlTitulo.ResumeLayout(False)
        pnlEscena.ResumeLayout(False)
        pnlMarco.ResumeLayout(False)
        pnlVideo.ResumeLayout(False)
        pnlGrupo1.ResumeLayout(False)
        pnlGrupo2.ResumeLayout(False)
        pnlLateral.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents pnlTitulo As Windows.Forms.Panel
    Friend WithEvents btnVolver As BotonOscuro
    Friend WithEvents btnCompleta As BotonOscuro
    Friend WithEvents btnMinimizar As BotonIcono
    Friend WithEvents btnMaximizar As BotonIcono
    Friend WithEvents btnCerrar As BotonIcono
    Friend WithEvents pnlEscena As Windows.Forms.Panel
    Friend WithEvents pnlMarco As Windows.Forms.Panel
    Friend WithEvents pnlVideo As Windows.Forms.Panel
    Friend WithEvents lblMensaje As Windows.Forms.Label
    Friend WithEvents pnlGrupo1 As PanelOscuro
    Friend WithEvents btnAtras As BotonOscuro
    Friend WithEvents btnInicio As BotonOscuro
    Friend WithEvents btnRecientes As BotonOscuro
    Friend WithEvents pnlGrupo2 As PanelOscuro
    Friend WithEvents btnEncender As BotonOscuro
    Friend WithEvents btnVolumenBajar As BotonOscuro
    Friend WithEvents btnVolumenSubir As BotonOscuro
    Friend WithEvents pnlLateral As Windows.Forms.Panel
    Friend WithEvents btnCapturar As BotonOscuro
    Friend WithEvents btnGrabar As BotonOscuro
    Friend WithEvents btnRegistro As BotonOscuro
    Friend WithEvents btnReporte As BotonOscuro
    Friend WithEvents btnArchivos As BotonOscuro
    Friend WithEvents btnInstalar As BotonOscuro
    Friend WithEvents btnControlar As BotonOscuro
    Friend WithEvents btnSoloVer As BotonOscuro
    Friend WithEvents btnAbrirCarpeta As BotonOscuro
    Friend WithEvents btnUbicacion As BotonOscuro
    Friend WithEvents tipAyuda As Windows.Forms.ToolTip
    Friend WithEvents tmrVigilar As Windows.Forms.Timer
    Friend WithEvents tmrTiempo As Windows.Forms.Timer
End Class
